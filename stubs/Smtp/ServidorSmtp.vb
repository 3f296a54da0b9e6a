' Sustituto de un servidor SMTP para las pruebas y el ejemplo de Compartida: no es un servidor de correo y no envía nada.
' Hace el trabajo de un servidor para las llamadas de Envia_CorreoHTML y Envia_CorreoHTMLV2 (SmtpClient con EnableSsl y
' credenciales): saludo 220, EHLO (anuncia STARTTLS; después de TLS, AUTH LOGIN PLAIN), STARTTLS con SslStream y un
' certificado autofirmado que openssl hace al arrancar, AUTH LOGIN y AUTH PLAIN (acepta cualquier usuario y contraseña
' que no estén vacíos), MAIL FROM, RCPT TO (varios), DATA (quita el punto duplicado al inicio de línea), RSET, NOOP y
' QUIT. Como un servidor real, pide TLS antes de AUTH y AUTH antes de MAIL FROM. Cada mensaje recibido queda como un
' archivo .eml en la carpeta dada al arrancar, con las líneas Return-Path y Envelope-To del sobre antes del mensaje.
' Escucha sólo en 127.0.0.1.
'   Programa:   mono Smtp.exe PUERTO CARPETA      (PUERTO 0 = uno libre; escribe el puerto en la salida)
'   En proceso: New ServidorSmtp(puerto, carpeta), Iniciar(), Puerto, Certificado, Detener()
Public Class ServidorSmtp
    Implements IDisposable

    Public Property Puerto As Integer
    Public ReadOnly Property Carpeta As String
    ''' <summary>El certificado que presenta en STARTTLS; el cliente de una prueba confía sólo en éste.</summary>
    Public ReadOnly Property Certificado As X509Certificate2

    Private escucha As TcpListener
    Private contador As Integer

    Public Sub New(ByVal puerto As Integer, ByVal carpeta As String)
        Me.Puerto = puerto
        Me.Carpeta = Path.GetFullPath(carpeta)
    End Sub

    Public Shared Sub Main(ByVal args As String())
        If args.Length <> 2 Then
            Console.Error.WriteLine("Uso: mono Smtp.exe PUERTO CARPETA")
            Environment.Exit(2)
        End If
        Dim servidor As New ServidorSmtp(CInt(args(0)), args(1))
        servidor.Iniciar()
        Console.WriteLine("Sustituto SMTP en 127.0.0.1:" & servidor.Puerto & "; mensajes en " & servidor.Carpeta)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Iniciar()
        Directory.CreateDirectory(Carpeta)
        _Certificado = CrearCertificado()
        escucha = New TcpListener(IPAddress.Loopback, Puerto)
        escucha.Start()
        Puerto = CType(escucha.LocalEndpoint, IPEndPoint).Port
        Dim hilo As New Thread(AddressOf Aceptar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Sub Detener()
        If escucha IsNot Nothing Then escucha.Stop()
        escucha = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Detener()
    End Sub

    ' Un certificado autofirmado nuevo en cada arranque: openssl lo hace en una carpeta temporal que luego se borra.
    ' El PKCS#12 lleva cifrado 3DES/SHA1 porque Mono no lee el AES que openssl 3 usa por omisión.
    Private Shared Function CrearCertificado() As X509Certificate2
        Dim dir = Path.Combine(Path.GetTempPath(), "smtp-sustituto-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Openssl(dir, "req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=localhost -keyout clave.pem -out cert.pem")
            Openssl(dir, "pkcs12 -export -in cert.pem -inkey clave.pem -out cert.pfx -passout pass:sustituto " &
                         "-keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1")
            Return New X509Certificate2(File.ReadAllBytes(Path.Combine(dir, "cert.pfx")), "sustituto", X509KeyStorageFlags.Exportable)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Function

    Private Shared Sub Openssl(ByVal dir As String, ByVal argumentos As String)
        Dim info As New Diagnostics.ProcessStartInfo("openssl", argumentos) With {
            .WorkingDirectory = dir, .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using p = Diagnostics.Process.Start(info)
            Dim salida = p.StandardOutput.ReadToEndAsync()
            Dim errores = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("openssl " & argumentos & " falló: " & errores)
        End Using
    End Sub

    Private Sub Aceptar()
        Dim oyente = escucha
        Do
            Dim cliente As TcpClient
            Try
                cliente = oyente.AcceptTcpClient()
            Catch ex As Exception
                Exit Do ' Detener cerró el oyente.
            End Try
            Dim hilo As New Thread(Sub() Atender(cliente)) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    Private Sub Atender(ByVal cliente As TcpClient)
        Dim flujo As Stream = cliente.GetStream()
        Try
            Sesion(flujo)
        Catch ex As Exception
            ' El cliente cortó la conexión o falló el TLS: un mensaje a medias no se guarda.
        Finally
            flujo.Dispose()
            cliente.Close()
        End Try
    End Sub

    Private Sub Sesion(ByRef flujo As Stream)
        Dim tls = False, autenticado = False
        Dim remitente As String = Nothing
        Dim destinatarios As New List(Of String)
        Responder(flujo, "220 localhost ESMTP sustituto de pruebas")
        Do
            Dim linea = LeerTexto(flujo)
            If linea Is Nothing Then Exit Do
            Dim partes = linea.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim comando = If(partes.Length = 0, "", partes(0).ToUpperInvariant())
            Select Case comando
                Case "EHLO"
                    remitente = Nothing : destinatarios.Clear()
                    If tls Then
                        Responder(flujo, "250-localhost", "250-AUTH LOGIN PLAIN", "250 8BITMIME")
                    Else
                        Responder(flujo, "250-localhost", "250-STARTTLS", "250 8BITMIME")
                    End If
                Case "HELO"
                    remitente = Nothing : destinatarios.Clear()
                    Responder(flujo, "250 localhost")
                Case "STARTTLS"
                    If tls Then
                        Responder(flujo, "503 5.5.1 TLS ya activo")
                    Else
                        Responder(flujo, "220 2.0.0 Listo para TLS")
                        Dim ssl As New SslStream(flujo, False)
                        ssl.AuthenticateAsServer(Certificado, False, SslProtocols.Tls Or SslProtocols.Tls11 Or SslProtocols.Tls12, False)
                        flujo = ssl
                        tls = True : autenticado = False : remitente = Nothing : destinatarios.Clear()
                    End If
                Case "AUTH"
                    If Not tls Then
                        Responder(flujo, "530 5.7.0 Primero STARTTLS")
                    ElseIf autenticado Then
                        Responder(flujo, "503 5.5.1 Ya autenticado")
                    Else
                        autenticado = Autenticar(flujo, partes)
                        Responder(flujo, If(autenticado, "235 2.7.0 Autenticado", "535 5.7.8 Credenciales no válidas"))
                    End If
                Case "MAIL"
                    If Not autenticado Then
                        Responder(flujo, "530 5.7.0 Se requiere autenticación")
                    Else
                        remitente = Direccion(linea, "FROM:")
                        destinatarios.Clear()
                        Responder(flujo, If(remitente Is Nothing, "501 5.5.4 Falta FROM:<dirección>", "250 2.1.0 Remitente aceptado"))
                    End If
                Case "RCPT"
                    Dim destinatario = Direccion(linea, "TO:")
                    If remitente Is Nothing Then
                        Responder(flujo, "503 5.5.1 Primero MAIL FROM")
                    ElseIf String.IsNullOrEmpty(destinatario) Then
                        Responder(flujo, "501 5.5.4 Falta TO:<dirección>")
                    Else
                        destinatarios.Add(destinatario)
                        Responder(flujo, "250 2.1.5 Destinatario aceptado")
                    End If
                Case "DATA"
                    If destinatarios.Count = 0 Then
                        Responder(flujo, "503 5.5.1 Primero RCPT TO")
                    Else
                        Responder(flujo, "354 Termine con <CRLF>.<CRLF>")
                        Guardar(LeerDatos(flujo), remitente, destinatarios)
                        remitente = Nothing : destinatarios.Clear()
                        Responder(flujo, "250 2.0.0 Mensaje guardado")
                    End If
                Case "RSET"
                    remitente = Nothing : destinatarios.Clear()
                    Responder(flujo, "250 2.0.0 Listo")
                Case "NOOP"
                    Responder(flujo, "250 2.0.0 Listo")
                Case "QUIT"
                    Responder(flujo, "221 2.0.0 Adiós")
                    Exit Do
                Case Else
                    Responder(flujo, "502 5.5.2 Comando no reconocido")
            End Select
        Loop
    End Sub

    ' AUTH PLAIN [respuesta] y AUTH LOGIN [usuario]: la respuesta que no viene en la línea se pide con 334.
    Private Function Autenticar(ByVal flujo As Stream, ByVal partes As String()) As Boolean
        Dim mecanismo = If(partes.Length > 1, partes(1).ToUpperInvariant(), "")
        Try
            If mecanismo = "PLAIN" Then
                Dim respuesta = If(partes.Length > 2, partes(2), Pedir(flujo, ""))
                Dim campos = Base64(respuesta).Split(ChrW(0))
                Return campos.Length = 3 AndAlso campos(1) <> "" AndAlso campos(2) <> ""
            ElseIf mecanismo = "LOGIN" Then
                Dim usuario = Base64(If(partes.Length > 2, partes(2), Pedir(flujo, "VXNlcm5hbWU6")))
                Dim clave = Base64(Pedir(flujo, "UGFzc3dvcmQ6"))
                Return usuario <> "" AndAlso clave <> ""
            End If
        Catch ex As FormatException
        End Try
        Return False
    End Function

    Private Function Pedir(ByVal flujo As Stream, ByVal reto As String) As String
        Responder(flujo, "334 " & reto)
        Return LeerTexto(flujo)
    End Function

    Private Shared Function Base64(ByVal texto As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(texto.Trim()))
    End Function

    ' "MAIL FROM:<a@b> SIZE=10" → "a@b"; Nothing cuando falta el prefijo.
    Private Shared Function Direccion(ByVal linea As String, ByVal prefijo As String) As String
        Dim i = linea.IndexOf(prefijo, StringComparison.OrdinalIgnoreCase)
        If i < 0 Then Return Nothing
        Dim resto = linea.Substring(i + prefijo.Length).Trim()
        Dim abre = resto.IndexOf("<"c), cierra = resto.IndexOf(">"c)
        If abre >= 0 AndAlso cierra > abre Then Return resto.Substring(abre + 1, cierra - abre - 1)
        Return resto.Split(" "c)(0)
    End Function

    ' Las líneas de DATA hasta la que sólo lleva un punto; a la que empieza con punto se le quita uno.
    Private Shared Function LeerDatos(ByVal flujo As Stream) As Byte()
        Dim mensaje As New MemoryStream()
        Do
            Dim linea = LeerLinea(flujo)
            If linea Is Nothing Then Throw New IOException("La conexión se cerró dentro de DATA")
            If linea.Length = 1 AndAlso linea(0) = AscW("."c) Then Exit Do
            Dim desde = If(linea.Length > 0 AndAlso linea(0) = AscW("."c), 1, 0)
            mensaje.Write(linea, desde, linea.Length - desde)
            mensaje.Write(New Byte() {13, 10}, 0, 2)
        Loop
        Return mensaje.ToArray()
    End Function

    ' Cada mensaje, un .eml: se escribe aparte y se renombra, para que quien lea la carpeta no lo vea a medias.
    Private Sub Guardar(ByVal mensaje As Byte(), ByVal remitente As String, ByVal destinatarios As List(Of String))
        Dim sobre = "Return-Path: <" & remitente & ">" & vbCrLf &
                    "Envelope-To: " & String.Join(", ", destinatarios) & vbCrLf
        Dim nombre = Path.Combine(Carpeta, Now.ToString("yyyyMMdd-HHmmss-fff") & "-" & Interlocked.Increment(contador) & ".eml")
        Using archivo As New FileStream(nombre & ".parcial", FileMode.CreateNew)
            Dim bytes = Encoding.UTF8.GetBytes(sobre)
            archivo.Write(bytes, 0, bytes.Length)
            archivo.Write(mensaje, 0, mensaje.Length)
        End Using
        File.Move(nombre & ".parcial", nombre)
    End Sub

    Private Shared Sub Responder(ByVal flujo As Stream, ByVal ParamArray lineas As String())
        Dim bytes = Encoding.UTF8.GetBytes(String.Join(vbCrLf, lineas) & vbCrLf)
        flujo.Write(bytes, 0, bytes.Length)
        flujo.Flush()
    End Sub

    Private Shared Function LeerTexto(ByVal flujo As Stream) As String
        Dim linea = LeerLinea(flujo)
        Return If(linea Is Nothing, Nothing, Encoding.UTF8.GetString(linea))
    End Function

    ' Una línea sin su CRLF, leída byte a byte para no tomar nada que venga después (el saludo TLS tras STARTTLS);
    ' Nothing cuando la conexión se cierra.
    Private Shared Function LeerLinea(ByVal flujo As Stream) As Byte()
        Dim linea As New MemoryStream()
        Do
            Dim b = flujo.ReadByte()
            If b < 0 Then Return If(linea.Length = 0, Nothing, linea.ToArray())
            If b = 10 Then Exit Do
            linea.WriteByte(CByte(b))
        Loop
        Dim bytes = linea.ToArray()
        If bytes.Length > 0 AndAlso bytes(bytes.Length - 1) = 13 Then Array.Resize(bytes, bytes.Length - 1)
        Return bytes
    End Function
End Class
