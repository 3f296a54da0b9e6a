-- 0: pares de seriación del plan (clave_materia es requisito de clave_materia_siguiente), con el nivel, si es común
-- y el tipo de la siguiente y el tipo de la materia requisito. 1: tipo de cada materia siguiente.
SELECT r.clave_materia_r AS clave_materia, r.clave_materia AS clave_materia_siguiente, s.nivel, CAST(ifnull(s.materia_comun, 0) AS INT) AS materia_comun,
       b.tipo_materia
  FROM MateriasRequisito r
  JOIN MateriasxPlanEstudios s ON s.clave_carrera = r.clave_carrera AND s.clave_plan_estudios = r.clave_plan_estudios AND s.clave_materia = r.clave_materia
  JOIN MateriasxPlanEstudios b ON b.clave_carrera = r.clave_carrera AND b.clave_plan_estudios = r.clave_plan_estudios AND b.clave_materia = r.clave_materia_r
 WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan
 ORDER BY r.clave_materia_r, r.clave_materia;
SELECT DISTINCT r.clave_materia AS clave_materia_siguiente, s.tipo_materia
  FROM MateriasRequisito r
  JOIN MateriasxPlanEstudios s ON s.clave_carrera = r.clave_carrera AND s.clave_plan_estudios = r.clave_plan_estudios AND s.clave_materia = r.clave_materia
 WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan
 ORDER BY r.clave_materia;
