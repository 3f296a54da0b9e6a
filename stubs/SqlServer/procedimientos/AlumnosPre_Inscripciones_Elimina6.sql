-- Borra solo la pre-inscripción de la materia (@materia_rev: la que se cursa). @resultado: '1' si la borró, '0' si no había.
DELETE FROM AlumnosPre_Inscripciones WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @materia_rev;
SELECT CASE WHEN changes() > 0 THEN '1' ELSE '0' END AS "@resultado";
