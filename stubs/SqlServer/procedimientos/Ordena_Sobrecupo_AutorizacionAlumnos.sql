-- Solicitudes de sobrecupo de un grupo en el ciclo, numeradas en el orden en que se pidieron; un renglón con orden -1 si no hay.
SELECT CASE WHEN s.id_solicitud IS NULL THEN -1 ELSE row_number() OVER (ORDER BY s.fecha_solicitud, s.id_solicitud) END AS orden,
 s.id_solicitud, s.clave_unica, s.clave_materia_plan, s.estatus, s.fecha_solicitud
FROM (SELECT 1) d LEFT JOIN SolicitudesAutorizacion s ON s.clave_materia_solicitud = @clave_materia AND s.clave_grupo = @grupo
 AND s.clave_ciclo_escolar = @ciclo AND s.periodo = @periodo
ORDER BY orden;
