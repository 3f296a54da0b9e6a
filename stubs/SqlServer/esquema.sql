-- Esquema de la base SQLite del sustituto de SQL Server (stubs/SqlServer): no es SQL Server.
-- Se ejecuta una sola vez, al crear un archivo de base de datos nuevo. Cada sentencia termina en ';'.
-- Aquí van las sentencias CREATE TABLE (tipos: INT, BIGINT, BIT, DECIMAL(p,s), DATETIME, VARCHAR(n), ...).

-- Planes de estudio de cada carrera; orden_niveles es "inicio-fin", periodo_lectivo 'S' semestral o 'A' anual.
CREATE TABLE PlanesEstudios (clave_carrera CHAR(3), clave_plan_estudios INT, orden_niveles VARCHAR(10), periodo_lectivo CHAR(1), nombre VARCHAR(100));

-- Datos del alumno en su facultad: nivel actual, promedio, condición ('R' regular), servicio social y prácticas liberados.
CREATE TABLE AlumnosDatosFacultad (clave_unica INT, clave_carrera CHAR(3), clave_plan_estudios INT, generacion INT, nivel SMALLINT, promedio DECIMAL(5,2), clave_grado CHAR(1), tipo_ingreso INT, area_especializacion SMALLINT, RegistroPortalAlumos BIT, condicion CHAR(1), servicio_social_liberado BIT, practicas_liberadas BIT);

-- Carreras y la facultad a la que pertenecen.
CREATE TABLE Carreras (clave_carrera CHAR(3), nombre VARCHAR(100), clave_facultad CHAR(3));

-- Catálogo de materias (clave_tipo: tipo de materia; clave_area 0 o clave_departamento 0: taller).
CREATE TABLE Materias (clave_materia INT, nombre VARCHAR(100), clave_habitat CHAR(3), numero_examenes SMALLINT, creditos SMALLINT, clave_tipo SMALLINT, clave_area SMALLINT, clave_departamento SMALLINT, nivel SMALLINT);

-- Materias de cada plan de estudios con su nivel; tipo_materia 'OBLI'/'OPTA', materia_comun 1 si es común.
CREATE TABLE MateriasxPlanEstudios (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, nivel SMALLINT, tipo_materia VARCHAR(4), clave_tipo SMALLINT, materia_comun BIT, area_especializacion SMALLINT);

-- Seriación: clave_materia_r es requisito de clave_materia; Cursada_o_Aprobada 'C' o 'A'.
CREATE TABLE MateriasRequisito (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, clave_materia_r INT, Cursada_o_Aprobada CHAR(1));

-- Revalidaciones: clave_materia (de clave_plan_estudios, el plan que se cursa) revalida clave_materia_revalidada (de clave_plan_revalidada, el plan del alumno).
CREATE TABLE MateriasRevalidadas (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, clave_plan_revalidada INT, clave_materia_revalidada INT, clave_tipo SMALLINT, incluyente BIT, area_especializacion SMALLINT);

-- Electivas de un plan y las materias que las cubren (opciones).
CREATE TABLE MateriasElectivasxOpcion (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, clave_materia_opcion INT, nivel SMALLINT, clave_tipo SMALLINT, id_tipo_electiva SMALLINT);

-- Kardex: calificaciones del alumno; estado_materia 'A' aprobada o 'R' reprobada.
CREATE TABLE kardex (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_materia INT, clave_materia_revalidada INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), calificacion DECIMAL(4,2), estado_materia CHAR(1), numero_oportunidad DECIMAL(2,0), clave_tipo_examen DECIMAL(2,0));

-- Pre-inscripciones: clave_materia la que se cursa, clave_materia_revalidacion_normal la del plan que cubre.
CREATE TABLE AlumnosPre_Inscripciones (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, clave_materia_revalidacion_normal INT, clave_materia_intermedia INT, id_tipo_modalidad SMALLINT, tipo_materia SMALLINT, id_tipo_electiva SMALLINT, fecha DATETIME, autorizo VARCHAR(50), tipo_autoriza SMALLINT, num_oportunidad SMALLINT, nivel_materia SMALLINT, id_edo_preinscripcion SMALLINT, id_opcion_servicio CHAR(1), incluyente BIT, modular BIT, preinscribio VARCHAR(80), id_InscripcionxConsejoTecnico BIGINT);

-- Inscripciones en grupo: clave_materia la que se cursa, clave_materia_revalidacion_normal la del plan.
CREATE TABLE AlumnosInscripciones (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, clave_materia_revalidacion_normal INT, clave_carrera_materia CHAR(3), clave_grupo CHAR(3), clave_paquete CHAR(2), id_tipo_modalidad SMALLINT, id_tipo_electiva INT, num_oportunidad SMALLINT, id_edo_inscripcion SMALLINT, clave_tipo SMALLINT, es_comun BIT, inscribio VARCHAR(50), fecha DATETIME);

-- Grupos de una materia en un ciclo, con su cupo (y su paquete, 'XX' si no va en uno).
CREATE TABLE GruposMaterias (clave_materia INT, clave_grupo CHAR(3), clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_carrera CHAR(3), clave_plan_estudios INT, clave_paquete CHAR(2), nivel SMALLINT, cupo INT);

-- Horario y profesor de cada grupo.
CREATE TABLE ProfesoresMateriasHorario (clave_materia INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_grupo CHAR(3), rpe_profesor INT, dias VARCHAR(20), hora_inicio VARCHAR(5), hora_final VARCHAR(5), clave_salon VARCHAR(10));

