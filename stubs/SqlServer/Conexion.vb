' Sustituto (stand-in) de SQL Server para pruebas: permite que el código de la biblioteca corra
' contra SQLite. No es SQL Server. Este archivo: una conexión TDS (paquetes, login, lotes SQL y RPC).
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>Un parámetro de una llamada RPC; si es un TVP lleva columnas, tipos y filas.</summary>
Friend Class ParametroRpc
    Public Nombre As String
    Public Salida As Boolean
    Public Tipo As TipoTds
    Public Valor As Object
    Public Columnas As List(Of String)
    Public TiposTabla As New List(Of TipoTds)
    Public Filas As New List(Of Object())
End Class

Friend Class Conexion
    Private ReadOnly servidor As ServidorSql
    Private ReadOnly cliente As TcpClient
    Private ReadOnly flujo As NetworkStream
    Private tamPaquete As Integer = 4096
    Private tamNegociado As Integer = 4096
    Private ejecutor As EjecutorSql

    Public Sub New(servidor As ServidorSql, cliente As TcpClient)
        Me.servidor = servidor : Me.cliente = cliente
        cliente.NoDelay = True
        flujo = cliente.GetStream()
    End Sub

    Public Sub Atender()
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Do
                Dim tipo As Byte
                Dim datos = LeerMensaje(tipo)
                If datos Is Nothing Then Exit Do
                Dim w As New EscritorTds()
                Try
                    Select Case tipo
                        Case &H12 : Prelogin(w)
                        Case &H10 : Login(datos, w)
                        Case 1 : Lote(datos, w)
                        Case 3 : Rpc(datos, w)
                        Case 6 : w.Done(&HFD, &H20, 0)
                        Case Else : Throw New NotSupportedException("Tipo de paquete TDS " & tipo & " no soportado por el sustituto de SQL Server.")
                    End Select
                Catch ex As Exception
                    w = New EscritorTds()
                    w.ErrorTds(ex.Message, "") : w.Done(&HFD, 2, 0)
                End Try
                Enviar(w.ToArray())
                tamPaquete = tamNegociado
            Loop
        Catch ex As Exception When Not (TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException)
            Console.Error.WriteLine("ServidorSql: " & ex.ToString())
        Finally
            cliente.Close()
            If ejecutor IsNot Nothing Then ejecutor.Dispose()
            servidor.Quitar(cliente)
        End Try
    End Sub

    ''' <summary>Junta los paquetes de un mensaje hasta el de estado EOM; Nothing si se cerró la conexión.</summary>
    Private Function LeerMensaje(ByRef tipo As Byte) As Byte()
        Dim ms As New MemoryStream(), h(7) As Byte
        Do
            If Not LeerExacto(h) Then Return Nothing
            tipo = h(0)
            Dim cuerpo(((CInt(h(2)) << 8) Or h(3)) - 9) As Byte
            If Not LeerExacto(cuerpo) Then Return Nothing
            ms.Write(cuerpo, 0, cuerpo.Length)
            If (h(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function LeerExacto(b As Byte()) As Boolean
        Dim n = 0
        Do While n < b.Length
            Dim leidos = flujo.Read(b, n, b.Length - n)
            If leidos <= 0 Then Return False
            n += leidos
        Loop
        Return True
    End Function

    ''' <summary>Envía la respuesta (tipo 4) en paquetes del tamaño negociado; EOM solo en el último.</summary>
    Private Sub Enviar(datos As Byte())
        Dim pos = 0, numero = 1
        Do
            Dim n = Math.Min(tamPaquete - 8, datos.Length - pos)
            Dim paquete(n + 7) As Byte
            paquete(0) = 4
            paquete(1) = If(pos + n >= datos.Length, CByte(1), CByte(0))
            paquete(2) = CByte((n + 8) >> 8) : paquete(3) = CByte((n + 8) And &HFF)
            paquete(6) = CByte(numero And &HFF)
            Array.Copy(datos, pos, paquete, 8, n)
            flujo.Write(paquete, 0, paquete.Length)
            pos += n : numero += 1
        Loop While pos < datos.Length
    End Sub

    Private Sub Prelogin(w As EscritorTds)
        ' VERSION, ENCRYPTION (2 = NOT_SUP), INSTOPT, THREADID, MARS.
        Dim valores = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim desp = valores.Length * 5 + 1
        For i = 0 To valores.Length - 1
            w.WriteByte(CByte(i)) : w.WriteByte(CByte(desp >> 8)) : w.WriteByte(CByte(desp And &HFF))
            w.WriteByte(0) : w.WriteByte(CByte(valores(i).Length))
            desp += valores(i).Length
        Next
        w.WriteByte(&HFF)
        For Each v In valores : w.Bytes(v) : Next
    End Sub

    Private Sub Login(d As Byte(), w As EscritorTds)
        ' Any login succeeds here, because the user name and password are never read or checked;
        ' SQL Server rejects bad credentials with an error.
        tamNegociado = BitConverter.ToInt32(d, 8)
        If tamNegociado < 512 OrElse tamNegociado > 32767 Then tamNegociado = 4096
        Dim bd = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
        If bd = "" Then bd = "master"
        ' Every requested database name opens the same SQLite file. SQL Server instead switches to
        ' the named database, or fails if it is missing.
        If ejecutor Is Nothing Then ejecutor = New EjecutorSql(servidor.RutaBaseDatos)
        w.EnvChange(1, bd, "master")
        w.EnvChange(4, tamNegociado.ToString(), "4096")
        Dim c As New EscritorTds()
        c.WriteByte(7) : c.WriteByte(5) : c.Bytes(TipoTds.Colacion) : c.WriteByte(0)
        w.Token(&HE3, c)
        Dim a As New EscritorTds()
        a.WriteByte(1) : a.Bytes(New Byte() {&H74, 0, 0, 4}) : a.BVarChar("ServidorSql") : a.Bytes(New Byte() {15, 0, 7, &HD0})
        w.Token(&HAD, a)
        w.Done(&HFD, 0, 0)
    End Sub

    ''' <summary>Lote SQL (tipo 1): ALL_HEADERS y el texto; cada sentencia da su resultado y su DONE.</summary>
    Private Sub Lote(d As Byte(), w As EscritorTds)
        Dim inicio = BitConverter.ToInt32(d, 0)
        Try
            For Each s In EjecutorSql.Dividir(Encoding.Unicode.GetString(d, inicio, d.Length - inicio))
                EnviarResultado(w, ejecutor.Ejecutar(s, Nothing), &HFD)
            Next
            w.Done(&HFD, 0, 0)
        Catch ex As Exception
            w.ErrorTds(ex.Message, "") : w.Done(&HFD, 2, 0)
        End Try
    End Sub

    Private Shared Sub EnviarResultado(w As EscritorTds, res As ResultadoSql, token As Byte)
        If res.EsConsulta Then
            w.Resultado(res) : w.Done(token, &H11, res.Filas.Count)
        ElseIf res.EsDml Then
            w.Done(token, &H11, res.Afectadas)
        Else
            w.Done(token, 1, 0)
        End If
    End Sub

    ''' <summary>RPC (tipo 3): una o varias llamadas, cada una con nombre (o ProcID), opciones y parámetros.</summary>
    Private Sub Rpc(d As Byte(), w As EscritorTds)
        Dim r As New LectorTds(d, BitConverter.ToInt32(d, 0))
        Do
            Dim largo = r.U16(), nombre As String
            If largo = &HFFFF Then
                Dim id = r.U16()
                ' Of the well-known procedure IDs, only 10 (sp_executesql) is recognised. SQL
                ' Server also serves others such as sp_prepare and sp_execute, which here become a
                ' procedure named "ProcID n".
                nombre = If(id = 10, "sp_executesql", "ProcID " & id)
            Else
                nombre = r.Unicode(largo)
            End If
            r.U16()
            Dim pars As New List(Of ParametroRpc)
            Do While r.Quedan > 0
                Dim b = r.Mirar()
                If b = &H80 OrElse b >= &HFE Then r.Saltar(1) : Exit Do
                pars.Add(LeerParametro(r))
            Loop
            Llamar(nombre, pars, w, r.Quedan = 0)
        Loop While r.Quedan > 0
    End Sub

    Private Shared Function LeerParametro(r As LectorTds) As ParametroRpc
        Dim p As New ParametroRpc With {.Nombre = r.BVarChar(), .Salida = (r.Byte1() And 1) <> 0}
        If r.Mirar() <> &HF3 Then
            p.Tipo = TipoTds.Leer(r)
            p.Valor = p.Tipo.LeerValor(r)
            Return p
        End If
        ' TVP: nombre del tipo (base, esquema, tipo), columnas, tokens opcionales y filas.
        r.Saltar(1) : r.BVarChar() : r.BVarChar() : r.BVarChar()
        p.Columnas = New List(Of String)
        Dim n = r.U16()
        If n <> &HFFFF Then
            For i = 1 To n
                r.I32() : r.U16()
                p.TiposTabla.Add(TipoTds.Leer(r))
                Dim nombre = r.BVarChar()
                p.Columnas.Add(If(nombre = "", "col" & i, nombre))
            Next
        End If
        Do
            Dim token = r.Byte1()
            If token = 0 Then Exit Do
            Dim k = r.U16()
            r.Saltar(If(token = &H10, 3, 2) * k)
        Loop
        Do While r.Byte1() = 1
            p.Filas.Add(p.TiposTabla.Select(Function(t) t.LeerValor(r)).ToArray())
        Loop
        Return p
    End Function

    ''' <summary>Ejecuta sp_executesql o procedimientos/NOMBRE.sql y responde resultados, salidas y DONEPROC.</summary>
    Private Sub Llamar(nombre As String, pars As List(Of ParametroRpc), w As EscritorTds, ultima As Boolean)
        Dim mas = If(ultima, 0, 1)
        Dim valores As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Dim salidas As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim script As String, resto As IEnumerable(Of ParametroRpc) = pars
            If nombre.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
                ' The second parameter, the parameter declaration list, is skipped without being
                ' read. SQL Server parses it and rejects values that do not match it.
                script = CStr(pars(0).Valor) : resto = pars.Skip(2)
            Else
                ' Procedures come from script files here, not from definitions stored in the
                ' database as in SQL Server.
                script = File.ReadAllText(servidor.RutaProcedimiento(nombre))
                ' Un procedimiento que sólo hace EXEC de otro, con los mismos parámetros, corre el script de ése.
                Dim otro = Regex.Match(script, "^(?:\s*--.*\n)*\s*EXEC\s+(\w+)\s*;?\s*$", RegexOptions.IgnoreCase)
                If otro.Success Then script = File.ReadAllText(servidor.RutaProcedimiento(otro.Groups(1).Value))
            End If
            For Each p In resto
                Dim n = If(p.Nombre.StartsWith("@"), p.Nombre, "@" & p.Nombre)
                If p.Columnas IsNot Nothing Then ejecutor.CrearTablaTemporal(n.Substring(1), p) Else valores(n) = p.Valor
            Next
            For Each s In EjecutorSql.Dividir(script)
                Dim res = ejecutor.Ejecutar(s, valores)
                ' SQL Server would return such a SELECT to the client as a result set; here it
                ' only sets output parameters.
                If res.EsConsulta AndAlso res.Nombres.All(Function(x) x.StartsWith("@")) Then
                    ' SELECT ... AS "@salida": da valores de parámetros de salida, no es un conjunto de resultados.
                    For i = 0 To res.Nombres.Count - 1
                        Dim v = If(res.Filas.Count > 0, res.Filas(0)(i), DBNull.Value)
                        salidas(res.Nombres(i)) = v : valores(res.Nombres(i)) = v
                    Next
                Else
                    EnviarResultado(w, res, &HFF)
                End If
            Next
            Dim cola As New EscritorTds()
            ' The return status is always 0 here. SQL Server sends the value given by the
            ' procedure's RETURN.
            cola.WriteByte(&H79) : cola.I32(0)
            For i = 0 To pars.Count - 1
                Dim p = pars(i)
                If p.Salida AndAlso p.Tipo IsNot Nothing Then
                    Dim n = If(p.Nombre.StartsWith("@"), p.Nombre, "@" & p.Nombre)
                    cola.ReturnValue(i, p.Nombre, p.Tipo, If(salidas.ContainsKey(n), salidas(n), DBNull.Value))
                End If
            Next
            w.Bytes(cola.ToArray())
            w.Done(&HFE, mas, 0)
        Catch ex As Exception
            w.ErrorTds(ex.Message, nombre) : w.Done(&HFE, 2 Or mas, 0)
        End Try
    End Sub
End Class
