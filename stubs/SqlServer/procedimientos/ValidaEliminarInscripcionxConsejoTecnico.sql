-- Correo de la inscripción por consejo técnico de la materia: -1 no tiene, 0 enviado sin respuesta, 1 respondido,
-- 2 el mismo correo lleva varias materias (un renglón por materia, con su nombre).
SELECT CASE WHEN (SELECT count(*) FROM CorreosInscripcionxConsejoTecnico c2 WHERE c2.id_correo = c.id_correo) > 1 THEN 2 WHEN c.fechaHoraRespondido IS NULL THEN 0 ELSE 1 END AS resultado,
 m.nombre, c.fechaHoraEnviado, c.fechaHoraRespondido
FROM CorreosInscripcionxConsejoTecnico c0 JOIN CorreosInscripcionxConsejoTecnico c ON c.id_correo = c0.id_correo LEFT JOIN Materias m ON m.clave_materia = c.clave_materia
WHERE c0.clave_unica = @claveUnica AND c0.cve_carrera = @carrera AND c0.cve_plan_estudios = @plan AND c0.generacion = @generacion AND c0.clave_ciclo_escolar = @ciclo AND c0.periodo = @periodo AND c0.clave_materia = @claveMateria
UNION ALL SELECT -1, NULL, NULL, NULL WHERE NOT EXISTS (SELECT 1 FROM CorreosInscripcionxConsejoTecnico WHERE clave_unica = @claveUnica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @claveMateria);