-- Calificaciones parciales de una materia inscrita.
CREATE TABLE CalificacionesParciales (clave_unica INT, clave_materia INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), parcial SMALLINT, calificacion DECIMAL(4,2));

-- Lista de espera de un grupo; problema_inscribir es EVITA_INSCRIBIR.
CREATE TABLE ListaEspera (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, clave_grupo CHAR(3), problema_inscribir SMALLINT);

-- Correos de inscripción por consejo técnico: materias con el mismo id_correo van en un envío.
CREATE TABLE CorreosInscripcionxConsejoTecnico (id_correo INT, clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, fechaHoraEnviado DATETIME, fechaHoraRespondido DATETIME);

-- Pago de inscripción del alumno en un ciclo: pagado o exento.
CREATE TABLE PagosInscripcion (clave_unica INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), pagado BIT, exento BIT);

-- Materias pendientes (condiciones) de una pre-inscripción por consejo técnico.
CREATE TABLE InscripcionxConsejoTecnicoPendientes (id_InscripcionxConsejoTecnico BIGINT, clave_unica INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, clave_materia_pendiente INT, id_tipoCondicional SMALLINT);

-- Revalidaciones temporales: clave_mat_reval cubre clave_mat_plan en ese ciclo, autorizada por rpe_autorizo.
CREATE TABLE RevalidacionesTemporales (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_mat_plan INT, clave_mat_reval INT, rpe_autorizo INT, tipo_autoriza SMALLINT, fecha DATETIME);

-- Cursos de inglés (clave_materia) y la materia del plan que cubren (clave_materia_plan).
CREATE TABLE MateriasInglesxPlan (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, clave_materia_plan INT, nivel SMALLINT);

-- Bitácora de inscripciones.
CREATE TABLE BITACORA_LOG_INSCRIPCIONES_LIC (clave_unica INT, clave_materia INT, clave_grupo CHAR(3), clave_ciclo_escolar CHAR(9), periodo CHAR(2), id_estado_log SMALLINT, id_proceso CHAR(2), modifico VARCHAR(80), errror VARCHAR(200), id_logaplicacion SMALLINT, id_logproceso SMALLINT, id_logtramite SMALLINT, clave_ciclo_escolar_tramite CHAR(9), periodo_tramite CHAR(2), cve_plan_estudios INT, cve_carrera CHAR(3), generacion INT, dir VARCHAR(40), maquina VARCHAR(120), otros VARCHAR(180), id_logtipo_proceso SMALLINT);

-- Equivalencias: clave_materia del plan equivale a clave_materia_equivalente.
CREATE TABLE MateriasEquivalencias (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, clave_materia_equivalente INT);

-- Materias de un plan que se imparten una vez al año.
CREATE TABLE MateriasImparticionAnual (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT);

-- Laboratorios asociados a una materia del plan.
CREATE TABLE MateriasLaboratorio (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, clave_materia_laboratorio INT);

-- Calendario: id_proceso ('01' inscripción, '02' pre-inscripción, '16'/'17' de posgrado, '18' solicitudes) de tipo id_tipo_proceso, vigente de fecha_inicial a fecha_final.
CREATE TABLE CalendarioProcesos (id_proceso CHAR(2), id_tipo_proceso INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), fecha_inicial DATETIME, fecha_final DATETIME);

-- Modalidad de inscripción de un ciclo (MODALIDAD: 1 niveles, 2 línea de corte, 4 paquetes...).
CREATE TABLE ModalidadInscripcion (clave_ciclo_escolar CHAR(9), periodo CHAR(2), id_tipo_modalidad INT);

-- Cortes de niveles: niveles es la lista "3, 6, 9".
CREATE TABLE NivelesCorte (id_nivel_corte INT, niveles VARCHAR(40), descripcion VARCHAR(100));

-- Corte de niveles que usa el plan de una carrera.
CREATE TABLE PlanesCarrerasxCorte (clave_carrera CHAR(3), clave_plan_estudios INT, id_nivel_corte INT);

-- Autorizaciones del personal para pre-inscribir una materia del plan (clave_tipo_autorizacion: TIPO_AUTORIZA).
CREATE TABLE AutorizacionesMaterias (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, clave_tipo_autorizacion SMALLINT, rpe_autoriza INT, fecha_autorizacion DATETIME);

-- Nombre de cada tipo de autorización.
CREATE TABLE TiposAutorizacion (clave_tipo_autorizacion SMALLINT, nombre VARCHAR(60));

-- Profesores que pueden autorizar, hasta fecha_termino.
CREATE TABLE ProfesoresAutorizan (rpe_profesor INT, nombre VARCHAR(100), fecha_termino DATETIME);

-- Nombre de cada tipo de electiva libre.
CREATE TABLE TiposElectivaLibre (id_tipo_electiva SMALLINT, nombre VARCHAR(60));

-- Solicitudes de autorización de los alumnos (estatus 1 solicitada, 2 autorizada, 3 aplicada, 4 rechazada), con el grupo pedido.
CREATE TABLE SolicitudesAutorizacion (id_solicitud INT, clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia_plan INT, clave_materia_solicitud INT, clave_grupo CHAR(3), estatus SMALLINT, fecha_solicitud DATETIME, fecha_autorizacion DATETIME, fecha_aplicacion DATETIME, rpe_autoriza INT, correo VARCHAR(100));
