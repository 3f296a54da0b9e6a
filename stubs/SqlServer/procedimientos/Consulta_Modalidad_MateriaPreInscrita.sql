-- Modalidad y tipo de electiva con que está pre-inscrita la materia (la que se cursa o la del plan que cubre).
SELECT id_tipo_modalidad, COALESCE(id_tipo_electiva, 0) AS id_tipo_electiva FROM AlumnosPre_Inscripciones
WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND (clave_materia = @clave_materia OR clave_materia_revalidacion_normal = @clave_materia);
