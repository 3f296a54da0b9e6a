-- Materia del plan que cubre un curso de inglés (sin renglón si el curso no es de ese plan).
SELECT clave_materia_plan FROM MateriasInglesxPlan
 WHERE clave_carrera = @carrera AND clave_plan_estudios = @plan AND clave_materia = @clave_materia;
