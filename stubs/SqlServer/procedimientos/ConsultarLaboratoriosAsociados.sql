-- Laboratorios asociados a una materia del plan, con su nombre.
SELECT l.clave_materia_laboratorio, m.nombre, l.clave_materia FROM MateriasLaboratorio l LEFT JOIN Materias m ON m.clave_materia = l.clave_materia_laboratorio
 WHERE l.clave_materia = @clave_materia AND l.clave_carrera = @carrera AND l.clave_plan_estudios = @plan
 ORDER BY l.clave_materia_laboratorio;
