-- Opciones de electiva que el alumno tiene inscritas (@sonInscripciones 1) o pre-inscritas (0) en el ciclo.
SELECT DISTINCT x.clave_materia AS clave_opcion, e.clave_materia AS clave_electiva
  FROM (SELECT clave_materia FROM AlumnosInscripciones
         WHERE @sonInscripciones = 1 AND clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan
           AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
        UNION
        SELECT clave_materia FROM AlumnosPre_Inscripciones
         WHERE @sonInscripciones = 0 AND clave_unica = @clave_unica AND cve_carrera = @carrera AND cve_plan_estudios = @plan
           AND generacion = @generacion AND clave_ciclo_escolar = @ciclo AND periodo = @periodo) x
  JOIN MateriasElectivasxOpcion e ON e.clave_materia_opcion = x.clave_materia AND e.clave_carrera = @carrera AND e.clave_plan_estudios = @plan
 ORDER BY x.clave_materia;
