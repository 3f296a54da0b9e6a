-- Exámenes del alumno en la materia según el kardex, en el orden en que los presentó (primero el tipo de examen).
SELECT clave_tipo_examen, clave_ciclo_escolar, periodo, numero_oportunidad FROM kardex
WHERE clave_unica = @clave_unica AND clave_materia = @cve_materia AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion
ORDER BY clave_ciclo_escolar, periodo, rowid;
