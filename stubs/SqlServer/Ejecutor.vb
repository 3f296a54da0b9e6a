' Sustituto (stand-in) de SQL Server para pruebas: permite que el código de la biblioteca corra
' contra SQLite. No es SQL Server. Este archivo: ejecución del SQL en SQLite y la traducción mínima de T-SQL.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>Lo que devolvió una sentencia: columnas (nombre y tipo declarado), filas y filas afectadas.</summary>
Friend Class ResultadoSql
    Public Nombres As New List(Of String)
    Public Tipos As New List(Of String)
    Public Filas As New List(Of Object())
    Public Afectadas As Integer
    Public EsDml As Boolean

    Public ReadOnly Property EsConsulta As Boolean
        Get
            Return Nombres.Count > 0
        End Get
    End Property
End Class

''' <summary>Una conexión SQLite (una por conexión TDS, así las tablas TEMP son de esa conexión).</summary>
Friend Class EjecutorSql
    Implements IDisposable

    Private ReadOnly cn As SqliteConnection
    Private Shared ReadOnly reOmitir As New Regex("'(?:[^']|'')*'|""(?:[^""]|"""")*""|\[[^\]]*\]|--[^\n]*|/\*[\s\S]*?\*/")
    Private Shared ReadOnly reParametro As New Regex("@[\w$]+")
    Private Shared ReadOnly reTop As New Regex("^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
    Private Shared ReadOnly reSuma As New Regex("(\+\s*)?('(?:[^']|'')*')(\s*\+)?")
    Private Shared ReadOnly reDml As New Regex("^\s*(INSERT|UPDATE|DELETE|REPLACE)\b", RegexOptions.IgnoreCase)

    Public Sub New(rutaBaseDatos As String)
        cn = New SqliteConnection("Data Source=" & rutaBaseDatos & ";Version=3;Default Timeout=30")
        cn.Open()
    End Sub

    ''' <summary>Parte un script en sentencias por ';' (fuera de literales, identificadores y comentarios).</summary>
    Public Shared Function Dividir(script As String) As List(Of String)
        Dim lista As New List(Of String), inicio = 0, i = 0
        Do While i >= 0 AndAlso i < script.Length
            Dim c = script(i), sig = If(i + 1 < script.Length, script(i + 1), " "c)
            If c = "'"c OrElse c = """"c Then
                i = script.IndexOf(c, i + 1)
            ElseIf c = "["c Then
                i = script.IndexOf("]"c, i + 1)
            ElseIf c = "-"c AndAlso sig = "-"c Then
                i = script.IndexOf(ControlChars.Lf, i)
            ElseIf c = "/"c AndAlso sig = "*"c Then
                i = script.IndexOf("*/", i + 2)
                If i >= 0 Then i += 1
            ElseIf c = ";"c Then
                lista.Add(script.Substring(inicio, i - inicio))
                inicio = i + 1
            End If
            If i >= 0 Then i += 1
        Loop
        lista.Add(script.Substring(Math.Min(inicio, script.Length)))
        Return lista.Where(Function(s) reOmitir.Replace(s, " ").Trim() <> "").ToList()
    End Function

    ''' <summary>T-SQL que SQLite no tiene: SELECT TOP n → LIMIT n al final; '...' + x → '...' || x.</summary>
    Public Shared Function Traducir(sentencia As String) As String
        Dim m = reTop.Match(sentencia)
        If m.Success Then sentencia = m.Groups(1).Value & " " & sentencia.Substring(m.Length) & ControlChars.Lf & "LIMIT " & m.Groups(2).Value
        Return reSuma.Replace(sentencia, Function(x) If(x.Groups(1).Success, "|| ", "") & x.Groups(2).Value & If(x.Groups(3).Success, " ||", ""))
    End Function

    ''' <summary>Ejecuta una sentencia; cada @nombre que usa se enlaza con el valor dado (o NULL).</summary>
    Public Function Ejecutar(sentencia As String, valores As IDictionary(Of String, Object)) As ResultadoSql
        Dim res As New ResultadoSql()
        Using cmd = cn.CreateCommand()
            cmd.CommandText = Traducir(sentencia)
            res.EsDml = reDml.IsMatch(reOmitir.Replace(cmd.CommandText, " "))
            For Each nombre In reParametro.Matches(reOmitir.Replace(cmd.CommandText, " ")).Cast(Of Match)().Select(Function(x) x.Value).Distinct(StringComparer.OrdinalIgnoreCase)
                Dim v As Object = Nothing
                If valores Is Nothing OrElse Not valores.TryGetValue(nombre, v) Then v = DBNull.Value
                cmd.Parameters.Add(New SqliteParameter(nombre, AValorSqlite(v)))
            Next
            Using r = cmd.ExecuteReader()
                For i = 0 To r.FieldCount - 1
                    res.Nombres.Add(r.GetName(i)) : res.Tipos.Add(r.GetDataTypeName(i))
                Next
                Do While r.FieldCount > 0 AndAlso r.Read()
                    Dim fila(r.FieldCount - 1) As Object
                    For i = 0 To r.FieldCount - 1 : fila(i) = LeerCampo(r, i) : Next
                    res.Filas.Add(fila)
                Loop
                r.Close()
                res.Afectadas = Math.Max(0, r.RecordsAffected)
            End Using
        End Using
        Return res
    End Function

    Private Shared Function LeerCampo(r As SqliteDataReader, i As Integer) As Object
        If r.IsDBNull(i) Then Return DBNull.Value
        Try
            Return r.GetValue(i)
        Catch ex As OverflowException
            Return r.GetInt64(i)
        Catch
            Return r.GetString(i)
        End Try
    End Function

    Private Shared Function AValorSqlite(v As Object) As Object
        If v Is Nothing Then Return DBNull.Value
        If TypeOf v Is DateTime Then Return TipoTds.ATexto(v)
        If TypeOf v Is Decimal Then Return CDbl(v)
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Guid OrElse TypeOf v Is Char Then Return v.ToString()
        Return v
    End Function

    ''' <summary>Pone las filas de un TVP en la tabla TEMP «nombre» (se borra y se crea de nuevo).</summary>
    Public Sub CrearTablaTemporal(nombre As String, p As ParametroRpc)
        Dim t = """" & nombre.Replace("""", "") & """"
        Ejecutar("DROP TABLE IF EXISTS temp." & t, Nothing)
        If p.Columnas.Count = 0 Then Return
        Ejecutar("CREATE TEMP TABLE " & t & " (" & String.Join(", ", p.Columnas.Select(Function(c, i) """" & c & """ " & p.TiposTabla(i).NombreSqlite())) & ")", Nothing)
        Dim insertar = "INSERT INTO temp." & t & " VALUES (" & String.Join(", ", p.Columnas.Select(Function(c, i) "@p" & i)) & ")"
        For Each fila In p.Filas
            Ejecutar(insertar, Enumerable.Range(0, fila.Length).ToDictionary(Function(i) "@p" & i, Function(i) fila(i)))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cn.Dispose()
    End Sub
End Class
