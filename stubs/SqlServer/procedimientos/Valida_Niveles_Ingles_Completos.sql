-- 1 si el alumno aprobó en kardex todas las materias de inglés de su plan (MateriasInglesxPlan), 0 si le falta alguna.
SELECT CASE WHEN EXISTS (SELECT 1 FROM MateriasInglesxPlan e WHERE e.clave_carrera = @clave_carrera AND e.clave_plan_estudios = @clave_plan_estudios
 AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @clave_unica AND k.cve_carrera = @clave_carrera AND k.cve_plan_estudios = @clave_plan_estudios
  AND k.generacion = @generacion AND k.clave_materia = e.clave_materia_plan AND k.estado_materia = 'A')) THEN 0 ELSE 1 END AS completos;
