-- Calificaciones del alumno en su carrera y plan: kardex y parciales.
SELECT k.clave_materia, m.nombre, k.clave_ciclo_escolar, k.periodo, k.calificacion, k.estado_materia, k.numero_oportunidad, k.clave_tipo_examen
FROM kardex k LEFT JOIN Materias m ON m.clave_materia = k.clave_materia
WHERE k.clave_unica = @clave_unica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan ORDER BY k.clave_ciclo_escolar, k.periodo, k.clave_materia;
SELECT p.clave_materia, p.clave_ciclo_escolar, p.periodo, p.parcial, p.calificacion FROM CalificacionesParciales p
WHERE p.clave_unica = @clave_unica ORDER BY p.clave_ciclo_escolar, p.periodo, p.clave_materia, p.parcial;
