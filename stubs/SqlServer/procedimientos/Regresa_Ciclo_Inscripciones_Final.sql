-- Ciclo y periodo más recientes del calendario: de pre-inscripción ('02', '16') y de inscripción ('01', '17'); '0000' si no hay.
SELECT clave_ciclo_escolar, periodo FROM (SELECT clave_ciclo_escolar, periodo FROM CalendarioProcesos WHERE id_proceso IN ('02', '16') UNION ALL SELECT '0000', '00')
ORDER BY clave_ciclo_escolar DESC, periodo DESC LIMIT 1;
SELECT clave_ciclo_escolar, periodo FROM (SELECT clave_ciclo_escolar, periodo FROM CalendarioProcesos WHERE id_proceso IN ('01', '17') UNION ALL SELECT '0000', '00')
ORDER BY clave_ciclo_escolar DESC, periodo DESC LIMIT 1;
