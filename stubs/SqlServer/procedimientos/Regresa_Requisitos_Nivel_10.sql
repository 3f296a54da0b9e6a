-- Requisitos del último nivel: materias del plan antes de @nivel que no ha aprobado (nivel, nombre), cuántas son,
-- y si tiene liberados el servicio social y las prácticas profesionales.
SELECT p.nivel, m.nombre, p.clave_materia FROM MateriasxPlanEstudios p LEFT JOIN Materias m ON m.clave_materia = p.clave_materia
 WHERE p.clave_carrera = @carrera AND p.clave_plan_estudios = @plan AND p.nivel < @nivel
   AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @cve_unica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                      AND k.clave_materia = p.clave_materia AND k.estado_materia = 'A')
 ORDER BY p.nivel, p.clave_materia;
SELECT COUNT(*) AS faltantes FROM MateriasxPlanEstudios p
 WHERE p.clave_carrera = @carrera AND p.clave_plan_estudios = @plan AND p.nivel < @nivel
   AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @cve_unica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                      AND k.clave_materia = p.clave_materia AND k.estado_materia = 'A');
SELECT servicio_social_liberado FROM AlumnosDatosFacultad
 WHERE clave_unica = @cve_unica AND clave_carrera = @carrera AND clave_plan_estudios = @plan AND generacion = @generacion AND servicio_social_liberado IS NOT NULL;
SELECT practicas_liberadas FROM AlumnosDatosFacultad
 WHERE clave_unica = @cve_unica AND clave_carrera = @carrera AND clave_plan_estudios = @plan AND generacion = @generacion AND practicas_liberadas IS NOT NULL;
