-- Cupo e inscritos de cada grupo de la materia (común) para la carrera y plan en el ciclo.
SELECT g.clave_materia, g.clave_grupo, g.cupo, (SELECT count(*) FROM AlumnosInscripciones i WHERE i.clave_ciclo_escolar = g.clave_ciclo_escolar AND i.periodo = g.periodo AND i.clave_materia = g.clave_materia AND i.clave_grupo = g.clave_grupo) AS inscritos
FROM GruposMaterias g WHERE g.clave_materia = @materia AND g.clave_ciclo_escolar = @ciclo AND g.periodo = @periodo AND g.clave_carrera = @carrera AND g.clave_plan_estudios = @plan
ORDER BY g.clave_grupo;
