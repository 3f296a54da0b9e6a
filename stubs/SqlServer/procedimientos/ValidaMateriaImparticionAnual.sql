-- Distinto de 0 si la materia del plan se imparte una vez al año.
SELECT count(*) FROM MateriasImparticionAnual WHERE clave_materia = @claveMateria AND clave_carrera = @claveCarrera AND clave_plan_estudios = @planEstudios;
