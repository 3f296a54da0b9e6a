-- Pre-inscribe la optativa @clave_materiai en el lugar de @clave_materiar del plan, autorizada por @rpe_autoriza; la
-- materia normal que cubre es @clave_materia_revalidacion_normal (0, la misma @clave_materiar).
-- Seis conjuntos: veces aprobada en kardex, pre-inscripción previa, insertadas, condiciones (@param), código
-- (-4 ya aprobada, 0 ya pre-inscrita, 1 insertó, -3 no insertó) y el renglón pre-inscrito.
SELECT (SELECT count(*) FROM kardex WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_materia = @clave_materiai AND estado_materia = 'A') AS "@aprobada",
 (SELECT count(*) FROM AlumnosPre_Inscripciones WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND (clave_materia = @clave_materiai OR clave_materia_revalidacion_normal = @clave_materiar)) AS "@existia";
SELECT @aprobada AS aprobada;
SELECT @existia AS existia;
INSERT INTO AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal, clave_materia_intermedia, id_tipo_modalidad, tipo_materia, id_tipo_electiva, fecha, autorizo, tipo_autoriza, num_oportunidad, nivel_materia, id_edo_preinscripcion, preinscribio, id_InscripcionxConsejoTecnico)
SELECT @clave_unica, @carrera, @plan, @generacion, @ciclo, @periodo, @clave_materiai, COALESCE(NULLIF(@clave_materia_revalidacion_normal, 0), @clave_materiar), @clave_materiai, @tipo_modalidad, @tipomateria, 0, @fecha, @rpe_autoriza, @tipo_autoriza, @oportunidad, @nivel, 1, @preinscribio, @id_InscripcionxConsejoTecnico WHERE @aprobada = 0 AND @existia = 0;
SELECT changes() AS "@insertadas";
SELECT @insertadas AS insertadas;
INSERT INTO InscripcionxConsejoTecnicoPendientes (id_InscripcionxConsejoTecnico, clave_unica, clave_ciclo_escolar, periodo, clave_materia, clave_materia_pendiente)
SELECT @id_InscripcionxConsejoTecnico, @clave_unica, @ciclo, @periodo, @clave_materiar, col1 FROM param WHERE col1 <> '0' AND @insertadas > 0;
SELECT count(*) AS condiciones FROM InscripcionxConsejoTecnicoPendientes WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @clave_materiar;
SELECT CASE WHEN @aprobada > 0 THEN -4 WHEN @existia > 0 THEN 0 WHEN @insertadas > 0 THEN 1 ELSE -3 END AS resultado;
SELECT * FROM AlumnosPre_Inscripciones WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @clave_materiai;
