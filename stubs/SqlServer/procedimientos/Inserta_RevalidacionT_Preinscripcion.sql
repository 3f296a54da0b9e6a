-- Revalidación temporal: @clave_materiar cubre @clave_materiap del plan este ciclo, y queda pre-inscrita.
-- Código: 1 insertó, -4 ya tenía pre-inscrita la materia del plan, -3 no registró la revalidación, -5 no pre-inscribió.
SELECT count(*) AS "@existia" FROM AlumnosPre_Inscripciones WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND (clave_materia = @clave_materiap OR clave_materia_revalidacion_normal = @clave_materiap);
INSERT INTO RevalidacionesTemporales (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_mat_plan, clave_mat_reval, rpe_autorizo, tipo_autoriza, fecha)
SELECT @clave_unica, @carrera, @plan, @generacion, @ciclo, @periodo, @clave_materiap, @clave_materiar, @rpe_autoriza, @tipo_autoriza, @fecha WHERE @existia = 0;
SELECT changes() AS "@revalidada";
INSERT INTO AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal, id_tipo_modalidad, tipo_materia, id_tipo_electiva, fecha, autorizo, tipo_autoriza, num_oportunidad, nivel_materia, id_edo_preinscripcion, id_opcion_servicio, preinscribio, id_InscripcionxConsejoTecnico)
SELECT @clave_unica, @carrera, @plan, @generacion, @ciclo, @periodo, @clave_materiar, @clave_materiap, @tipo_modalidad, @tipo_materia, @id_tipo_electiva, @fecha, @autorizo, @tipo_autoriza, @num_oportunidad, @nivel, @edo_preinscripcion, @id_opcion_servicio, @preinscribio, @id_InscripcionxConsejoTecnico WHERE @revalidada > 0;
SELECT changes() AS "@preinscrita";
INSERT INTO InscripcionxConsejoTecnicoPendientes (id_InscripcionxConsejoTecnico, clave_unica, clave_ciclo_escolar, periodo, clave_materia, clave_materia_pendiente)
SELECT @id_InscripcionxConsejoTecnico, @clave_unica, @ciclo, @periodo, @clave_materiap, col1 FROM param WHERE col1 <> '0' AND @preinscrita > 0;
SELECT CASE WHEN @existia > 0 THEN -4 WHEN @revalidada = 0 THEN -3 WHEN @preinscrita = 0 THEN -5 ELSE 1 END AS resultado;
