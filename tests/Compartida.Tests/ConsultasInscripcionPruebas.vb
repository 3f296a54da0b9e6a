' consultas de inscripciones, grupos, horario, calificaciones, cupos, profesor y pago contra el sustituto de SQL Server.
Public Class ConsultasInscripcionPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    ''' <summary>
    ''' Built from the connection string for 2024-2025 S1; its Ciclo and Periodo feed the queries
    ''' below.
    ''' </summary>
    Private ReadOnly ciclo As Calcular_Ciclo_Periodo.CicloEscolar

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ciclo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S1")
    End Sub

    ''' <summary>
    ''' Inserts one GruposMaterias row for plan 2013 in 2024-2025 S1, plus one schedule row per day,
    ''' from 07:00 to 09:00 with teacher rpe.
    ''' </summary>
    Private Sub Grupo(materia As Integer, grupo As String, carrera As String, paquete As String, cupo As Integer, rpe As Integer, ParamArray dias As String())
        bd.Ejecuta(String.Format("insert into GruposMaterias values ({0}, '{1}', '2024-2025', 'S1', '{2}', 2013, '{3}', 3, {4})", materia, grupo, carrera, paquete, cupo))
        For Each d In dias
            bd.Ejecuta(String.Format("insert into ProfesoresMateriasHorario values ({0}, '2024-2025', 'S1', '{1}', {2}, '{3}', '07:00', '09:00', 'A1')", materia, grupo, rpe, d))
        Next
    End Sub

    Private Function Inscribe(clave As String, materia As String, grupo As String) As Boolean
        ' Every enrolment goes through InscripcionPruebas with the same fixed 30 and empty string.
        Return New InscripcionPruebas(bd).Inscribe(clave, materia, grupo, 30, "")
    End Function

    <Fact>
    Public Sub InscribeDosMaterias_LasConsultaConHorarioYProfesor()
        ' 401 meets on one day and 402 on two, so the schedule query yields three rows.
        Grupo(401, "G01", "001", "XX", 30, 1111, "LU")
        Grupo(402, "G02", "001", "XX", 30, 2222, "MA", "JU")
        ' Names are needed for the schedule rows, and the faculty row gives 500001 its career,
        ' plan and generation.
        bd.Ejecuta("insert into Materias (clave_materia, nombre) values (401, 'ALGEBRA'), (402, 'DIBUJO'); insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion) values (500001, '001', 2013, 2022)")
        Assert.True(Inscribe("500001", "401", "G01"))
        Assert.True(Inscribe("500001", "402", "G02"))
        Dim cn = bd.Conexion(), hubo As Boolean = False, err As String = "", dt As New DataTable()

        ' The call fills dt with one row per enrolled subject and returns a non-null DataSet.
        Dim ds = f.Consulta_InscripcionesxClaveUnica_BD("500001", ciclo.Ciclo, ciclo.Periodo, hubo, dt, err, 2013, "001", 2022, cn)
        Assert.NotNull(ds)
        Assert.Equal({"401", "402"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("clave_materia"))).ToArray())
        Dim horario = f.Busca_HorariosxClaveUnica_BD("500001", "001", ciclo, 2013, 2022, cn).Tables(0)
        ' Rows come out as ALGEBRA G01 LU, DIBUJO G02 JU, DIBUJO G02 MA; JU precedes MA even
        ' though MA was inserted first.
        Assert.Equal({"ALGEBRA G01 LU", "DIBUJO G02 JU", "DIBUJO G02 MA"}, horario.Rows.Cast(Of DataRow).Select(Function(r) r("nombre") & " " & r("clave_grupo") & " " & r("dias")).ToArray())
        Dim inscritas = f.Consulta_MateriasxInscritasxCicloxPeriodo_BD("500001", ciclo, "001", 2013, 2022, cn)
        Assert.Equal(2, inscritas.Rows.Count)
        ' Consulta_Inscripcion_BD also finds both enrolments for the same student and cycle.
        Assert.Equal(2, f.Consulta_Inscripcion_BD("500001", "001", 2022, 2013, ciclo.Ciclo, ciclo.Periodo, cn, err).Rows.Count)

        ' The teacher is looked up through the group recorded in these entries; 403 is not in the
        ' list and yields an empty string.
        Dim lista As New ArrayList From {New ForAll.MAT_INSCRITAA("401", 1, "401", ForAll.TIPO_MODALIDAD_PRE.NORMAL, 0, ForAll.TIPOMATERIAS.OBLI_COM, ForAll.EDO_INSCRIPCION.INSCRITA, "XX", "G01", 1),
                                         New ForAll.MAT_INSCRITAA("402", 1, "402", ForAll.TIPO_MODALIDAD_PRE.NORMAL, 0, ForAll.TIPOMATERIAS.OBLI_COM, ForAll.EDO_INSCRIPCION.INSCRITA, "XX", "G02", 1)}
        Assert.Equal("2222", f.BuscaProfesorMateriaInscrita(ciclo.Ciclo, ciclo.Periodo, "402", lista, cn, err))
        Assert.Equal("1111", f.BuscaProfesorMateriaInscrita(ciclo.Ciclo, ciclo.Periodo, "401", lista, cn, err))
        Assert.Equal("", f.BuscaProfesorMateriaInscrita(ciclo.Ciclo, ciclo.Periodo, "403", lista, cn, err))
        ' None of the queries above raised the error flag.
        Assert.False(hubo)
    End Sub

    <Fact>
    Public Sub GruposYCupos_PorCarreraComunYPaquete()
        ' Subject 411 has three groups: G01 (package P1, capacity 2) and G02 (P2, capacity 3) for
        ' career 001, and G03 for career 002 with capacity 4.
        Grupo(411, "G01", "001", "P1", 2, 1, "LU")
        Grupo(411, "G02", "001", "P2", 3, 2, "MA")
        Grupo(411, "G03", "002", "XX", 4, 3, "MI")
        ' One enrolment in G01 shows up below as 1/2.
        Assert.True(Inscribe("500002", "411", "G01"))
        Dim hubo As Boolean = False, err As String = ""
        ' hubo and err are shared by every call of the lambda, so the flag stays False until the
        ' failing lookup.
        Dim grupos = Function(materia As String, comun As Short, paquete As String) f.Consulta_Grupos_Inscripcion_BD(materia, ciclo, hubo, "001", comun, 3, err, "500002", 2013, 2022, paquete, bd.Conexion())
        Dim claves = Function(ds As DataSet) String.Join(",", ds.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("clave_grupo") & ":" & r("inscritos") & "/" & r("cupo")))
        ' With comun 0, only career 001 groups appear; with comun 1, G03 from career 002 is added;
        ' a package filters down to its own groups.
        Assert.Equal("G01:1/2,G02:0/3", claves(grupos("411", 0, "")))
        ' The second table of the result has three rows.
        Assert.Equal(3, grupos("411", 0, "").Tables(1).Rows.Count)
        Assert.Equal("G01:1/2,G02:0/3,G03:0/4", claves(grupos("411", 1, "")))
        Assert.Equal("G02:0/3", claves(grupos("411", 0, "P2")))
        Assert.False(hubo)
        ' An unknown subject returns Nothing, sets hubo and leaves the not-found message in err.
        Assert.Null(grupos("419", 0, ""))
        Assert.True(hubo)
        Assert.Equal("NO Fueron Encontrado Grupos", err)

        Dim huboError As Boolean = False
        ' Capacities by connection string give the same career 001 groups.
        Assert.Equal("G01:1/2,G02:0/3", claves(f.Busca_Capacidades_Materia_comun_BD("411", ciclo, huboError, "001", 2013, bd.CadenaConexion, err)))
        ' Another career returns Nothing without raising the error flag.
        Assert.Null(f.Busca_Capacidades_Materia_comun_BD("411", ciclo, huboError, "003", 2013, bd.CadenaConexion, err))
        Assert.False(huboError)
        ' The non-numeric key x instead sets huboError and the generic error text.
        Assert.Null(f.Busca_Capacidades_Materia_comun_BD("x", ciclo, huboError, "001", 2013, bd.CadenaConexion, err))
        Assert.True(huboError)
        Assert.Equal("Ocurrió un error al consultar los datos.", err)
    End Sub

    <Fact>
    Public Sub Calificaciones_DeUnaMateriaYDelAlumno()
        ' Subject 421 failed with a 5 and 422 passed with a 9. 421 also has one partial grade of
        ' 7.5 in the current cycle.
        bd.Ejecuta("insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, calificacion, estado_materia) values " &
                   "(500003, '001', 2013, 2022, 421, '2023-2024', 'S2', 5, 'R'), (500003, '001', 2013, 2022, 422, '2023-2024', 'S2', 9, 'A'); insert into CalificacionesParciales values (500003, 421, '2024-2025', 'S1', 1, 7.5)")
        Assert.True(Inscribe("500003", "421", "G01"))
        ' err starts as previo and stays unchanged when a subject has no data.
        Dim err As String = "previo"
        ' The three tables hold the kardex state, the partial grades and the enrolled group for
        ' 421.
        Dim ds = f.Consulta_CalificacionexClaveUnica_BD("500003", bd.Conexion(), "421", "001", 2013, 2022, err)
        Assert.Equal("R", ds.Tables(0).Rows(0)("estado_materia"))
        Assert.Equal(7.5D, CDec(ds.Tables(1).Rows(0)("calificacion")))
        Assert.Equal("G01", ds.Tables(2).Rows(0)("clave_grupo"))
        Assert.Null(f.Consulta_CalificacionexClaveUnica_BD("500003", bd.Conexion(), "423", "001", 2013, 2022, err))
        Assert.Equal("previo", err)

        ' The first table lists both kardex subjects; the second has the single partial grade.
        Dim todas = f.Busca_CalificacionesxClaveUnica_BD("500003", bd.Conexion(), "001", "2013")
        Assert.Equal({"421", "422"}, todas.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("clave_materia"))).ToArray())
        Assert.Equal(1, todas.Tables(1).Rows.Count)
        ' A student with no rows returns Nothing.
        Assert.Null(f.Busca_CalificacionesxClaveUnica_BD("500004", bd.Conexion(), "001", "2013"))
    End Sub

    <Fact>
    Public Sub InscripcionYPago_SinDatosPagadoExentoYPendiente()
        Dim err As String = "previo", cn = bd.Conexion()
        ' Without a faculty row, the result is Nothing and err reads No hay datos....
        Assert.Null(f.Consulta_Inscripcion_BD("500005", "001", 2022, 2013, ciclo.Ciclo, ciclo.Periodo, cn, err))
        Assert.Equal("No hay datos...", err)
        bd.Ejecuta("insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion) values (500005, '001', 2013, 2022)")
        err = "previo"
        ' With a faculty row but no enrolments, the result is still Nothing and err keeps its
        ' earlier value.
        Assert.Null(f.Consulta_Inscripcion_BD("500005", "001", 2022, 2013, ciclo.Ciclo, ciclo.Periodo, cn, err))
        Assert.Equal("previo", err)
        ' Sin inscripciones: la sobrecarga con tabla no marca error; la de cadena de conexión da una tabla vacía.
        Dim hubo As Boolean = False, dt As DataTable = Nothing
        Assert.Null(f.Consulta_InscripcionesxClaveUnica_BD("500005", ciclo.Ciclo, ciclo.Periodo, hubo, dt, err, 2013, "001", 2022, cn))
        Assert.False(hubo)
        ' The connection-string overload returns an empty table for the same student, while x sets
        ' hubo and an error message.
        Assert.Equal(0, f.Consulta_InscripcionesxClaveUnica_BD("500005", ciclo, hubo, err, 2013, "001", 2022, bd.CadenaConexion).Rows.Count)
        Assert.Null(f.Consulta_InscripcionesxClaveUnica_BD("x", ciclo, hubo, err, 2013, "001", 2022, bd.CadenaConexion))
        Assert.True(hubo)
        Assert.Equal("Ocurrió un Error al Consultar las Horarios", err)

        ' Payment flags per student: 500005 has (1, 0), 500006 (0, 1) and 500007 (0, NULL); 500008
        ' has no row.
        bd.Ejecuta("insert into PagosInscripcion values (500005, '2024-2025', 'S1', 1, 0), (500006, '2024-2025', 'S1', 0, 1), (500007, '2024-2025', 'S1', 0, NULL)")
        Const PENDIENTE As String = "Tienes Pendiente tu Pago de Inscripción..."
        ' Either flag set means no message. Both unset, one NULL, or no row at all gives the
        ' pending text.
        Assert.Equal("", f.Consulta_Pago_inscripcion_BD("500005", ciclo.Ciclo, ciclo.Periodo, cn))
        Assert.Equal("", f.Consulta_Pago_inscripcion_BD("500006", ciclo.Ciclo, ciclo.Periodo, cn))
        Assert.Equal(PENDIENTE, f.Consulta_Pago_inscripcion_BD("500007", ciclo.Ciclo, ciclo.Periodo, cn))
        Assert.Equal(PENDIENTE, f.Consulta_Pago_inscripcion_BD("500008", ciclo.Ciclo, ciclo.Periodo, cn))
        ' Tras un error, la misma conexión sirve para la siguiente consulta.
        Assert.Equal(PENDIENTE, f.Consulta_Pago_inscripcion_BD("x", ciclo.Ciclo, ciclo.Periodo, cn))
        Assert.Equal("", f.Consulta_Pago_inscripcion_BD("500005", ciclo.Ciclo, ciclo.Periodo, cn))
    End Sub
End Class
