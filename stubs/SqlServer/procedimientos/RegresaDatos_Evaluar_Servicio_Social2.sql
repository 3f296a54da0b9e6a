-- Datos para el servicio social: 0 promedio y condición del alumno; 1 sus pre-inscripciones del ciclo;
-- 2 el Taller VIII de su plan; 3 si ya lo aprobó en kardex (1) o no (0).
SELECT promedio, condicion FROM AlumnosDatosFacultad WHERE clave_unica = @clave_unica AND clave_carrera = @carrera AND clave_plan_estudios = @plan AND generacion = @generacion;
SELECT clave_materia FROM AlumnosPre_Inscripciones WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo ORDER BY clave_materia;
SELECT x.clave_materia AS clave_Materia FROM MateriasxPlanEstudios x JOIN Materias m ON m.clave_materia = x.clave_materia
WHERE x.clave_carrera = @carrera AND x.clave_plan_estudios = @plan AND m.nombre LIKE 'TALLER VIII%';
SELECT EXISTS (SELECT 1 FROM kardex k JOIN MateriasxPlanEstudios x ON x.clave_materia = k.clave_materia AND x.clave_carrera = k.cve_carrera AND x.clave_plan_estudios = k.cve_plan_estudios
 JOIN Materias m ON m.clave_materia = k.clave_materia WHERE k.clave_unica = @clave_unica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan AND k.generacion = @generacion
 AND k.estado_materia = 'A' AND m.nombre LIKE 'TALLER VIII%') AS aprobado;
