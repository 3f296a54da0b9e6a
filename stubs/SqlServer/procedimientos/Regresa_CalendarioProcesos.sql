-- Procesos del calendario vigentes en @fecha (las dos fechas cuentan).
SELECT id_proceso, id_tipo_proceso, clave_ciclo_escolar, periodo, fecha_inicial, fecha_final FROM CalendarioProcesos
WHERE date(fecha_inicial) <= date(@fecha) AND date(fecha_final) >= date(@fecha) ORDER BY id_proceso, id_tipo_proceso;
