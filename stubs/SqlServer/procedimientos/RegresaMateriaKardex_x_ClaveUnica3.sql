-- Renglones del kardex del alumno para una materia.
SELECT k.clave_materia, k.clave_ciclo_escolar, k.periodo, k.calificacion, k.estado_materia, k.numero_oportunidad
  FROM kardex k
 WHERE k.clave_unica = @clave_unica AND k.clave_materia = @clave_materia AND k.cve_carrera = @carrera
   AND k.cve_plan_estudios = @plan AND k.generacion = @generacion
 ORDER BY k.clave_ciclo_escolar, k.periodo;
