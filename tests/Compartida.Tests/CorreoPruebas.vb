Imports System.IO
Imports System.Net
Imports System.Net.Mail

' Envia_CorreoHTML y Envia_CorreoHTMLV2 contra el sustituto SMTP (stubs/Smtp), que guarda cada mensaje como .eml.
' Cada envío lo hace un programa que llama con su propio app.config (ServidorSMTP = 127.0.0.1, PuertoSMTP = el puerto
' libre del sustituto): un AppDomain con ese archivo de configuración. En el mismo AppDomain no se puede: bajo Mono la
' configuración ya leída no cambia (AppSettings es de sólo lectura y RefreshSection no hace nada).
Public Class CorreoPruebas
    Implements IDisposable

    Private ReadOnly buzon As String = Path.Combine(Path.GetTempPath(), "correo-pruebas-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly servidor As New Smtp.ServidorSmtp(0, buzon)
    Private Shared ReadOnly png As Byte() = {137, 80, 78, 71, 13, 10, 26, 10, 1, 2, 3, 4}

    Public Sub New()
        servidor.Iniciar()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        servidor.Detener()
        Directory.Delete(buzon, True)
        File.Delete(buzon & ".config")
    End Sub

    ' El programa que llama, en su AppDomain: confía sólo en el certificado del sustituto y envía con un ForAll nuevo.
    Public Class ProgramaQueLlama
        Inherits MarshalByRefObject

        Public Function Enviar(v2 As Boolean, asunto As String, cuerpo As String, correo1 As String, correo2 As String,
                               huella As String) As Object()
            ServicePointManager.ServerCertificateValidationCallback =
                Function(s, cert, cadena, errores) cert IsNot Nothing AndAlso cert.GetCertHashString() = huella
            Dim f As New ForAll()
            Dim [error] = "sin tocar"
            Dim enviado = If(v2, f.Envia_CorreoHTMLV2(asunto, cuerpo, [error], correo1, correo2,
                                                      New LinkedResource(New MemoryStream(png), "image/png") With {.ContentId = "logo"}),
                                 f.Envia_CorreoHTML(asunto, cuerpo, [error], correo1, correo2))
            Return {enviado, [error]}
        End Function
    End Class

    ' Devuelve {enviado, error} de Envia_CorreoHTML (o V2) enviado por el programa con PuertoSMTP = puerto.
    Private Function Enviar(puerto As Integer, v2 As Boolean, asunto As String, cuerpo As String, correo1 As String, correo2 As String) As Object()
        File.WriteAllText(buzon & ".config", "<configuration><appSettings><add key='ServidorSMTP' value='127.0.0.1'/>" &
                                             "<add key='PuertoSMTP' value='" & puerto & "'/></appSettings></configuration>")
        Dim dominio = AppDomain.CreateDomain("programa", Nothing,
            New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = buzon & ".config"})
        Try
            Dim programa = CType(dominio.CreateInstanceAndUnwrap(GetType(ProgramaQueLlama).Assembly.FullName, GetType(ProgramaQueLlama).FullName), ProgramaQueLlama)
            Return programa.Enviar(v2, asunto, cuerpo, correo1, correo2, servidor.Certificado.GetCertHashString())
        Finally
            AppDomain.Unload(dominio)
        End Try
    End Function

    ' El único .eml que el sustituto escribió desde la última lectura (se borra al leerlo).
    Private Function CorreoRecibido() As String
        Dim archivos = Directory.GetFiles(buzon, "*.eml")
        Assert.Single(archivos)
        Dim texto = File.ReadAllText(archivos(0))
        File.Delete(archivos(0))
        Return texto
    End Function

    <Fact>
    Public Sub EnviaCorreoHTML_LlegaADosDestinatariosConAsuntoYCuerpoHTML()
        Dim r = Enviar(servidor.Puerto, False, "Inscripcion registrada", "<html><body><p>Su inscripcion quedo registrada.</p></body></html>",
                       "alumno1@escuela.example", "coordinacion@escuela.example")
        Assert.Equal({True, ""}, r)
        Dim eml = CorreoRecibido()
        Assert.Contains("Return-Path: <notificaciones@escuela.example>", eml)
        Assert.Contains("Envelope-To: alumno1@escuela.example, coordinacion@escuela.example" & vbCrLf, eml)
        Assert.Matches("(?m)^To: alumno1@escuela\.example, coordinacion@escuela\.example\r$", eml)
        Assert.Matches("(?m)^Subject: correo: Inscripcion registrada\r$", eml)
        Assert.Matches("(?mi)^Content-Type: text/html", eml)
        Assert.Contains("<p>Su inscripcion quedo registrada.</p>", eml)
    End Sub

    ' V2 manda el HTML en una vista alterna, con la imagen IMAGEN enlazada por su Content-ID.
    <Fact>
    Public Sub EnviaCorreoHTMLV2_LlevaLaImagenEnlazadaADosDestinatarios()
        Dim r = Enviar(servidor.Puerto, True, "Solicitud recibida", "<p>Solicitud recibida</p><img src='cid:logo'>",
                       "alumno2@escuela.example", "jefatura@escuela.example")
        Assert.Equal({True, ""}, r)
        Dim eml = CorreoRecibido()
        Assert.Contains("Envelope-To: alumno2@escuela.example, jefatura@escuela.example" & vbCrLf, eml)
        Assert.Matches("(?m)^To: alumno2@escuela\.example, jefatura@escuela\.example\r$", eml)
        Assert.Matches("(?m)^Subject: correo: Solicitud recibida\r$", eml)
        Assert.Matches("(?mi)^Content-Type: text/html", eml)
        Assert.Contains("<p>Solicitud recibida</p>", eml)
        Assert.Matches("(?mi)^Content-ID: <logo>\r$", eml)
        Assert.Contains(Convert.ToBase64String(png), eml)
    End Sub

    <Fact>
    Public Sub SegundoDestinatarioVacio_LlegaSoloAlPrimero()
        Assert.Equal({True, ""}, Enviar(servidor.Puerto, False, "Aviso", "<p>Aviso</p>", "alumno1@escuela.example", ""))
        Dim eml = CorreoRecibido()
        Assert.Contains("Envelope-To: alumno1@escuela.example" & vbCrLf, eml)
        Assert.Matches("(?m)^To: alumno1@escuela\.example\r$", eml)
        Assert.Equal({True, ""}, Enviar(servidor.Puerto, True, "Aviso", "<p>Aviso</p>", "alumno2@escuela.example", ""))
        eml = CorreoRecibido()
        Assert.Contains("Envelope-To: alumno2@escuela.example" & vbCrLf, eml)
        Assert.Matches("(?m)^To: alumno2@escuela\.example\r$", eml)
    End Sub

    ' Sin servidor que escuche en el puerto configurado, ambos devuelven False con el texto del error.
    <Fact>
    Public Sub SinServidor_DevuelveFalseConElError()
        servidor.Detener()
        For Each v2 In {False, True}
            Dim r = Enviar(servidor.Puerto, v2, "Aviso", "<p>Aviso</p>", "alumno1@escuela.example", "coordinacion@escuela.example")
            Assert.False(CBool(r(0)))
            Assert.StartsWith("Error al enviar correo" & vbCrLf, CStr(r(1)))
            Assert.True(CStr(r(1)).Length > ("Error al enviar correo" & vbCrLf).Length, CStr(r(1)))
        Next
        Assert.Empty(Directory.GetFiles(buzon, "*.eml"))
    End Sub
End Class
