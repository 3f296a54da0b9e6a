-- Pre-inscribe @materia (cubre @clave_materia_revalidacion_normal del plan; vacía, la misma materia).
-- Conjuntos: pre-inscripciones que ya tenía de la materia, y las que insertó. Las materias pendientes de @param
-- (las que no son '0') quedan como condiciones de @id_InscripcionxConsejoTecnico.
SELECT count(*) AS "@existia" FROM AlumnosPre_Inscripciones WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @materia;
SELECT @existia AS existia;
INSERT INTO AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal, id_tipo_modalidad, tipo_materia, id_tipo_electiva, fecha, autorizo, num_oportunidad, nivel_materia, id_edo_preinscripcion, id_opcion_servicio, preinscribio, id_InscripcionxConsejoTecnico)
SELECT @clave, @carrera, @plan, @generacion, @ciclo, @periodo, @materia, COALESCE(NULLIF(@clave_materia_revalidacion_normal, ''), @materia), @tipo_modalidad, @tipo_materia, @id_tipo_electiva, @fecha, @autorizo, @num_oportunidad, @nivel, @edo_preinscripcion, @id_opcion_servicio, @preinscribio, @id_InscripcionxConsejoTecnico WHERE @existia = 0;
SELECT changes() AS insertadas;
INSERT INTO InscripcionxConsejoTecnicoPendientes (id_InscripcionxConsejoTecnico, clave_unica, clave_ciclo_escolar, periodo, clave_materia, clave_materia_pendiente)
SELECT @id_InscripcionxConsejoTecnico, @clave, @ciclo, @periodo, @materia, col1 FROM param WHERE col1 <> '0' AND @existia = 0;
