-- Autorizaciones del alumno en el ciclo. Cuatro conjuntos: revalidaciones temporales (clave_materia_revalidada cubre
-- clave_materia_inscribir del plan), autorizaciones para pre-inscribir, tercera vez con revalidación y condiciones.
SELECT r.clave_mat_plan AS clave_materia_inscribir, COALESCE(p.nombre, 'RPE ' || r.rpe_autorizo) AS profesor, COALESCE(m.nombre, '') AS materia,
 r.clave_ciclo_escolar, r.periodo, r.fecha AS fecha_autorizacion, r.clave_mat_reval AS clave_materia_revalidada, r.tipo_autoriza AS clave_tipo_autorizacion
FROM RevalidacionesTemporales r LEFT JOIN ProfesoresAutorizan p ON p.rpe_profesor = r.rpe_autorizo LEFT JOIN Materias m ON m.clave_materia = r.clave_mat_plan
WHERE r.clave_unica = @clave AND r.cve_carrera = @carrera AND r.cve_plan_estudios = @plan AND r.generacion = @generacion AND r.clave_ciclo_escolar = @ciclo AND r.periodo = @periodo;
SELECT a.clave_materia, COALESCE(p.nombre, 'RPE ' || a.rpe_autoriza) AS profesor, COALESCE(m.nombre, '') AS materia, COALESCE(t.nombre, '') AS nombre,
 a.clave_ciclo_escolar, a.periodo, a.fecha_autorizacion, a.clave_tipo_autorizacion
FROM AutorizacionesMaterias a LEFT JOIN ProfesoresAutorizan p ON p.rpe_profesor = a.rpe_autoriza LEFT JOIN Materias m ON m.clave_materia = a.clave_materia
 LEFT JOIN TiposAutorizacion t ON t.clave_tipo_autorizacion = a.clave_tipo_autorizacion
WHERE a.clave_unica = @clave AND a.cve_carrera = @carrera AND a.cve_plan_estudios = @plan AND a.generacion = @generacion AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo;
SELECT a.clave_materia AS clave_materia_inscribir FROM AutorizacionesMaterias a
WHERE a.clave_unica = @clave AND a.cve_carrera = @carrera AND a.cve_plan_estudios = @plan AND a.generacion = @generacion AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo
 AND a.clave_tipo_autorizacion = 1 AND EXISTS (SELECT 1 FROM RevalidacionesTemporales r WHERE r.clave_unica = a.clave_unica AND r.cve_carrera = a.cve_carrera
 AND r.cve_plan_estudios = a.cve_plan_estudios AND r.clave_ciclo_escolar = a.clave_ciclo_escolar AND r.periodo = a.periodo AND r.clave_mat_plan = a.clave_materia);
SELECT clave_materia, id_InscripcionxConsejoTecnico AS id_inscripcionxConsejoTecnico, COALESCE(id_tipoCondicional, 0) AS id_tipoCondicional, clave_materia_pendiente
FROM InscripcionxConsejoTecnicoPendientes WHERE clave_unica = @clave AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
