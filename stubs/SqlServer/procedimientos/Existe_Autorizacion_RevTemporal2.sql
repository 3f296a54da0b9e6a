-- ¿Tiene el alumno autorización del personal, o revalidación temporal (con @materia_rev, o con cualquiera si es la misma
-- @materia), de la materia del plan en el ciclo? Código 1 solo autorización, 2 solo revalidación, 3 las dos, 0 ninguna;
-- luego el texto de la autorización (o de la revalidación) y, con las dos, el de la revalidación y el tipo de autorización.
SELECT (SELECT 'Autorización ' || COALESCE(t.nombre, a.clave_tipo_autorizacion) || ' de la materia ' || a.clave_materia || ' (RPE ' || a.rpe_autoriza || ')'
  FROM AutorizacionesMaterias a LEFT JOIN TiposAutorizacion t ON t.clave_tipo_autorizacion = a.clave_tipo_autorizacion
  WHERE a.clave_unica = @clave AND a.cve_carrera = @carrera AND a.cve_plan_estudios = @plan AND a.generacion = @generacion
  AND a.clave_ciclo_escolar = @ciclo AND a.periodo = @periodo AND a.clave_materia = @materia) AS "@autorizacion",
 (SELECT clave_tipo_autorizacion FROM AutorizacionesMaterias WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan
  AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_materia = @materia) AS "@tipo",
 (SELECT 'Revalidación temporal de la materia ' || clave_mat_plan || ' con la materia ' || clave_mat_reval || ' (RPE ' || rpe_autorizo || ')'
  FROM RevalidacionesTemporales WHERE clave_unica = @clave AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion
  AND clave_ciclo_escolar = @ciclo AND periodo = @periodo AND clave_mat_plan = @materia AND (clave_mat_reval = @materia_rev OR @materia_rev = @materia)) AS "@revalidacion";
SELECT CASE WHEN @autorizacion IS NOT NULL AND @revalidacion IS NOT NULL THEN 3 WHEN @autorizacion IS NOT NULL THEN 1 WHEN @revalidacion IS NOT NULL THEN 2 ELSE 0 END AS resultado;
SELECT COALESCE(@autorizacion, @revalidacion, '') AS autorizacion;
SELECT @revalidacion AS revalidacion, @tipo AS clave_tipo_autorizacion WHERE @autorizacion IS NOT NULL AND @revalidacion IS NOT NULL;
