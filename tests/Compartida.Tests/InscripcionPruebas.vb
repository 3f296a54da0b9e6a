' inscribir en un grupo, actualizar, dar de baja y lista de espera contra el sustituto de SQL Server.
Public Class InscripcionPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    ''' <summary>
    ''' One fixture serves the whole class, and each test uses its own clave_unica from 300001 to
    ''' 300007, so their rows don't mix.
    ''' </summary>
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    Private ReadOnly ciclo As Calcular_Ciclo_Periodo.CicloEscolar

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ' Every helper below works in 2024-2025 S1, the cycle built here from the fixture's
        ' connection string.
        ciclo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S1")
    End Sub

    ''' <summary>
    ''' Inscribes in career 001, plan 2013 and generation 2022 with NORMAL modality. err receives
    ''' the method's message, and directo is passed through as the last argument.
    ''' </summary>
    Friend Function Inscribe(clave As String, materia As String, grupo As String, cupo As Long, ByRef err As String, Optional directo As Boolean = False) As Boolean
        Return f.Inserta_inscripcion_BD(clave, materia, grupo, ciclo, "001", cupo, 1, ForAll.TIPO_MODALIDAD_PRE.NORMAL, bd.Conexion(), False, "alumno", 2013, 2022, ForAll.LOGAPLICACION.WEB,
                                        ForAll.LOGTRAMITE.Normal, ForAll.LOGPROCESO.Inscripcion, ForAll.PROCESO_CALENDARIO.NADA, "001", "0", 0, "", False, err, directo)
    End Function

    ''' <summary>
    ''' On a successful drop, err ends up holding the text "Baja realizada" passed here.
    ''' </summary>
    Private Function Baja(clave As String, materia As String, ByRef err As String) As Boolean
        Return f.Elimina_inscripcion_BD(clave, materia, ciclo, "Baja realizada", err, "alumno", 2013, "001", 2022, ForAll.LOGTRAMITE.Normal, ForAll.PROCESO_CALENDARIO.BAJAS, bd.Conexion(), ForAll.LOGAPLICACION.WEB, ForAll.LOGPROCESO.Inscripcion)
    End Function

    ''' <summary>
    ''' Lists the student's inscriptions as materia/grupo in the order the query returns them. hubo
    ''' True is treated as a failure, with err as the message.
    ''' </summary>
    Private Function Inscritas(clave As String) As String
        Dim hubo As Boolean, err As String = ""
        Dim dt = f.Consulta_InscripcionesxClaveUnica_BD(clave, ciclo, hubo, err, 2013, "001", 2022, bd.CadenaConexion)
        Assert.False(hubo, err)
        Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r("clave_materia") & "/" & r("clave_grupo")))
    End Function

    <Fact>
    Public Sub InscribeDosMaterias_LasListaYDaDeBajaUna()
        Dim err As String = ""
        Assert.True(Inscribe("300001", "201", "G01", 30, err), err)
        Assert.True(Inscribe("300001", "202", "G02", 30, err), err)
        Assert.Equal("201/G01,202/G02", Inscritas("300001"))
        Assert.True(Baja("300001", "201", err), err)
        Assert.Equal("Baja realizada", err)
        Assert.Equal("202/G02", Inscritas("300001"))
    End Sub

    <Fact>
    Public Sub Inscripcion_GrupoLlenoYaInscritaDirectaYCambioDeGrupo()
        Dim err As String = ""
        ' With cupo 1, this first inscription fills G01.
        Assert.True(Inscribe("300002", "203", "G01", 1, err), err)
        ' A second student is refused with the full-group message.
        Assert.False(Inscribe("300003", "203", "G01", 1, err))
        Assert.Equal("Materia Saturada, favor de seleccionar otro GRUPO", err)
        ' With directo True, the same full group accepts that student.
        Assert.True(Inscribe("300003", "203", "G01", 1, err, True), err)
        ' The student is already inscribed in 203, so another group with room is refused too.
        Assert.False(Inscribe("300002", "203", "G02", 30, err))
        Assert.Equal("Ya tienes la Materia Inscrita", err)
        ' A clave_unica that is not a number makes the insert fail with the generic message.
        Assert.False(Inscribe("x", "203", "G01", 1, err))
        Assert.Equal("Ocurrió un error al realizar su inscripción, favor de volver a intentarlo", err)

        ' Actualizar: grupo con lugar, grupo lleno, materia no inscrita.
        bd.Ejecuta("insert into GruposMaterias (clave_materia, clave_grupo, clave_ciclo_escolar, periodo, cupo) values (203, 'G03', '2024-2025', 'S1', 5), (203, 'G04', '2024-2025', 'S1', 1)")
        ' Moves an inscribed subject to another group, passing SOLICITA_BAJA and oportunidad 2.
        Dim actualiza = Function(clave As String, materia As String, grupo As String) f.Actualiza_inscripcion_BD(clave, materia, ciclo, "001", bd.Conexion(), ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, grupo, 2, err, 2013, 2022)
        Assert.True(actualiza("300002", "203", "G03"), err)
        Assert.Equal("La Materia fué actualizada de su Inscripción", err)
        Assert.Equal("203/G03", Inscritas("300002"))
        ' After the update with SOLICITA_BAJA and oportunidad 2, the student's row is expected to
        ' read "2/2".
        Assert.Equal("2/2", bd.Valor("select id_edo_inscripcion || '/' || num_oportunidad from AlumnosInscripciones where clave_unica = 300002"))
        ' 300003 takes G04's single place, so 300002 is then refused with a shorter saturation
        ' message than the insert's.
        Assert.True(actualiza("300003", "203", "G04"), err)
        Assert.False(actualiza("300002", "203", "G04"))
        Assert.Equal("Materia Saturada...", err)
        ' 299 was never inscribed, so there is no inscription to update.
        Assert.False(actualiza("300002", "299", "G03"))
        Assert.Equal("NO tienes registrada la Materia como Inscrita", err)
    End Sub

    <Fact>
    Public Sub BajaYBajaEspecial_LasCalificacionesLaImpiden()
        Dim err As String = ""
        For Each m In {"204", "205", "206", "207"}
            Assert.True(Inscribe("300005", m, "G01", 30, err), err)
        Next
        ' 205 gets a kardex row, 206 a partial-grades row and 207 both; 204 gets neither.
        bd.Ejecuta("insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo) values (300005, '001', 2013, 2022, 205, '2024-2025', 'S1'), " &
                   "(300005, '001', 2013, 2022, 207, '2024-2025', 'S1'); insert into CalificacionesParciales (clave_unica, clave_materia, clave_ciclo_escolar, periodo) values (300005, 206, '2024-2025', 'S1'), (300005, 207, '2024-2025', 'S1')")
        ' The special drop takes the cycle and period separately, and its message carries no
        ' trailing number.
        Dim especial = Function(materia As String) f.EliminaInscripcionEspecial_BD("300005", materia, ciclo.Ciclo, ciclo.Periodo, "001", bd.Conexion(), "", "personal", 2013, 2022, 2, 1, 2, ForAll.PROCESO_CALENDARIO.NADA, err)
        ' Holds triples of subject, reason and the number Baja appends after the fixed sentence.
        Dim esperados = {"205", "Existen Calificaciones en Kardex", "-5", "206", "Existen Calificaciones en Parciales", "-4", "207", "Existen Calificaciones en Kardex y Parciales", "-3"}
        For i = 0 To esperados.Length - 1 Step 3
            Assert.False(Baja("300005", esperados(i), err))
            Assert.Equal(esperados(i + 1) & ", que impiden la baja de la inscripción." & esperados(i + 2), err)
            Assert.False(especial(esperados(i)))
            Assert.Equal(esperados(i + 1) & ", que impiden la baja de la inscripción.", err)
        Next
        Assert.False(Baja("300005", "299", err))
        Assert.Equal("NO tienes registrada la Materia como Inscrita", err)
        ' 204 has no grades, so the special drop succeeds once; a second try finds nothing
        ' inscribed.
        Assert.True(especial("204"), err)
        Assert.False(especial("204"))
        Assert.Equal("NO tienes registrada la Materia como Inscrita", err)
        ' A clave_unica that is not a number gets the generic drop message.
        Assert.False(Baja("x", "205", err))
        Assert.Equal("Ocurrió un error al realizar la baja de su inscripción, favor de volver a intentarlo", err)
        ' Every refused drop left its row in place; only 204 is gone.
        Assert.Equal("205/G01,206/G01,207/G01", Inscritas("300005"))
    End Sub

    <Fact>
    Public Sub ListaDeEspera_AgregaActualizaYRechaza()
        Dim err As String = "", hubo As Boolean = False
        ' The lambda captures hubo, so each call overwrites it.
        Dim espera = Function(clave As String, materia As String, problema As ForAll.EVITA_INSCRIBIR) f.Inserta_ListaEspera_BD(clave, materia, ciclo, hubo, problema, 2013, "001", 2022, bd.Conexion(), "G01")
        Assert.True(espera("300006", "208", ForAll.EVITA_INSCRIBIR.EMPALMADA))
        Assert.True(espera("300006", "209", ForAll.EVITA_INSCRIBIR.SATURADA))
        ' Sending 208 again with a different problem still returns True.
        Assert.True(espera("300006", "208", ForAll.EVITA_INSCRIBIR.SATURADA))
        Assert.False(hubo)
        ' After the three calls above, the student is expected to have exactly two rows with
        ' problema_inscribir 2.
        Assert.Equal(2L, CLng(bd.Valor("select count(*) from ListaEspera where clave_unica = 300006 and problema_inscribir = 2")))
        ' Ya la tiene inscrita: no es error.
        Assert.True(Inscribe("300006", "210", "G01", 30, err), err)
        ' 210 is already inscribed, so the call returns False without setting hubo.
        Assert.False(espera("300006", "210", ForAll.EVITA_INSCRIBIR.SATURADA))
        Assert.False(hubo)
        ' A clave_unica that is not a number returns False with hubo True.
        Assert.False(espera("x", "208", ForAll.EVITA_INSCRIBIR.SATURADA))
        Assert.True(hubo)
    End Sub

    <Fact>
    Public Sub ValidaEliminarPorConsejo_EstadoDelCorreoYConexionTrasUnError()
        ' Correo 1 covers 211 and 212, correo 2 covers 213 and correo 3 covers 214, whose row is
        ' the only one with a second timestamp; 215 has no correo.
        bd.Ejecuta("insert into Materias (clave_materia, nombre) values (211, 'FISICA'), (212, 'QUIMICA'); insert into CorreosInscripcionxConsejoTecnico values " &
                   "(1, 300007, '001', 2013, 2022, '2024-2025', 'S1', 211, '2024-08-01 10:00', NULL), (1, 300007, '001', 2013, 2022, '2024-2025', 'S1', 212, '2024-08-01 10:00', NULL), " &
                   "(2, 300007, '001', 2013, 2022, '2024-2025', 'S1', 213, '2024-08-02 10:00', NULL), (3, 300007, '001', 2013, 2022, '2024-2025', 'S1', 214, '2024-08-02 10:00', '2024-08-03 09:00')")
        ' Starts non-empty so the 215 case shows err being cleared.
        Dim err As String = "previo"
        ' One connection serves every call, and the last assertion relies on it still working
        ' after the failed call.
        Dim cn = bd.Conexion()
        Dim valida = Function(clave As String, materia As String) f.ValidaEliminarInscripcionxConsejoTecnico_BD(clave, materia, ciclo, cn, 2013, "001", 2022, err)
        ' 211 shares correo 1 with 212, so both names are listed, one per line.
        Assert.Equal(ForAll.VALIDA_ELIMINA.MAS_2_MATERIAS, valida("300007", "211"))
        Assert.Contains("FISICA" & vbCrLf & "QUIMICA", err)
        Assert.Equal(ForAll.VALIDA_ELIMINA.CORREO_SIN_RESPONDER, valida("300007", "213"))
        Assert.StartsWith("Tiene registrado correo ENVIADO: ", err)
        Assert.Equal(ForAll.VALIDA_ELIMINA.CORREO_RESPONDIDO, valida("300007", "214"))
        Assert.StartsWith("Tiene registrado envío de correo y RESPONDIDO: ", err)
        Assert.Equal(ForAll.VALIDA_ELIMINA.NO_TIENE_CORREO, valida("300007", "215"))
        Assert.Equal("", err)
        ' Tras un error, la misma conexión sirve para la siguiente llamada.
        Assert.Equal(ForAll.VALIDA_ELIMINA.Error, valida("x", "211"))
        Assert.Equal("Ocurrió un error al intentar validar.", err)
        Assert.Equal(ForAll.VALIDA_ELIMINA.CORREO_SIN_RESPONDER, valida("300007", "213"))
    End Sub
End Class
