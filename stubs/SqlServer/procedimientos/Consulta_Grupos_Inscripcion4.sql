-- Grupos de la materia en el ciclo (de la carrera y plan del alumno; si es común, de cualquiera) con cupo
-- e inscritos; luego el horario y profesor de cada grupo.
SELECT g.clave_materia, g.clave_grupo, g.cupo, (SELECT count(*) FROM AlumnosInscripciones i WHERE i.clave_ciclo_escolar = g.clave_ciclo_escolar AND i.periodo = g.periodo AND i.clave_materia = g.clave_materia AND i.clave_grupo = g.clave_grupo) AS inscritos, g.clave_paquete
FROM GruposMaterias g WHERE g.clave_materia = @clave_materia AND g.clave_ciclo_escolar = @ciclo AND g.periodo = @periodo AND (@comun = 1 OR (g.clave_carrera = @carrera AND g.clave_plan_estudios = @plan))
ORDER BY g.clave_grupo;
SELECT h.clave_grupo, h.rpe_profesor, h.dias, h.hora_inicio, h.hora_final, h.clave_salon FROM ProfesoresMateriasHorario h
WHERE h.clave_materia = @clave_materia AND h.clave_ciclo_escolar = @ciclo AND h.periodo = @periodo ORDER BY h.clave_grupo, h.dias;
