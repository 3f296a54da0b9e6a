' límite de inscripción de Contaduría contra el sustituto de SQL Server.
Public Class ContaduriaPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    Private ReadOnly dtIngles As New DataTable()

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        dtIngles.Columns.Add("clave_materia", GetType(String))
        dtIngles.Rows.Add("900")
        dtIngles.Rows.Add("901")
    End Sub

    ' Alumno de la carrera 018, plan 2010, con sus datos de facultad y sus materias inscritas en 2024-2025 S1.
    Private Sub Alumno(clave As Integer, condicion As String, promedio As String, ParamArray materias As Integer())
        Dim sql = "insert into MateriasInglesxPlan values ('018', 2010, 900, 950, 1), ('018', 2010, 901, 951, 2);"
        If condicion IsNot Nothing Then sql &= $"insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, condicion, promedio) values ({clave}, '018', 2010, 2020, '{condicion}', {promedio});"
        For Each m In materias
            sql &= $"insert into AlumnosInscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia) values ({clave}, '018', 2010, 2020, '2024-2025', 'S1', {m});"
        Next
        bd.Ejecuta(sql)
    End Sub

    Private Function Valida(clave As String, materia As String, ByRef err As String) As Boolean
        err = ""
        Return f.Validar_Caso_Inscripcion_CONTADURIA(clave, "2024-2025", "S1", "018", bd.Conexion(), err, "018", 2010, 2020, materia, dtIngles)
    End Function

    <Fact>
    Public Sub InscribeHastaElLimiteYElIngles()
        ' Regular con promedio 8.5: límite de 6; lleva 5 materias, así que entra una sexta y el inglés.
        Alumno(1001, "R", "8.5", 101, 102, 103, 104, 105)
        Dim err As String = Nothing
        Assert.True(Valida("1001", "106", err)) : Assert.Equal("", err)
        Assert.True(Valida("1001", "900", err))
        ' Con la sexta inscrita, solo el inglés; con un inglés inscrito, otro ya no.
        Alumno(1001, Nothing, Nothing, 106)
        Assert.False(Valida("1001", "107", err)) : Assert.Equal("Solamente puedes inscribir 6 materias y el inglés.", err)
        Assert.True(Valida("1001", "901", err))
        Alumno(1001, Nothing, Nothing, 900)
        Assert.False(Valida("1001", "901", err)) : Assert.Equal("Solamente puedes inscribir 6 materias y el inglés.", err)
    End Sub

    <Fact>
    Public Sub LimiteDeCincoSinCondicionRegularOPromedio()
        ' Promedio 7.9 (aunque sea regular) o condición 'I': límite de 5.
        Alumno(1002, "R", "7.9", 101, 102, 103, 104, 105)
        Alumno(1003, "I", "9.5", 101, 102, 103, 104)
        Dim err As String = Nothing
        Assert.False(Valida("1002", "106", err)) : Assert.Equal("Solamente puedes inscribir 5 materias y el inglés.", err)
        Assert.True(Valida("1002", "900", err))
        Assert.True(Valida("1003", "105", err))
        ' Con inglés inscrito, otro inglés no entra y una materia más sí (la regla compara con <=).
        Alumno(1003, Nothing, Nothing, 900)
        Assert.False(Valida("1003", "901", err)) : Assert.Equal("Solamente puedes inscribir 5 materias y el inglés.", err)
        Assert.True(Valida("1003", "105", err))
        ' Sin datos de facultad no hay límite.
        Alumno(1004, Nothing, Nothing, 101, 102, 103, 104, 105, 106, 107)
        Assert.True(Valida("1004", "108", err))
    End Sub

    <Fact>
    Public Sub ErroresDeLaConsultaYSinDatos()
        Const msg = "Ocurrió un error al validar requisitos de inscripcion, favor de volver a intentarlo."
        Dim err As String = Nothing
        Assert.False(Valida("no-numérica", "101", err)) : Assert.Equal(msg, err)
        ' Conexión abierta al entrar: el Open falla y da el mismo error.
        Using cn = bd.Conexion()
            cn.Open()
            err = ""
            Assert.False(f.Validar_Caso_Inscripcion_CONTADURIA("1001", "2024-2025", "S1", "018", cn, err, "018", 2010, 2020, "101", dtIngles))
            Assert.Equal(msg, err)
        End Using
        ' Un error que ya traía se devuelve como mensaje.
        err = "previo"
        Assert.Equal("previo", f.Valida_Requistos_Especiales_Inscripcion_Contaduria("1001", "2024-2025", "S1", "018", bd.Conexion(), err, "018", 2010, 2020, "101", dtIngles))
        Dim ds As New DataSet()
        ds.Tables.Add() : ds.Tables.Add()
        Assert.Equal("no hay datos para validar requisitos de inscripción", f.Caso_Contaduria(ds, "101", 5, dtIngles))
    End Sub
End Class
