' solicitudes de autorización de los alumnos (SolicitudesAutorizacion).
Public Class SolicitudesAutorizacionPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ' 3001 pidió 501 (sin autorizar), 802 en lugar de 502 (autorizada, sin aplicar) y 503 (aplicada); 3002-3004 piden grupos de 501.
        Const A = ", '101', 2006, 2022, '2024-2025', 'S1', "
        If CInt(bd.Valor("select count(*) from SolicitudesAutorizacion")) = 0 Then bd.Ejecuta(
            "insert into SolicitudesAutorizacion values (1, 3001" & A & "501, 501, '001', 1, '2024-05-02 09:00:00', NULL, NULL, NULL, 'a3001@escuela.example')," &
            " (2, 3001" & A & "502, 802, '002', 2, '2024-05-01 10:00:00', '2024-05-03 00:00:00', NULL, 1234, 'a3001@escuela.example')," &
            " (3, 3001" & A & "503, 503, '001', 3, '2024-05-01 08:00:00', '2024-05-02 00:00:00', '2024-05-04 00:00:00', 1234, 'a3001@escuela.example')," &
            " (4, 3002" & A & "501, 501, '001', 1, '2024-05-01 12:00:00', NULL, NULL, NULL, NULL), (5, 3003" & A & "501, 501, '001', 2, '2024-05-01 07:00:00', '2024-05-02 00:00:00', NULL, 1234, NULL)," &
            " (6, 3004" & A & "501, 501, '002', 1, '2024-05-01 06:00:00', NULL, NULL, NULL, NULL)")
    End Sub

    Private Function Pendiente(alumno As String, clave As String, inscribir As String, ByRef errore As String, Optional correo As Boolean = False, Optional cn As SqlClient.SqlConnection = Nothing) As Boolean
        errore = ""
        Return f.ExisteMateriaPendienteSolicitudAutorizacion(alumno, "101", 2022, 2006, "2024-2025", "S1", If(cn, bd.Conexion()), clave, inscribir, errore, correo, ForAll.TIPO_MAPA.PRE_INSCRIPCION)
    End Function

    <Fact>
    Public Sub SolicitudesDelAlumno_PendientesFiltroYOrdenDeSobrecupo()
        Dim errore = ""
        ' Cada materia que el alumno quiere mover: por la clave del plan o por la que pidió.
        Dim resultado = {"501", "502", "802", "503", "504"}.Select(Function(m) m & ":" & Pendiente("3001", m, m, errore) & ":" & errore.Split(CChar(vbCr))(0)).ToList()
        Assert.Equal({"501:True:Existe un SOLICITUD DE AUTORIZACIÓN, pendiente de AUTORIZAR", "502:True:Existe un SOLICITUD DE AUTORIZACIÓN, pendiente de APLICAR",
                      "802:True:Existe un SOLICITUD DE AUTORIZACIÓN, pendiente de APLICAR", "503:False:", "504:False:"}, resultado)
        Dim msg = ""
        Dim ds = f.Consulta_Datos_AutorizacionAlumnos_BD2("3001", "101", 2022, 2006, "2024-2025", "S1", bd.Conexion(), msg, False)
        Assert.Equal({1, 2}, f.Filtrar_DataTable_SolicitudAutorizaciones(ds.Tables(0), "1, 2").Select(Function(r) CInt(r("id_solicitud"))).OrderBy(Function(x) x))
        ' Sobrecupo del grupo 001 de 501: en el orden en que se pidió.
        Dim err = ""
        Dim orden As DataSet = f.Ordena_Sobrecupo_AutorizacionAlumnos_DB("501", "001", "2024-2025", "S1", bd.Conexion(), err)
        Assert.Equal({"1:3003", "2:3002", "3:3001"}, orden.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("orden") & ":" & r("clave_unica")))
    End Sub

    <Fact>
    Public Sub SinSolicitudes_ParaCorreoFiltrosYErrores()
        Dim errore = "", msg = "x"
        ' Sin solicitudes: la marca -1 da Nothing sin mensaje y nada pendiente.
        Assert.Null(f.Consulta_Datos_AutorizacionAlumnos_BD2("3009", "101", 2022, 2006, "2024-2025", "S1", bd.Conexion(), msg, False))
        Assert.Equal("x", msg)
        Assert.False(Pendiente("3009", "501", "501", errore))
        Assert.Equal("", errore)
        ' Para correo: las mismas solicitudes con el correo del alumno.
        Assert.True(Pendiente("3001", "999", "501", errore, True))
        Dim ds = f.Consulta_Datos_AutorizacionAlumnos_BD2("3001", "101", 2022, 2006, "2024-2025", "S1", bd.Conexion(), msg, True)
        Assert.Equal({"a3001@escuela.example", "3"}, {CStr(ds.Tables(0).Rows(0)("correo")), CStr(ds.Tables(0).Rows.Count)})
        Assert.Equal({0, 1, 3}, {"4", "3", "1, 2, 3"}.Select(Function(e) f.Filtrar_DataTable_SolicitudAutorizaciones(ds.Tables(0), e).Length))
        ' La consulta que falla bloquea la operación con su mensaje.
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.True(Pendiente("3001", "503", "503", errore, False, abierta))
        End Using
        Assert.Contains("InvalidOperationException", errore)
        ' Grupo sin solicitudes de sobrecupo; el grupo 002 solo tiene a 3004.
        Dim err = ""
        Assert.Null(f.Ordena_Sobrecupo_AutorizacionAlumnos_DB("501", "003", "2024-2025", "S1", bd.Conexion(), err))
        Dim orden As DataSet = f.Ordena_Sobrecupo_AutorizacionAlumnos_DB("501", "002", "2024-2025", "S1", bd.Conexion(), err)
        Assert.Equal(3004, CInt(orden.Tables(0).Rows(0)("clave_unica")))
        Assert.Equal("", err)
    End Sub
End Class
