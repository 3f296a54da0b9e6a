-- Catálogo de materias.
SELECT clave_materia, nombre, clave_habitat, numero_examenes, creditos, clave_tipo, clave_area, clave_departamento, nivel
  FROM Materias ORDER BY clave_materia;
