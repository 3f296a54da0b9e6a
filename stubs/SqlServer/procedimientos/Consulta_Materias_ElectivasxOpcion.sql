-- Electivas del plan con las materias (opciones) que las cubren.
SELECT e.clave_materia, m.nombre AS materia, e.clave_materia_opcion, o.nombre AS materia_opcion, e.nivel, e.clave_tipo
  FROM MateriasElectivasxOpcion e LEFT JOIN Materias m ON m.clave_materia = e.clave_materia
  LEFT JOIN Materias o ON o.clave_materia = e.clave_materia_opcion
 WHERE e.clave_carrera = @clave_carrera AND e.clave_plan_estudios = @clave_plan
 ORDER BY e.nivel, e.clave_materia, e.clave_materia_opcion;
