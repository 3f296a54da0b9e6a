-- Datos del alumno en una carrera y plan dados: lo mismo que PlanEstudiosxClaveAlumno4, con los mismos parámetros.
EXEC PlanEstudiosxClaveAlumno4;
