-- Autorizaciones de lo pre-inscrito por el alumno en el ciclo, en diez conjuntos: 0 pre-inscripciones, 1 autorizaciones
-- del personal, 2 pre-inscritas con modalidad autorizada (tercera vez, condicionada, adelantada), 3 revalidaciones
-- temporales, 4 pre-inscritas por consejo, 5 tipos de autorización, 6 tipos de electiva libre, 7 electivas libres
-- pre-inscritas, 8 condiciones (materias pendientes) y 9 profesores que autorizan.
SELECT clave_materia, COALESCE(clave_materia_revalidacion_normal, clave_materia) AS clave_mat_plan, id_tipo_modalidad, id_edo_preinscripcion FROM AlumnosPre_Inscripciones
WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
SELECT clave_materia AS clave_mat_plan, clave_tipo_autorizacion, rpe_autoriza FROM AutorizacionesMaterias
WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
SELECT COALESCE(clave_materia_revalidacion_normal, clave_materia) AS clave_mat_plan, id_tipo_modalidad FROM AlumnosPre_Inscripciones
WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND id_tipo_modalidad IN (1, 2, 3);
SELECT clave_mat_plan, clave_mat_reval, rpe_autorizo FROM RevalidacionesTemporales
WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
SELECT COALESCE(clave_materia_revalidacion_normal, clave_materia) AS clave_mat_plan, id_InscripcionxConsejoTecnico FROM AlumnosPre_Inscripciones
WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND id_InscripcionxConsejoTecnico > 0;
SELECT clave_tipo_autorizacion, nombre FROM TiposAutorizacion;
SELECT id_tipo_electiva, nombre FROM TiposElectivaLibre;
SELECT COALESCE(clave_materia_revalidacion_normal, clave_materia) AS clave_mat_plan, id_tipo_electiva FROM AlumnosPre_Inscripciones
WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND id_tipo_electiva > 0;
SELECT clave_materia AS clave_mat_plan, id_InscripcionxConsejoTecnico AS id_inscripcionxConsejoTecnico, COALESCE(id_tipoCondicional, 0) AS id_tipoCondicional, clave_materia_pendiente
FROM InscripcionxConsejoTecnicoPendientes WHERE clave_unica = @clave AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
SELECT rpe_profesor, nombre, fecha_termino FROM ProfesoresAutorizan ORDER BY fecha_termino;
