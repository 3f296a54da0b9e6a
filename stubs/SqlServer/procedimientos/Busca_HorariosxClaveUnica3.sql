-- Horario del alumno en el ciclo: cada materia inscrita con su grupo, días, horas, salón y profesor.
SELECT i.clave_materia, m.nombre, i.clave_grupo, h.dias, h.hora_inicio, h.hora_final, h.clave_salon, h.rpe_profesor
FROM AlumnosInscripciones i LEFT JOIN Materias m ON m.clave_materia = i.clave_materia
 LEFT JOIN ProfesoresMateriasHorario h ON h.clave_materia = i.clave_materia AND h.clave_ciclo_escolar = i.clave_ciclo_escolar AND h.periodo = i.periodo AND h.clave_grupo = i.clave_grupo
WHERE i.clave_unica = @clave_unica AND i.cve_carrera = @carrera AND i.cve_plan_estudios = @plan AND i.generacion = @generacion AND i.clave_ciclo_escolar = @ciclo_actual AND i.periodo = @periodo
ORDER BY i.clave_materia, h.dias;
