-- 0: pre-inscripciones del alumno en el ciclo y periodo; 1: cuántas son; 2: nombres de sus materias;
-- 3: tipo (clave_tipo) de cada materia del plan.
SELECT p.clave_materia, ifnull(p.clave_materia_revalidacion_normal, p.clave_materia) AS clave_materia_revalidacion_normal,
       p.id_tipo_modalidad, p.tipo_materia, p.id_tipo_electiva, p.fecha, ifnull(p.autorizo, '') AS autorizo,
       ifnull(p.num_oportunidad, 1) AS num_oportunidad, ifnull(p.nivel_materia, 0) AS nivel_materia,
       ifnull(p.id_edo_preinscripcion, 0) AS id_edo_preinscripcion, ifnull(p.incluyente, 0) AS incluyente, ifnull(p.modular, 0) AS modular
  FROM AlumnosPre_Inscripciones p
 WHERE p.clave_unica = @clave_unica AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
   AND p.cve_carrera = @carrera AND p.cve_plan_estudios = @plan AND p.generacion = @generacion
 ORDER BY p.fecha, p.clave_materia;
SELECT count(*) AS total FROM AlumnosPre_Inscripciones
 WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo
   AND cve_carrera = @carrera AND cve_plan_estudios = @plan AND generacion = @generacion;
SELECT p.clave_materia, m.nombre FROM AlumnosPre_Inscripciones p LEFT JOIN Materias m ON m.clave_materia = p.clave_materia
 WHERE p.clave_unica = @clave_unica AND p.clave_ciclo_escolar = @ciclo AND p.periodo = @periodo
   AND p.cve_carrera = @carrera AND p.cve_plan_estudios = @plan AND p.generacion = @generacion ORDER BY p.clave_materia;
SELECT clave_materia, clave_tipo FROM MateriasxPlanEstudios WHERE clave_carrera = @carrera AND clave_plan_estudios = @plan
 ORDER BY clave_materia;
