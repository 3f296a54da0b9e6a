-- Materias inscritas del alumno en el ciclo y periodo (clave_materia la que cursa, clave_materia_revalidacion_normal
-- la del plan que cubre).
SELECT i.clave_materia, ifnull(i.clave_materia_revalidacion_normal, i.clave_materia) AS clave_materia_revalidacion_normal,
       i.id_tipo_modalidad, i.num_oportunidad, i.id_edo_inscripcion, ifnull(i.clave_paquete, 'XX') AS clave_paquete,
       ifnull(i.clave_grupo, '') AS clave_grupo, ifnull(i.clave_tipo, 1) AS clave_tipo, m.nombre
  FROM AlumnosInscripciones i LEFT JOIN Materias m ON m.clave_materia = i.clave_materia
 WHERE i.clave_unica = @clave AND i.clave_ciclo_escolar = @ciclo AND i.periodo = @periodo
   AND i.cve_carrera = @carrera AND i.cve_plan_estudios = @plan AND i.generacion = @generacion
 ORDER BY i.clave_materia;
