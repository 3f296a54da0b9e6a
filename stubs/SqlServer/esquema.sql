-- Esquema de la base SQLite del sustituto de SQL Server (stubs/SqlServer): no es SQL Server.
-- Se ejecuta una sola vez, al crear un archivo de base de datos nuevo. Cada sentencia termina en ';'.
-- Aquí van las sentencias CREATE TABLE (tipos: INT, BIGINT, BIT, DECIMAL(p,s), DATETIME, VARCHAR(n), ...).

-- Planes de estudio de cada carrera; orden_niveles es "inicio-fin", periodo_lectivo 'S' semestral o 'A' anual.
CREATE TABLE PlanesEstudios (clave_carrera CHAR(3), clave_plan_estudios INT, orden_niveles VARCHAR(10), periodo_lectivo CHAR(1), nombre VARCHAR(100));

-- Datos del alumno en su facultad: nivel actual y promedio.
CREATE TABLE AlumnosDatosFacultad (clave_unica INT, clave_carrera CHAR(3), clave_plan_estudios INT, generacion INT, nivel SMALLINT, promedio DECIMAL(5,2), clave_grado CHAR(1), tipo_ingreso INT, area_especializacion SMALLINT, RegistroPortalAlumos BIT);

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
CREATE TABLE MateriasElectivasxOpcion (clave_carrera CHAR(3), clave_plan_estudios INT, clave_materia INT, clave_materia_opcion INT, nivel SMALLINT, clave_tipo SMALLINT);

-- Kardex: calificaciones del alumno; estado_materia 'A' aprobada o 'R' reprobada.
CREATE TABLE kardex (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_materia INT, clave_materia_revalidada INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), calificacion DECIMAL(4,2), estado_materia CHAR(1), numero_oportunidad SMALLINT, clave_tipo_examen DECIMAL(2,0));

-- Pre-inscripciones: clave_materia la que se cursa, clave_materia_revalidacion_normal la del plan que cubre.
CREATE TABLE AlumnosPre_Inscripciones (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, clave_materia_revalidacion_normal INT, clave_materia_intermedia INT, id_tipo_modalidad SMALLINT, tipo_materia SMALLINT, id_tipo_electiva SMALLINT, fecha DATETIME, autorizo VARCHAR(50), tipo_autoriza SMALLINT, num_oportunidad SMALLINT, nivel_materia SMALLINT, id_edo_preinscripcion SMALLINT, id_opcion_servicio CHAR(1), incluyente BIT, modular BIT, preinscribio VARCHAR(80), id_InscripcionxConsejoTecnico BIGINT);

-- Inscripciones en grupo: clave_materia la que se cursa, clave_materia_revalidacion_normal la del plan.
CREATE TABLE AlumnosInscripciones (clave_unica INT, cve_carrera CHAR(3), cve_plan_estudios INT, generacion INT, clave_ciclo_escolar CHAR(9), periodo CHAR(2), clave_materia INT, clave_materia_revalidacion_normal INT, clave_carrera_materia CHAR(3), clave_grupo CHAR(3), clave_paquete CHAR(2), id_tipo_modalidad SMALLINT, id_tipo_electiva INT, num_oportunidad SMALLINT, id_edo_inscripcion SMALLINT, clave_tipo SMALLINT, es_comun BIT, inscribio VARCHAR(50), fecha DATETIME);
