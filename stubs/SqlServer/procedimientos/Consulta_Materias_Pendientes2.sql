-- Materias pendientes del alumno: reprobadas en el kardex y aún no aprobadas, con su nivel en el plan; sin ninguna, un renglón -1.
WITH pendientes AS (
  SELECT DISTINCT k.clave_materia, ifnull(p.nivel, 0) AS nivel
    FROM kardex k LEFT JOIN MateriasxPlanEstudios p ON p.clave_materia = k.clave_materia AND p.clave_carrera = @carrera AND p.clave_plan_estudios = @plan
   WHERE k.clave_unica = @clave AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan AND k.estado_materia = 'R'
     AND NOT EXISTS (SELECT 1 FROM kardex a WHERE a.clave_unica = @clave AND a.cve_carrera = @carrera AND a.cve_plan_estudios = @plan
                        AND a.clave_materia = k.clave_materia AND a.estado_materia = 'A'))
SELECT clave_materia, nivel FROM pendientes
UNION ALL
SELECT -1, 0 WHERE NOT EXISTS (SELECT 1 FROM pendientes);
