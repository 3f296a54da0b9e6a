-- Inscripción del alumno en el ciclo (materia, grupo, estado); -1 si no tiene datos en esa carrera, plan y generación.
SELECT i.clave_materia, m.nombre, i.clave_grupo, i.id_edo_inscripcion FROM AlumnosInscripciones i LEFT JOIN Materias m ON m.clave_materia = i.clave_materia
WHERE i.clave_unica = @clave_unica AND i.cve_carrera = @clave_carrera AND i.cve_plan_estudios = @clave_plan_estudios AND i.generacion = @generacion AND i.clave_ciclo_escolar = @clave_ciclo_escolar AND i.periodo = @periodo
UNION ALL SELECT -1, NULL, NULL, NULL WHERE NOT EXISTS (SELECT 1 FROM AlumnosDatosFacultad WHERE clave_unica = @clave_unica AND clave_carrera = @clave_carrera AND clave_plan_estudios = @clave_plan_estudios AND generacion = @generacion)
ORDER BY 1;
