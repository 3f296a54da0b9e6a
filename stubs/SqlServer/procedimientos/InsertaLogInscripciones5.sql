-- Registra un movimiento de inscripción en la bitácora; devuelve cuántos renglones insertó.
INSERT INTO BITACORA_LOG_INSCRIPCIONES_LIC (clave_unica, clave_materia, clave_grupo, clave_ciclo_escolar, periodo, id_estado_log, id_proceso, modifico, errror, id_logaplicacion, id_logproceso, id_logtramite,
 clave_ciclo_escolar_tramite, periodo_tramite, cve_plan_estudios, cve_carrera, generacion, dir, maquina, otros, id_logtipo_proceso)
VALUES (@clave_unica, @clave_materia, @clave_grupo, @clave_ciclo_escolar, @periodo, @id_estado_log, @id_proceso, @modifico, @errror, @id_logaplicacion, @id_logproceso, @id_logtramite,
 @clave_ciclo_escolar_tramite, @periodo_tramite, @plan, @carrera, @generacion, @dir, @maquina, @otros, @id_logtipo_proceso);
SELECT changes() AS insertados;
