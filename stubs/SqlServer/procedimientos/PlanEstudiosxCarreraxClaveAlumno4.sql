-- Datos del alumno en una carrera y plan dados (DS_datosAlumno, tablas en el orden de ForAll.DS_ALUMNO; la 7 es la facultad).
-- Sin carrera ('') ni plan (0) toma la carrera y el plan más recientes del alumno; generación 1900: cualquiera.
DROP TABLE IF EXISTS temp.alumno_sel;
CREATE TEMP TABLE alumno_sel AS SELECT clave_unica, clave_carrera, clave_plan_estudios, generacion FROM AlumnosDatosFacultad
 WHERE clave_unica = @clave AND (trim(ifnull(@carrera, '')) = '' OR clave_carrera = @carrera)
   AND (ifnull(@plan, 0) = 0 OR clave_plan_estudios = @plan) AND (ifnull(@generacion, 1900) = 1900 OR generacion = @generacion)
 ORDER BY generacion DESC, clave_plan_estudios DESC LIMIT 1;
-- 0 CARRERA: el alumno en su carrera y plan.
SELECT a.clave_unica, a.clave_carrera, c.nombre AS carrera, a.clave_plan_estudios, a.generacion, a.nivel, a.promedio, a.clave_grado,
       a.tipo_ingreso, a.area_especializacion, a.RegistroPortalAlumos, c.clave_facultad
  FROM AlumnosDatosFacultad a JOIN alumno_sel s ON s.clave_unica = a.clave_unica AND s.clave_carrera = a.clave_carrera
   AND s.clave_plan_estudios = a.clave_plan_estudios AND s.generacion = a.generacion
  LEFT JOIN Carreras c ON c.clave_carrera = a.clave_carrera;
-- 1 MAT_PLAN: materias del plan.
SELECT x.clave_materia, m.nombre, x.nivel, x.tipo_materia, x.clave_tipo, x.materia_comun FROM MateriasxPlanEstudios x
  JOIN alumno_sel s ON s.clave_carrera = x.clave_carrera AND s.clave_plan_estudios = x.clave_plan_estudios
  LEFT JOIN Materias m ON m.clave_materia = x.clave_materia ORDER BY x.nivel, x.clave_materia;
-- 2 DAT_FACULT: la carrera y su facultad.
SELECT c.clave_facultad, c.clave_carrera, c.nombre FROM Carreras c JOIN alumno_sel s ON s.clave_carrera = c.clave_carrera;
-- 3 DAT_PLAN: el plan del alumno.
SELECT p.clave_carrera, p.clave_plan_estudios, p.orden_niveles, p.periodo_lectivo, p.nombre FROM PlanesEstudios p
  JOIN alumno_sel s ON s.clave_carrera = p.clave_carrera AND s.clave_plan_estudios = p.clave_plan_estudios;
-- 4 MAT_OBLIG y 5 MAT_OPTA: materias obligatorias y optativas del plan.
SELECT x.clave_materia, m.nombre, x.nivel FROM MateriasxPlanEstudios x
  JOIN alumno_sel s ON s.clave_carrera = x.clave_carrera AND s.clave_plan_estudios = x.clave_plan_estudios
  LEFT JOIN Materias m ON m.clave_materia = x.clave_materia WHERE x.tipo_materia = 'OBLI' ORDER BY x.nivel, x.clave_materia;
SELECT x.clave_materia, m.nombre, x.nivel FROM MateriasxPlanEstudios x
  JOIN alumno_sel s ON s.clave_carrera = x.clave_carrera AND s.clave_plan_estudios = x.clave_plan_estudios
  LEFT JOIN Materias m ON m.clave_materia = x.clave_materia WHERE x.tipo_materia = 'OPTA' ORDER BY x.nivel, x.clave_materia;
-- 6 PLANESXCARRERA: planes de la carrera, el más reciente primero.
SELECT p.clave_carrera, p.clave_plan_estudios, p.orden_niveles, p.periodo_lectivo, p.nombre FROM PlanesEstudios p
  JOIN alumno_sel s ON s.clave_carrera = p.clave_carrera ORDER BY p.clave_plan_estudios DESC;
-- 7: la facultad (primera columna).
SELECT c.clave_facultad FROM Carreras c JOIN alumno_sel s ON s.clave_carrera = c.clave_carrera;
