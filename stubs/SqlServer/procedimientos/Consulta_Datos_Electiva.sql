-- Electiva del plan (@claveMateria) según su tipo: 'L' libre, 'C' complementaria, 'K' de profundización.
-- 1) Opción de la electiva en el kardex del alumno: L la aprobada; C la última; K la última no aprobada, con cuántas no aprobó.
WITH opciones AS (
  SELECT k.clave_materia, m.nombre, ifnull(e.id_tipo_electiva, 0) AS id_tipo_electiva, e.nivel, k.estado_materia, k.clave_ciclo_escolar, k.periodo
    FROM kardex k JOIN MateriasElectivasxOpcion e ON e.clave_materia_opcion = k.clave_materia
    LEFT JOIN Materias m ON m.clave_materia = k.clave_materia
   WHERE e.clave_carrera = @carrera AND e.clave_plan_estudios = @plan AND e.clave_materia = @claveMateria
     AND k.clave_unica = @claveUnica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan)
SELECT CASE WHEN @tipoElectiva = 'K' THEN (SELECT COUNT(*) FROM opciones WHERE estado_materia <> 'A') ELSE 1 END AS cuantas,
       clave_materia, nombre, id_tipo_electiva, nivel, estado_materia AS estadoMateria, clave_ciclo_escolar, periodo
  FROM opciones
 WHERE (@tipoElectiva = 'L' AND estado_materia = 'A') OR @tipoElectiva = 'C' OR (@tipoElectiva = 'K' AND estado_materia <> 'A')
 ORDER BY clave_ciclo_escolar DESC, periodo DESC LIMIT 1;
-- 2) L: opción inscrita directamente; C y K: requisito de la electiva (0 no tiene, 1 cubierto, 2 falta).
SELECT 1 AS valor, a.clave_materia, m.nombre, ifnull(a.id_tipo_electiva, e.id_tipo_electiva) AS id_tipo_electiva
  FROM AlumnosInscripciones a JOIN MateriasElectivasxOpcion e ON e.clave_materia_opcion = a.clave_materia
  LEFT JOIN Materias m ON m.clave_materia = a.clave_materia
 WHERE @tipoElectiva = 'L' AND e.clave_carrera = @carrera AND e.clave_plan_estudios = @plan AND e.clave_materia = @claveMateria
   AND a.clave_unica = @claveUnica AND a.cve_carrera = @carrera AND a.cve_plan_estudios = @plan AND a.generacion = @generacion
UNION ALL
SELECT CASE WHEN NOT EXISTS (SELECT 1 FROM MateriasRequisito r WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan AND r.clave_materia = @claveMateria) THEN 0
            WHEN EXISTS (SELECT 1 FROM MateriasRequisito r WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan AND r.clave_materia = @claveMateria
                            AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @claveUnica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                                               AND k.clave_materia = r.clave_materia_r AND (k.estado_materia = 'A' OR r.Cursada_o_Aprobada = 'C'))) THEN 2
            ELSE 1 END, NULL, NULL, NULL
 WHERE @tipoElectiva <> 'L';
-- 3) L: cuántas pre-inscripciones tiene de la electiva; C y K: nombre del requisito que falta.
SELECT n FROM (SELECT COUNT(*) AS n FROM AlumnosPre_Inscripciones p
                WHERE p.clave_unica = @claveUnica AND p.cve_carrera = @carrera AND p.cve_plan_estudios = @plan AND p.generacion = @generacion
                  AND (p.clave_materia_revalidacion_normal = @claveMateria OR p.clave_materia = @claveMateria))
 WHERE @tipoElectiva = 'L'
UNION ALL
SELECT m.nombre FROM MateriasRequisito r JOIN Materias m ON m.clave_materia = r.clave_materia_r
 WHERE @tipoElectiva <> 'L' AND r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan AND r.clave_materia = @claveMateria
   AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @claveUnica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                      AND k.clave_materia = r.clave_materia_r AND (k.estado_materia = 'A' OR r.Cursada_o_Aprobada = 'C'));
