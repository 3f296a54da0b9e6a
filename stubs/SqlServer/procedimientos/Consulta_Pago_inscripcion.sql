-- Pago de inscripción del ciclo: primero si hay registro de pago; luego si está pagado o exento.
SELECT EXISTS (SELECT 1 FROM PagosInscripcion WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo) AS hay_pago;
SELECT pagado, exento FROM PagosInscripcion WHERE clave_unica = @clave_unica AND clave_ciclo_escolar = @ciclo AND periodo = @periodo;
