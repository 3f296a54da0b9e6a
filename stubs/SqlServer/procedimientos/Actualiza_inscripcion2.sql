-- Cambia estado, grupo y oportunidad de la materia inscrita. Código: 1 actualizó, -1 no la tiene inscrita,
-- -3 el grupo nuevo ya está lleno (GruposMaterias.cupo, sin contar al alumno), 0 no actualizó.
SELECT (SELECT count(*) FROM AlumnosInscripciones WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @clave_ciclo_escolar AND periodo = @periodo AND clave_materia = @clave_materia) AS "@inscrita",
 COALESCE((SELECT count(*) FROM AlumnosInscripciones WHERE clave_ciclo_escolar = @clave_ciclo_escolar AND periodo = @periodo AND clave_materia = @clave_materia AND clave_grupo = @clave_grupo AND clave_unica <> @clave_unica)
  >= (SELECT cupo FROM GruposMaterias WHERE clave_ciclo_escolar = @clave_ciclo_escolar AND periodo = @periodo AND clave_materia = @clave_materia AND clave_grupo = @clave_grupo), 0) AS "@saturada";
UPDATE AlumnosInscripciones SET id_edo_inscripcion = @edo_inscripcion, clave_grupo = @clave_grupo, num_oportunidad = @oportunidad
WHERE clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion AND clave_ciclo_escolar = @clave_ciclo_escolar AND periodo = @periodo AND clave_materia = @clave_materia AND @saturada = 0;
SELECT CASE WHEN @inscrita = 0 THEN -1 WHEN @saturada = 1 THEN -3 WHEN changes() > 0 THEN 1 ELSE 0 END AS resultado;
