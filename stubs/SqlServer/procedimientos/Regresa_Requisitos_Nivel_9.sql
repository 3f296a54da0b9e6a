-- Requisitos para llevar @nivel: materias del plan de niveles anteriores, cuántas aprobó, cuántas de las que faltan lleva en el ciclo, y su promedio.
SELECT COUNT(*) AS requeridas FROM MateriasxPlanEstudios p
 WHERE p.clave_carrera = @carrera AND p.clave_plan_estudios = @plan AND p.nivel < @nivel;
SELECT COUNT(*) AS aprobadas FROM MateriasxPlanEstudios p
 WHERE p.clave_carrera = @carrera AND p.clave_plan_estudios = @plan AND p.nivel < @nivel
   AND EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @clave AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                  AND k.clave_materia = p.clave_materia AND k.estado_materia = 'A');
SELECT COUNT(*) AS tomadas FROM MateriasxPlanEstudios p
 WHERE p.clave_carrera = @carrera AND p.clave_plan_estudios = @plan AND p.nivel < @nivel
   AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @clave AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                      AND k.clave_materia = p.clave_materia AND k.estado_materia = 'A')
   AND (EXISTS (SELECT 1 FROM AlumnosInscripciones a WHERE a.clave_unica = @clave AND a.cve_carrera = @carrera AND a.cve_plan_estudios = @plan
                   AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo AND ifnull(a.clave_materia_revalidacion_normal, a.clave_materia) = p.clave_materia)
     OR EXISTS (SELECT 1 FROM AlumnosPre_Inscripciones a WHERE a.clave_unica = @clave AND a.cve_carrera = @carrera AND a.cve_plan_estudios = @plan
                   AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo AND ifnull(a.clave_materia_revalidacion_normal, a.clave_materia) = p.clave_materia));
SELECT CAST(promedio AS REAL) AS promedio FROM AlumnosDatosFacultad
 WHERE clave_unica = @clave AND clave_carrera = @carrera AND clave_plan_estudios = @plan AND generacion = @generacion AND promedio IS NOT NULL;
