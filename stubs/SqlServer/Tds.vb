' Sustituto (stand-in) de SQL Server para pruebas: permite que el código de la biblioteca corra
' contra SQLite. No es SQL Server. Este archivo: tipos TDS, lectura de valores y escritura de tokens.
Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>Un TYPE_INFO de TDS: código de tipo, largo máximo, precisión y escala.</summary>
Friend Class TipoTds
    Public Codigo As Byte
    Public Largo As Integer
    Public Precision As Byte
    Public Escala As Byte

    Public Shared ReadOnly Colacion As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Base As New DateTime(1900, 1, 1)
    Private Shared ReadOnly Latin1 As Encoding = ObtenerLatin1()

    Public Sub New(codigo As Byte, largo As Integer, Optional precision As Byte = 0, Optional escala As Byte = 0)
        Me.Codigo = codigo : Me.Largo = largo : Me.Precision = precision : Me.Escala = escala
    End Sub

    Private Shared Function ObtenerLatin1() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Public Shared Function Texto() As TipoTds
        Return New TipoTds(&HE7, 8000)
    End Function

    Public ReadOnly Property EsFijo As Boolean
        Get
            Return Array.IndexOf(New Byte() {&H30, &H32, &H34, &H38, &H3A, &H3B, &H3C, &H3D, &H3E, &H7A, &H7F}, Codigo) >= 0
        End Get
    End Property

    ''' <summary>(N)(VAR)CHAR y (VAR)BINARY: largo en USHORT.</summary>
    Public ReadOnly Property EsLargoUShort As Boolean
        Get
            Return Array.IndexOf(New Byte() {&HA5, &HA7, &HAD, &HAF, &HE7, &HEF}, Codigo) >= 0
        End Get
    End Property

    Public ReadOnly Property EsCadena As Boolean
        Get
            Return Array.IndexOf(New Byte() {&HA7, &HAF, &HE7, &HEF}, Codigo) >= 0
        End Get
    End Property

    Public ReadOnly Property EsPlp As Boolean
        Get
            Return EsLargoUShort AndAlso Largo = &HFFFF
        End Get
    End Property

    ''' <summary>El tipo anulable equivalente de un tipo de largo fijo (para RETURNVALUE).</summary>
    Public Function Anulable() As TipoTds
        Select Case Codigo
            Case &H30, &H34, &H38, &H7F : Return New TipoTds(&H26, Largo)
            Case &H32 : Return New TipoTds(&H68, 1)
            Case &H3B, &H3E : Return New TipoTds(&H6D, Largo)
            Case &H3C, &H7A : Return New TipoTds(&H6E, Largo)
            Case &H3A, &H3D : Return New TipoTds(&H6F, Largo)
            Case &H28, &H2A, &H2B : Return New TipoTds(&H6F, 8)
        End Select
        Return Me
    End Function

    ''' <summary>Tipo TDS para una columna SQLite con tipo declarado; Nothing si no lo tiene.</summary>
    Public Shared Function DesdeDeclarado(declarado As String) As TipoTds
        If String.IsNullOrWhiteSpace(declarado) Then Return Nothing
        Dim d = declarado.Trim().ToUpperInvariant()
        Dim m = Regex.Match(d, ",\s*(\d+)\s*\)")
        If d.StartsWith("BIGINT") Then Return New TipoTds(&H26, 8)
        If d.StartsWith("SMALLINT") Then Return New TipoTds(&H26, 2)
        If d.StartsWith("TINYINT") Then Return New TipoTds(&H26, 1)
        If d.Contains("INT") Then Return New TipoTds(&H26, 4)
        If d.StartsWith("BIT") Then Return New TipoTds(&H68, 1)
        If d.StartsWith("DEC") OrElse d.StartsWith("NUMERIC") OrElse d.Contains("MONEY") Then
            Return New TipoTds(&H6A, 9, 18, CByte(If(m.Success, Math.Min(18, CInt(m.Groups(1).Value)), 4)))
        End If
        If d.StartsWith("REAL") OrElse d.StartsWith("FLOAT") OrElse d.StartsWith("DOUBLE") Then Return New TipoTds(&H6D, 8)
        If d.StartsWith("DATE") OrElse d.StartsWith("SMALLDATETIME") Then Return New TipoTds(&H6F, 8)
        If d.Contains("BLOB") OrElse d.Contains("BINARY") OrElse d = "IMAGE" Then Return New TipoTds(&HA5, 8000)
        Return Texto()
    End Function

    ''' <summary>Tipo TDS para una expresión sin tipo declarado, según su primer valor no nulo.</summary>
    Public Shared Function DesdeValor(v As Object) As TipoTds
        Select Case True
            Case TypeOf v Is Long, TypeOf v Is Integer, TypeOf v Is Short, TypeOf v Is Byte : Return New TipoTds(&H26, 4)
            Case TypeOf v Is Double, TypeOf v Is Single : Return New TipoTds(&H6D, 8)
            Case TypeOf v Is Decimal : Return New TipoTds(&H6A, 9, 18, 4)
            Case TypeOf v Is Boolean : Return New TipoTds(&H68, 1)
            Case TypeOf v Is DateTime : Return New TipoTds(&H6F, 8)
            Case TypeOf v Is Byte() : Return New TipoTds(&HA5, 8000)
        End Select
        Return Texto()
    End Function

    ''' <summary>Tipo declarado en SQLite para las columnas de la tabla temporal de un TVP.</summary>
    Public Function NombreSqlite() As String
        Select Case Codigo
            Case &H26, &H30, &H34, &H38, &H7F : Return If(Largo = 8, "BIGINT", "INT")
            Case &H32, &H68 : Return "BIT"
            Case &H6A, &H6C : Return "DECIMAL(" & Precision & "," & Escala & ")"
            Case &H3C, &H7A, &H6E : Return "MONEY"
            Case &H3B, &H3E, &H6D : Return "FLOAT"
            Case &H3A, &H3D, &H6F, &H28, &H2A, &H2B : Return "DATETIME"
            Case &HA5, &HAD : Return "BLOB"
        End Select
        Return "VARCHAR"
    End Function

    Public Shared Function Leer(r As LectorTds) As TipoTds
        Dim c As Byte = r.Byte1()
        Select Case c
            Case &H30, &H32 : Return New TipoTds(c, 1)
            Case &H34 : Return New TipoTds(c, 2)
            Case &H38, &H3A, &H3B, &H7A : Return New TipoTds(c, 4)
            Case &H3C, &H3D, &H3E, &H7F : Return New TipoTds(c, 8)
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : Return New TipoTds(c, r.Byte1())
            Case &H6A, &H6C : Return New TipoTds(c, r.Byte1(), r.Byte1(), r.Byte1())
            Case &H28 : Return New TipoTds(c, 3)
            Case &H29, &H2A, &H2B : Return New TipoTds(c, 0, 0, r.Byte1())
            Case &HA5, &HAD : Return New TipoTds(c, r.U16())
            Case &HA7, &HAF, &HE7, &HEF
                Dim t As New TipoTds(c, r.U16())
                ' The collation sent with a character type is skipped without being read, so
                ' single-byte strings are always decoded with the fixed Latin1 encoding above
                ' whatever collation the client named, whereas SQL Server decodes them with the
                ' code page of the collation received.
                r.Saltar(5)
                Return t
        End Select
        ' Any type code not handled above ends the request with this exception in this stub, while
        ' SQL Server accepts further TDS types besides these.
        Throw New NotSupportedException(String.Format("Tipo TDS 0x{0:X2} no soportado por el sustituto de SQL Server.", c))
    End Function

    Public Sub Escribir(w As EscritorTds)
        w.WriteByte(Codigo)
        If EsFijo Then Return
        If EsLargoUShort Then
            w.U16(Largo)
            ' Every character column and value is described with the same fixed collation bytes,
            ' unlike SQL Server, which sends the collation that belongs to each column.
            If EsCadena Then w.Bytes(Colacion)
        Else
            w.WriteByte(CByte(Largo))
            If Codigo = &H6A OrElse Codigo = &H6C Then w.WriteByte(Precision) : w.WriteByte(Escala)
        End If
    End Sub

    Public Function LeerValor(r As LectorTds) As Object
        Dim b As Byte()
        If EsFijo Then
            b = r.Bytes(Largo)
        ElseIf EsPlp Then
            b = r.Plp()
            If b Is Nothing Then Return DBNull.Value
        ElseIf EsLargoUShort Then
            Dim n = r.U16()
            If n = &HFFFF Then Return DBNull.Value
            b = r.Bytes(n)
        Else
            Dim n = r.Byte1()
            If n = 0 Then Return DBNull.Value
            b = r.Bytes(n)
        End If
        Select Case Codigo
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case b.Length
                    Case 1 : Return CInt(b(0))
                    Case 2 : Return CInt(BitConverter.ToInt16(b, 0))
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H32, &H68 : Return b(0) <> 0
            Case &H3B, &H3E, &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H3C, &H7A, &H6E
                If b.Length = 4 Then Return BitConverter.ToInt32(b, 0) / 10000D
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or CLng(BitConverter.ToUInt32(b, 4))) / 10000D
            Case &H3A, &H3D, &H6F
                If b.Length = 4 Then Return Base.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return Base.AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
            Case &H28, &H29, &H2A, &H2B
                ' DATE, TIME, DATETIME2, DATETIMEOFFSET (este último queda en UTC): tiempo y luego días desde 0001-01-01.
                Dim nt = b.Length - If(Codigo = &H29, 0, 3) - If(Codigo = &H2B, 2, 0), unidades = 0L
                For i = nt - 1 To 0 Step -1 : unidades = unidades * 256 + b(i) : Next
                Dim tiempo = TimeSpan.FromTicks(unidades * CLng(10 ^ (7 - Escala)))
                If Codigo = &H29 Then Return tiempo
                Return New DateTime(1, 1, 1).AddDays(b(nt) Or (CInt(b(nt + 1)) << 8) Or (CInt(b(nt + 2)) << 16)).Add(tiempo)
            Case &H6A, &H6C
                Dim m(11) As Byte
                Array.Copy(b, 1, m, 0, Math.Min(12, b.Length - 1))
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, Escala)
            Case &HA7, &HAF : Return Latin1.GetString(b)
            Case &HE7, &HEF : Return Encoding.Unicode.GetString(b)
            Case &H24 : Return New Guid(b)
        End Select
        Return b
    End Function

    ''' <summary>Bytes del valor según este tipo (sin prefijo de largo); Nothing si es nulo.</summary>
    Public Function Codificar(v As Object) As Byte()
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Select Case Codigo
            Case &H26, &H30, &H34, &H38, &H7F
                Select Case Largo
                    Case 1 : Return New Byte() {CByte(v)}
                    Case 2 : Return BitConverter.GetBytes(CShort(v))
                    Case 4 : Return BitConverter.GetBytes(CInt(v))
                    Case Else : Return BitConverter.GetBytes(CLng(v))
                End Select
            Case &H32, &H68 : Return New Byte() {If(CBool(v), CByte(1), CByte(0))}
            Case &H3B, &H3E, &H6D : Return If(Largo = 4, BitConverter.GetBytes(CSng(v)), BitConverter.GetBytes(CDbl(v)))
            Case &H3C, &H7A, &H6E
                Dim x = CLng(Math.Round(CDec(v) * 10000D))
                If Largo = 4 Then Return BitConverter.GetBytes(CInt(x))
                Return BitConverter.GetBytes(CInt(x >> 32)).Concat(BitConverter.GetBytes(CUInt(x And &HFFFFFFFFL))).ToArray()
            Case &H3A, &H3D, &H6F
                Dim d = AFecha(v)
                Dim dias = (d.Date - Base).Days
                If Largo = 4 Then Return BitConverter.GetBytes(CUShort(dias)).Concat(BitConverter.GetBytes(CUShort(Math.Floor(d.TimeOfDay.TotalMinutes)))).ToArray()
                Return BitConverter.GetBytes(dias).Concat(BitConverter.GetBytes(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))).ToArray()
            Case &H6A, &H6C
                Dim x = Math.Round(CDec(v), Escala)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(x) * CDec(Math.Pow(10, Escala))))
                Dim todos = BitConverter.GetBytes(bits(0)).Concat(BitConverter.GetBytes(bits(1))).Concat(BitConverter.GetBytes(bits(2))).ToArray()
                For i = Largo - 1 To 11
                    If todos(i) <> 0 Then Throw New OverflowException("Valor decimal fuera de la precisión.")
                Next
                Dim res(Largo - 1) As Byte
                res(0) = If(x < 0, CByte(0), CByte(1))
                Array.Copy(todos, 0, res, 1, Math.Min(12, Largo - 1))
                Return res
            Case &HA7, &HAF : Return Latin1.GetBytes(ATexto(v))
            Case &HE7, &HEF : Return Encoding.Unicode.GetBytes(ATexto(v))
            Case &H24 : Return If(TypeOf v Is Guid, CType(v, Guid), New Guid(CStr(v))).ToByteArray()
        End Select
        Return If(TypeOf v Is Byte(), CType(v, Byte()), Encoding.UTF8.GetBytes(ATexto(v)))
    End Function

    ''' <summary>Escribe un valor ya codificado con su prefijo de largo (o como PLP).</summary>
    Public Sub EscribirCelda(w As EscritorTds, b As Byte())
        If EsFijo Then
            w.Bytes(b)
        ElseIf EsPlp Then
            If b Is Nothing Then w.I64(-1) : Return
            w.I64(b.Length)
            If b.Length > 0 Then w.I32(b.Length) : w.Bytes(b)
            w.I32(0)
        ElseIf EsLargoUShort Then
            If b Is Nothing Then w.U16(&HFFFF) Else w.U16(b.Length) : w.Bytes(b)
        Else
            If b Is Nothing Then w.WriteByte(0) Else w.WriteByte(CByte(b.Length)) : w.Bytes(b)
        End If
    End Sub

    Public Shared Function ATexto(v As Object) As String
        If TypeOf v Is DateTime Then
            Dim d = CDate(v)
            Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
        End If
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Byte() Then Return BitConverter.ToString(CType(v, Byte()))
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function AFecha(v As Object) As DateTime
        If TypeOf v Is DateTime Then Return CDate(v)
        Return DateTime.Parse(CStr(v), CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>Lee un mensaje TDS (little-endian) desde una posición.</summary>
Friend Class LectorTds
    Private ReadOnly d As Byte()
    Public Pos As Integer

    Public Sub New(datos As Byte(), Optional pos As Integer = 0)
        d = datos : Me.Pos = pos
    End Sub

    Public ReadOnly Property Quedan As Integer
        Get
            Return d.Length - Pos
        End Get
    End Property

    Public Function Mirar() As Byte
        Return d(Pos)
    End Function

    Public Sub Saltar(n As Integer)
        Pos += n
    End Sub

    Public Function Byte1() As Byte
        Pos += 1
        Return d(Pos - 1)
    End Function

    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(d, Pos - 2)
    End Function

    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(d, Pos - 4)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(d, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Function Unicode(caracteres As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(caracteres * 2))
    End Function

    Public Function BVarChar() As String
        Return Unicode(Byte1())
    End Function

    ''' <summary>Valor PLP (partially length-prefixed): Nothing si es NULL.</summary>
    Public Function Plp() As Byte()
        If BitConverter.ToUInt64(Bytes(8), 0) = UInt64.MaxValue Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(d, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>Arma el flujo de tokens de una respuesta TDS.</summary>
Friend Class EscritorTds
    Inherits MemoryStream

    Public Sub U16(v As Integer)
        WriteByte(CByte(v And &HFF)) : WriteByte(CByte((v >> 8) And &HFF))
    End Sub

    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub Bytes(b As Byte())
        Write(b, 0, b.Length)
    End Sub

    Public Sub BVarChar(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        WriteByte(CByte(s.Length)) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub UsVarChar(s As String)
        s = If(s, "")
        If s.Length > 4000 Then s = s.Substring(0, 4000)
        U16(s.Length) : Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>Token con largo USHORT: tipo, largo, contenido.</summary>
    Public Sub Token(tipo As Byte, contenido As EscritorTds)
        WriteByte(tipo) : U16(CInt(contenido.Length)) : Bytes(contenido.ToArray())
    End Sub

    ''' <summary>DONE (0xFD), DONEPROC (0xFE) o DONEINPROC (0xFF).</summary>
    Public Sub Done(token As Byte, estado As Integer, filas As Long)
        ' The current-command field is always written as zero in this stub, while SQL Server fills
        ' it with the kind of statement that finished.
        WriteByte(token) : U16(estado) : U16(0) : I64(filas)
    End Sub

    Public Sub EnvChange(tipo As Byte, nuevo As String, viejo As String)
        Dim c As New EscritorTds()
        c.WriteByte(tipo) : c.BVarChar(nuevo) : c.BVarChar(viejo)
        Token(&HE3, c)
    End Sub

    Public Sub ErrorTds(mensaje As String, procedimiento As String)
        Dim c As New EscritorTds()
        ' Every error goes out with the same fixed number, state, class and line no matter what
        ' failed, unlike SQL Server, which reports the actual values for each error.
        c.I32(50000) : c.WriteByte(1) : c.WriteByte(16)
        c.UsVarChar(mensaje) : c.BVarChar("ServidorSql") : c.BVarChar(procedimiento) : c.I32(1)
        Token(&HAA, c)
    End Sub

    Public Sub ReturnValue(ordinal As Integer, nombre As String, tipo As TipoTds, valor As Object)
        Dim t = tipo.Anulable()
        Dim b = t.Codificar(valor)
        WriteByte(&HAC) : U16(ordinal) : BVarChar(nombre) : WriteByte(1) : I32(0) : U16(1)
        t.Escribir(Me) : t.EscribirCelda(Me, b)
    End Sub

    ''' <summary>COLMETADATA y un ROW por fila; los tipos salen del tipo declarado o de los valores.</summary>
    Public Sub Resultado(res As ResultadoSql)
        Dim n = res.Nombres.Count, filas = res.Filas
        Dim tipos(n - 1) As TipoTds
        Dim celdas(filas.Count - 1, n - 1)() As Byte
        For c = 0 To n - 1
            Dim col = c
            Dim valores = filas.Select(Function(f) f(col)).Where(Function(v) Not IsDBNull(v)).ToList()
            Dim t = If(TipoTds.DesdeDeclarado(res.Tipos(c)), TipoTds.DesdeValor(valores.FirstOrDefault()))
            If t.Codigo = &H26 AndAlso t.Largo = 4 AndAlso valores.Any(Function(v) TypeOf v Is Long AndAlso (v > Integer.MaxValue OrElse v < Integer.MinValue)) Then t.Largo = 8
            Try
                For f = 0 To filas.Count - 1 : celdas(f, c) = t.Codificar(filas(f)(c)) : Next
            Catch
                ' Un valor que no cabe en el tipo declarado: la columna va como texto.
                t = TipoTds.Texto()
                For f = 0 To filas.Count - 1 : celdas(f, c) = t.Codificar(filas(f)(c)) : Next
            End Try
            If t.EsLargoUShort AndAlso Enumerable.Range(0, filas.Count).Any(Function(f) celdas(f, col) IsNot Nothing AndAlso celdas(f, col).Length > 8000) Then t.Largo = &HFFFF
            tipos(c) = t
        Next
        WriteByte(&H81) : U16(n)
        For c = 0 To n - 1
            ' The user type and the flags are the same fixed values for every column in this stub,
            ' whereas SQL Server sets the flags per column from its real nullability, identity and
            ' updatability.
            I32(0) : U16(&H9) : tipos(c).Escribir(Me) : BVarChar(res.Nombres(c))
        Next
        For f = 0 To filas.Count - 1
            WriteByte(&HD1)
            For c = 0 To n - 1 : tipos(c).EscribirCelda(Me, celdas(f, c)) : Next
        Next
    End Sub
End Class
