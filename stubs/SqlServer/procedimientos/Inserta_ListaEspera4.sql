-- Pone al alumno en la lista de espera del grupo con su problema para inscribir. Código: 1 lo agregó,
-- 0 ya estaba (se actualiza el problema), -1 ya tiene la materia inscrita.
SELECT (SELECT count(*) FROM AlumnosInscripciones WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @clave_materia) AS "@inscrita",
 (SELECT count(*) FROM ListaEspera WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @clave_materia AND clave_grupo = @clave_grupo) AS "@enlista";
UPDATE ListaEspera SET problema_inscribir = @problema_inscribir WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @clave_materia AND clave_grupo = @clave_grupo AND @inscrita = 0;
INSERT INTO ListaEspera (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_grupo, problema_inscribir)
SELECT @clave_unica, @carrera, @plan, @generacion, @ciclo, @periodo, @clave_materia, @clave_grupo, @problema_inscribir WHERE @inscrita = 0 AND @enlista = 0;
SELECT CASE WHEN @inscrita > 0 THEN -1 WHEN @enlista > 0 THEN 0 ELSE 1 END AS resultado;
