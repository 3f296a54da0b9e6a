-- Kardex del alumno en una carrera y plan, con el nombre y el nivel de cada materia. Carrera vacía o plan 0: sin ese filtro;
-- generación 1900: cualquiera.
SELECT k.clave_materia, m.nombre, x.nivel, k.clave_ciclo_escolar, k.periodo, k.calificacion, k.estado_materia, k.numero_oportunidad,
       k.clave_tipo_examen, k.clave_materia_revalidada, k.cve_carrera, k.cve_plan_estudios, k.generacion
  FROM kardex k LEFT JOIN Materias m ON m.clave_materia = k.clave_materia
  LEFT JOIN MateriasxPlanEstudios x ON x.clave_materia = k.clave_materia AND x.clave_carrera = k.cve_carrera AND x.clave_plan_estudios = k.cve_plan_estudios
 WHERE k.clave_unica = @clave_unica AND (trim(ifnull(@carrera, '')) = '' OR k.cve_carrera = @carrera)
   AND (ifnull(@plan, 0) = 0 OR k.cve_plan_estudios = @plan) AND (ifnull(@generacion, 1900) = 1900 OR k.generacion = @generacion)
 ORDER BY k.clave_materia, k.clave_ciclo_escolar, k.periodo;
