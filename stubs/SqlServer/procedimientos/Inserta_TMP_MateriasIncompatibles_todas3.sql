-- Toda la seriación del plan: clave_materia_r es requisito de clave_materia ('A' aprobada o 'C' cursada).
SELECT r.clave_materia, m.nombre, r.clave_materia_r, t.nombre AS nombre_r, r.Cursada_o_Aprobada
  FROM MateriasRequisito r LEFT JOIN Materias m ON m.clave_materia = r.clave_materia LEFT JOIN Materias t ON t.clave_materia = r.clave_materia_r
 WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan
 ORDER BY r.clave_materia, r.clave_materia_r;
