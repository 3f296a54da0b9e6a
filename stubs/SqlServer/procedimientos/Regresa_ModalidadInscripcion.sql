-- Modalidad de inscripción del ciclo y periodo.
SELECT id_tipo_modalidad FROM ModalidadInscripcion WHERE clave_ciclo_escolar = @ciclo AND periodo = @periodo;
