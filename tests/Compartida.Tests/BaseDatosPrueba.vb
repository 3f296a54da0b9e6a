Imports System.Data.SqlClient

' Arranca el sustituto de SQL Server (stubs/SqlServer) en un puerto libre con una base nueva, para
' las pruebas que llegan a la base. Cada clase de pruebas que lo pide (IClassFixture) recibe la suya.
Public Class BaseDatosPrueba
    Implements IDisposable

    Private ReadOnly servidor As SqlServer.ServidorSql
    Public ReadOnly CadenaConexion As String

    Public Sub New()
        servidor = New SqlServer.ServidorSql(0, IO.Path.Combine(IO.Path.GetTempPath(), "compartida-" & Guid.NewGuid().ToString("N") & ".db"))
        servidor.Iniciar()
        CadenaConexion = "Data Source=127.0.0.1," & servidor.Puerto & ";Initial Catalog=SIAE;User ID=sa;Password=x;Persist Security Info=True"
    End Sub

    ' Conexión cerrada, como la pasa el programa que llama a los miembros _BD.
    Public Function Conexion() As SqlConnection
        Return New SqlConnection(CadenaConexion)
    End Function

    ' Pone renglones con sentencias simples enviadas por SqlClient.
    Public Sub Ejecuta(ByVal sql As String)
        Using cn As New SqlConnection(CadenaConexion), cmd As New SqlCommand(sql, cn)
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ' Primer valor de una consulta, para leer lo que escribió un miembro.
    Public Function Valor(ByVal sql As String) As Object
        Using cn As New SqlConnection(CadenaConexion), cmd As New SqlCommand(sql, cn)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        servidor.Detener()
        IO.File.Delete(servidor.RutaBaseDatos)
    End Sub
End Class
