-- Calificaciones de una materia del alumno: kardex, parciales y la inscripción en que las lleva.
SELECT clave_ciclo_escolar, periodo, calificacion, estado_materia, numero_oportunidad, clave_tipo_examen FROM kardex
WHERE clave_unica = @claveUnica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_materia = @claveMateria ORDER BY clave_ciclo_escolar, periodo;
SELECT p.clave_ciclo_escolar, p.periodo, p.parcial, p.calificacion FROM CalificacionesParciales p
WHERE p.clave_unica = @claveUnica AND p.clave_materia = @claveMateria ORDER BY p.clave_ciclo_escolar, p.periodo, p.parcial;
SELECT clave_ciclo_escolar, periodo, clave_grupo, id_edo_inscripcion FROM AlumnosInscripciones
WHERE clave_unica = @claveUnica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_materia = @claveMateria;
