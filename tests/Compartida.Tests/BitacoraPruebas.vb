Imports System.IO

' Las pruebas que escriben SIAE_log.txt en la carpeta de trabajo corren solas, para que otra no escriba en él a la vez.
<CollectionDefinition("SIAE_log.txt", DisableParallelization:=True)>
Public Class BitacoraColeccion
End Class

' Inserta_Archivo_Texto y regresaRUTAValida. regresaRUTAValida lee HKLM\Hardware\Description\System\
' CentralProcessor\0 (Identifier), que en Mono pone stubs/preparar.sh. Sin ninguna de sus carpetas de Windows, la ruta
' es "" y el registro va a SIAE_log.txt de la carpeta de trabajo, sea cual sea el archivo que se pida.
<Collection("SIAE_log.txt")>
Public Class BitacoraPruebas
    <Fact>
    Public Sub InsertaArchivoTexto_AgregaLosMensajesEnOrdenASIAELog()
        Dim f As New ForAll()
        Dim bitacora = Path.Combine(Directory.GetCurrentDirectory(), "SIAE_log.txt")
        File.Delete(bitacora)
        ' Un editor abierto (un proceso llamado notepad) sigue abierto después de escribir.
        Dim notepad = Path.Combine(Path.GetTempPath(), "notepad")
        File.Copy("/bin/sleep", notepad, True)
        Dim editor = Diagnostics.Process.Start(notepad, "60")
        Try
            Assert.Equal("", f.regresaRUTAValida())
            f.Inserta_Archivo_Texto("No Existen Materias Inscritas 015 20231234", "SIAE_log.txt")
            f.Inserta_Archivo_Texto("Falló la conexión: tiempo de espera agotado", "otro_log.txt")
            Assert.Equal({"No Existen Materias Inscritas 015 20231234", "Falló la conexión: tiempo de espera agotado"},
                         File.ReadAllLines(bitacora))
            Assert.False(File.Exists("otro_log.txt"))
            Assert.False(editor.HasExited)
            ' Con la bitácora abierta por otro, el mensaje no se escribe y la llamada vuelve.
            Using New FileStream(bitacora, FileMode.Append, FileAccess.Write, FileShare.None)
                f.Inserta_Archivo_Texto("Sin lugar", "SIAE_log.txt")
            End Using
            Assert.Equal(2, File.ReadAllLines(bitacora).Length)
        Finally
            editor.Kill()
            File.Delete(bitacora)
        End Try
    End Sub
End Class
