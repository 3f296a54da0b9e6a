-- Revalidaciones que sirven al plan del alumno: clave_materia (de clave_plan_estudios) revalida clave_materia_revalidada.
-- Las de área de especialización 0 o nula son para todas las áreas.
SELECT clave_materia_revalidada, clave_materia, clave_plan_estudios, clave_tipo, incluyente FROM MateriasRevalidadas
 WHERE clave_carrera = @carrera AND (clave_plan_revalidada IS NULL OR clave_plan_revalidada = @plan)
   AND (ifnull(area_especializacion, 0) = 0 OR area_especializacion = @areaEspecializacion)
 ORDER BY clave_materia, clave_materia_revalidada;
