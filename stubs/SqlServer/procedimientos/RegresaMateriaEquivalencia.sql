-- Materia del plan que equivale a @clave_materia.
SELECT clave_materia FROM MateriasEquivalencias WHERE clave_carrera = @carrera AND clave_plan_estudios = @plan AND clave_materia_equivalente = @clave_materia;
