-- Materias del plan que se imparten una vez al año.
SELECT clave_materia FROM MateriasImparticionAnual WHERE clave_carrera = @carrera AND clave_plan_estudios = @plan ORDER BY clave_materia;
