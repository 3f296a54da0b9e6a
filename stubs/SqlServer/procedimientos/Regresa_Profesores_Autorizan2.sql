-- Profesores que pueden autorizar y la fecha en que termina su encargo.
SELECT rpe_profesor, nombre, fecha_termino FROM ProfesoresAutorizan ORDER BY fecha_termino;
