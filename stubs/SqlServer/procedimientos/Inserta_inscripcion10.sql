-- Inscripción directa: inscribe @clave_materia en el grupo @clave_grupo sin mirar el cupo.
-- Código: 1 inscrita, 11 ya la tiene inscrita este ciclo.
SELECT (SELECT count(*) FROM AlumnosInscripciones WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @clave_materia) AS "@inscrita";
INSERT INTO AlumnosInscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal, clave_carrera_materia, clave_grupo, clave_paquete, id_tipo_modalidad, id_tipo_electiva, num_oportunidad, id_edo_inscripcion, clave_tipo, es_comun, inscribio, fecha)
SELECT @clave_unica, @carrera, @plan, @generacion, @ciclo, @periodo, @clave_materia, COALESCE(NULLIF(@clave_materia_revalidacion_normal, 0), @clave_materia), @clave_carrera, @clave_grupo, @paquete, @tipo_modalidad, @idTipoElectiva, @oportunidad, 1,
 (SELECT clave_tipo FROM Materias WHERE clave_materia = @clave_materia), @es_comun, @inscribiooo, datetime('now') WHERE @inscrita = 0;
SELECT CASE WHEN @inscrita > 0 THEN 11 WHEN changes() > 0 THEN 1 ELSE 0 END AS resultado;
