-- Materias inscritas del alumno en el ciclo, con su grupo; la primera columna es la clave de la materia.
SELECT i.clave_materia, m.nombre, i.clave_grupo, i.clave_materia_revalidacion_normal, i.num_oportunidad, i.id_edo_inscripcion, i.id_tipo_modalidad, i.clave_paquete
FROM AlumnosInscripciones i LEFT JOIN Materias m ON m.clave_materia = i.clave_materia
WHERE i.clave_unica = @clave_unica AND i.cve_carrera = @carrera AND i.cve_plan_estudios = @plan AND i.generacion = @generacion AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
ORDER BY i.clave_materia;
