-- Kardex del alumno en una carrera y plan: lo mismo que Consulta_MateriasxKardex3, con los mismos parámetros.
EXEC Consulta_MateriasxKardex3;
