-- Requisito de una materia del plan: 0 no tiene, 1 cubierto (aprobado, o cursado si basta 'C'), 2 falta; luego el nombre del que falta.
SELECT CASE WHEN NOT EXISTS (SELECT 1 FROM MateriasRequisito r WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan AND r.clave_materia = @claveMateria) THEN 0
            WHEN EXISTS (SELECT 1 FROM MateriasRequisito r WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan AND r.clave_materia = @claveMateria
                            AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @claveUnica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                                               AND k.clave_materia = r.clave_materia_r AND (k.estado_materia = 'A' OR r.Cursada_o_Aprobada = 'C'))) THEN 2
            ELSE 1 END AS requisito;
SELECT m.nombre FROM MateriasRequisito r JOIN Materias m ON m.clave_materia = r.clave_materia_r
 WHERE r.clave_carrera = @carrera AND r.clave_plan_estudios = @plan AND r.clave_materia = @claveMateria
   AND NOT EXISTS (SELECT 1 FROM kardex k WHERE k.clave_unica = @claveUnica AND k.cve_carrera = @carrera AND k.cve_plan_estudios = @plan
                      AND k.clave_materia = r.clave_materia_r AND (k.estado_materia = 'A' OR r.Cursada_o_Aprobada = 'C'));
