-- Seriación cuyo requisito es un taller (materia con clave_area 0 o clave_departamento 0) en el plan del alumno.
-- Sin carrera ('') ni plan (0) toma los del alumno (AlumnosDatosFacultad, la generación más reciente).
SELECT r.clave_materia, m.nombre, r.clave_materia_r, t.nombre AS nombre_r, r.Cursada_o_Aprobada
  FROM MateriasRequisito r JOIN Materias t ON t.clave_materia = r.clave_materia_r LEFT JOIN Materias m ON m.clave_materia = r.clave_materia
 WHERE (t.clave_area = 0 OR t.clave_departamento = 0)
   AND r.clave_carrera = ifnull(nullif(trim(ifnull(@carrera, '')), ''), (SELECT clave_carrera FROM AlumnosDatosFacultad WHERE clave_unica = @clave ORDER BY generacion DESC LIMIT 1))
   AND r.clave_plan_estudios = ifnull(nullif(@plan, 0), (SELECT clave_plan_estudios FROM AlumnosDatosFacultad WHERE clave_unica = @clave ORDER BY generacion DESC LIMIT 1))
 ORDER BY r.clave_materia, r.clave_materia_r;
