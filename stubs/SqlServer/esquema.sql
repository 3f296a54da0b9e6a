-- Esquema de la base SQLite del sustituto de SQL Server (stubs/SqlServer): no es SQL Server.
-- Se ejecuta una sola vez, al crear un archivo de base de datos nuevo. Cada sentencia termina en ';'.
-- Aquí van las sentencias CREATE TABLE (tipos: INT, BIGINT, BIT, DECIMAL(p,s), DATETIME, VARCHAR(n), ...).

-- Planes de estudio de cada carrera; orden_niveles es "inicio-fin", periodo_lectivo 'S' semestral o 'A' anual.
CREATE TABLE PlanesEstudios (clave_carrera CHAR(3), clave_plan_estudios INT, orden_niveles VARCHAR(10), periodo_lectivo CHAR(1), nombre VARCHAR(100));

-- Datos del alumno en su facultad: nivel actual y promedio.
CREATE TABLE AlumnosDatosFacultad (clave_unica INT, clave_carrera CHAR(3), clave_plan_estudios INT, generacion INT, nivel SMALLINT, promedio DECIMAL(5,2));
