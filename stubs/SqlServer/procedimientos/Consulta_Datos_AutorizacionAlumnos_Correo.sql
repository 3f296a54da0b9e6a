-- Solicitudes de autorización del alumno en el ciclo con el correo al que se avisa; un renglón con id_solicitud -1 si no tiene.
SELECT COALESCE(s.id_solicitud, -1) AS id_solicitud, s.clave_materia_plan, s.clave_materia_solicitud, s.clave_grupo, s.estatus, s.fecha_solicitud,
 s.fecha_autorizacion, s.fecha_aplicacion, s.rpe_autoriza, s.correo
FROM (SELECT 1) d LEFT JOIN SolicitudesAutorizacion s ON s.clave_unica = @clave_unica AND s.cve_carrera = @clave_carrera AND s.generacion = @generacion
 AND s.cve_plan_estudios = @clave_plan_estudios AND s.clave_ciclo_escolar = @clave_ciclo_escolar AND s.periodo = @periodo
ORDER BY s.fecha_solicitud, s.id_solicitud;
