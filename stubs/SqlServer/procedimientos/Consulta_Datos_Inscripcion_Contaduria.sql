-- Límite de Contaduría: materias inscritas en el ciclo sin contar inglés, inglés inscrito, condición del alumno ('R' regular) y promedio.
SELECT COUNT(*) AS materias FROM AlumnosInscripciones a
 WHERE a.clave_unica = @clave_unica AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo AND a.cve_carrera = @CLAVE_carrera
   AND a.cve_plan_estudios = @plan AND a.generacion = @generacion
   AND a.clave_materia NOT IN (SELECT clave_materia FROM MateriasInglesxPlan WHERE clave_carrera = @CLAVE_carrera AND clave_plan_estudios = @plan);
SELECT COUNT(*) AS ingles FROM AlumnosInscripciones a
 WHERE a.clave_unica = @clave_unica AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo AND a.cve_carrera = @CLAVE_carrera
   AND a.cve_plan_estudios = @plan AND a.generacion = @generacion
   AND a.clave_materia IN (SELECT clave_materia FROM MateriasInglesxPlan WHERE clave_carrera = @CLAVE_carrera AND clave_plan_estudios = @plan);
SELECT condicion FROM AlumnosDatosFacultad
 WHERE clave_unica = @clave_unica AND clave_carrera = @CLAVE_carrera AND clave_plan_estudios = @plan AND generacion = @generacion AND condicion IS NOT NULL;
SELECT promedio FROM AlumnosDatosFacultad
 WHERE clave_unica = @clave_unica AND clave_carrera = @CLAVE_carrera AND clave_plan_estudios = @plan AND generacion = @generacion AND promedio IS NOT NULL;
