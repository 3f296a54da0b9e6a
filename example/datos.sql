-- Base pequeña del ejemplo: la carrera de Economía (planes 2006 y 2016) y un alumno, 250001, de la generación 2022,
-- con su kardex, sus pre-inscripciones y sus inscripciones de 2024-2025 S1. correr.sh la carga después de esquema.sql.
INSERT INTO Carreras (clave_carrera, nombre, clave_facultad) VALUES ('ECO', 'ECONOMIA', '015');
INSERT INTO PlanesEstudios (clave_carrera, clave_plan_estudios, orden_niveles, periodo_lectivo, nombre) VALUES
 ('ECO', 2006, '1-10', 'S', 'Plan 2006'), ('ECO', 2016, '1-10', 'S', 'Plan 2016');
INSERT INTO Materias (clave_materia, nombre, clave_habitat, numero_examenes, creditos, clave_tipo, clave_area, clave_departamento, nivel) VALUES
 (1001, 'MATEMATICAS I', '015', 3, 8, 1, 1, 10, 1), (1002, 'CONTABILIDAD', '015', 3, 8, 1, 2, 11, 1),
 (1003, 'MICROECONOMIA', '015', 3, 8, 1, 1, 10, 2), (1004, 'TALLER DE REDACCION', '015', 1, 4, 1, 0, 0, 1),
 (1005, 'MACROECONOMIA', '015', 3, 8, 2, 1, 10, 3), (1006, 'ELECTIVA COMPLEMENTARIA I', '015', 3, 6, 4, 2, 11, 4),
 (1007, 'ESTADISTICA', '015', 3, 8, 1, 1, 10, 2),
 (3001, 'ALGEBRA', '015', 3, 8, 1, 1, 10, 1), (3002, 'MACROECONOMIA AVANZADA', '015', 3, 8, 1, 1, 10, 3),
 (3003, 'HISTORIA ECONOMICA', '015', 3, 6, 4, 2, 11, 4), (3004, 'ECONOMIA AMBIENTAL', '015', 3, 6, 4, 2, 11, 4);
INSERT INTO MateriasxPlanEstudios (clave_carrera, clave_plan_estudios, clave_materia, nivel, tipo_materia, clave_tipo, materia_comun, area_especializacion) VALUES
 ('ECO', 2006, 1001, 1, 'OBLI', 1, 1, 0), ('ECO', 2006, 1002, 1, 'OBLI', 1, 0, 0), ('ECO', 2006, 1003, 2, 'OBLI', 1, 1, 0),
 ('ECO', 2006, 1004, 1, 'OBLI', 3, 0, 0), ('ECO', 2006, 1005, 3, 'OPTA', 2, 0, 0), ('ECO', 2006, 1006, 4, 'OBLI', 4, 0, 0),
 ('ECO', 2006, 1007, 2, 'OBLI', 1, 0, 0), ('ECO', 2016, 3001, 1, 'OBLI', 1, 0, 0), ('ECO', 2016, 3002, 3, 'OBLI', 1, 0, 0);
INSERT INTO MateriasRequisito (clave_carrera, clave_plan_estudios, clave_materia, clave_materia_r, Cursada_o_Aprobada) VALUES
 ('ECO', 2006, 1003, 1001, 'A'), ('ECO', 2006, 1003, 1004, 'A'), ('ECO', 2006, 1005, 1003, 'C');
INSERT INTO MateriasRevalidadas (clave_carrera, clave_plan_estudios, clave_materia, clave_plan_revalidada, clave_materia_revalidada, clave_tipo, incluyente, area_especializacion) VALUES
 ('ECO', 2016, 3001, 2006, 1001, 1, 1, 0), ('ECO', 2016, 3002, 2006, 1005, 2, 0, 0);
INSERT INTO MateriasElectivasxOpcion (clave_carrera, clave_plan_estudios, clave_materia, clave_materia_opcion, nivel, clave_tipo) VALUES
 ('ECO', 2006, 1006, 3003, 4, 4), ('ECO', 2006, 1006, 3004, 4, 4);
INSERT INTO AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, nivel, promedio, clave_grado, tipo_ingreso, area_especializacion, RegistroPortalAlumos) VALUES
 (250001, 'ECO', 2006, 2022, 5, 8.5, 'L', 1, 0, 1);
INSERT INTO kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, calificacion, estado_materia, numero_oportunidad, clave_tipo_examen) VALUES
 (250001, 'ECO', 2006, 2022, 1001, '2022-2023', 'S1', 9, 'A', 1, 1), (250001, 'ECO', 2006, 2022, 1002, '2022-2023', 'S1', 5, 'R', 1, 1),
 (250001, 'ECO', 2006, 2022, 1004, '2022-2023', 'S2', 8, 'A', 1, 1);
-- Pre-inscritas: MICROECONOMIA, CONTABILIDAD (segunda vez) y MACROECONOMIA AVANZADA del plan 2016, que revalida MACROECONOMIA.
INSERT INTO AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal,
 id_tipo_modalidad, tipo_materia, fecha, autorizo, num_oportunidad, nivel_materia, id_edo_preinscripcion, incluyente, modular) VALUES
 (250001, 'ECO', 2006, 2022, '2024-2025', 'S1', 1003, 1003, 4, 11, '2024-07-01 09:00:00', '', 1, 2, 1, 0, 0),
 (250001, 'ECO', 2006, 2022, '2024-2025', 'S1', 1002, 1002, 4, 10, '2024-07-01 09:02:00', '', 2, 1, 1, 0, 0),
 (250001, 'ECO', 2006, 2022, '2024-2025', 'S1', 3002, 1005, 5, 20, '2024-07-01 09:05:00', '', 1, 0, 0, 0, 0);
-- Inscritas: MICROECONOMIA en grupo y las altas pedidas de CONTABILIDAD y MACROECONOMIA AVANZADA.
INSERT INTO AlumnosInscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal,
 clave_grupo, clave_paquete, id_tipo_modalidad, num_oportunidad, id_edo_inscripcion, clave_tipo) VALUES
 (250001, 'ECO', 2006, 2022, '2024-2025', 'S1', 1003, 1003, 'G01', 'P1', 4, 1, 1, 1),
 (250001, 'ECO', 2006, 2022, '2024-2025', 'S1', 1002, 1002, 'G02', 'P1', 4, 2, 0, 1),
 (250001, 'ECO', 2006, 2022, '2024-2025', 'S1', 3002, 1005, 'G03', 'P1', 5, 1, 0, 1);
