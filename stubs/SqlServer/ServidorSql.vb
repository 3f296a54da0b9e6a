' Sustituto (stand-in) de SQL Server para pruebas: habla TDS en 127.0.0.1 y ejecuta el SQL en SQLite
' para que el código de la biblioteca pueda correr. No es SQL Server.
' Junto al ensamblado: esquema.sql (se ejecuta al crear una base nueva) y procedimientos/NOMBRE.sql
' (un procedimiento almacenado por archivo; el nombre se busca sin distinguir mayúsculas).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Public Class ServidorSql
    Private escucha As TcpListener
    Private ReadOnly clientes As New List(Of TcpClient)
    Private _puerto As Integer

    ''' <summary>puerto 0: se elige uno libre al iniciar (ver Puerto).</summary>
    Public Sub New(puerto As Integer, rutaBaseDatos As String)
        _puerto = puerto
        Me.RutaBaseDatos = Path.GetFullPath(rutaBaseDatos)
    End Sub

    ''' <summary>El puerto en que escucha (el elegido, si se pidió 0).</summary>
    Public ReadOnly Property Puerto As Integer
        Get
            Return _puerto
        End Get
    End Property

    Public ReadOnly Property RutaBaseDatos As String

    ''' <summary>Carpeta del ensamblado, donde están esquema.sql y procedimientos/.</summary>
    Public Shared ReadOnly Property Carpeta As String = Path.GetDirectoryName(New Uri(GetType(ServidorSql).Assembly.CodeBase).LocalPath)

    ''' <summary>Crea la base (con esquema.sql) si no existe y empieza a escuchar en 127.0.0.1.</summary>
    Public Sub Iniciar()
        If Not File.Exists(RutaBaseDatos) Then
            Directory.CreateDirectory(Path.GetDirectoryName(RutaBaseDatos))
            Try
                Using ejecutor As New EjecutorSql(RutaBaseDatos)
                    For Each s In EjecutorSql.Dividir(File.ReadAllText(Path.Combine(Carpeta, "esquema.sql")))
                        ejecutor.Ejecutar(s, Nothing)
                    Next
                End Using
            Catch
                File.Delete(RutaBaseDatos)
                Throw
            End Try
        End If
        escucha = New TcpListener(IPAddress.Loopback, _puerto)
        escucha.Start()
        _puerto = CType(escucha.LocalEndpoint, IPEndPoint).Port
        Dim hilo As New Thread(AddressOf Aceptar) With {.IsBackground = True}
        hilo.Start()
    End Sub

    ''' <summary>Deja de escuchar y cierra las conexiones abiertas.</summary>
    Public Sub Detener()
        If escucha IsNot Nothing Then escucha.Stop()
        SyncLock clientes
            For Each c In clientes : c.Close() : Next
            clientes.Clear()
        End SyncLock
    End Sub

    Private Sub Aceptar()
        Dim propia = escucha
        Do
            Dim cliente As TcpClient
            Try
                cliente = propia.AcceptTcpClient()
            Catch
                Return
            End Try
            SyncLock clientes : clientes.Add(cliente) : End SyncLock
            Dim hilo As New Thread(AddressOf New Conexion(Me, cliente).Atender) With {.IsBackground = True}
            hilo.Start()
        Loop
    End Sub

    Friend Sub Quitar(cliente As TcpClient)
        SyncLock clientes : clientes.Remove(cliente) : End SyncLock
    End Sub

    ''' <summary>Ruta de procedimientos/NOMBRE.sql (sin esquema ni corchetes, sin distinguir mayúsculas).</summary>
    Friend Function RutaProcedimiento(nombre As String) As String
        Dim corto = nombre.Split("."c).Last().Trim("["c, "]"c)
        Dim carpetaProc = Path.Combine(Carpeta, "procedimientos")
        Dim ruta As String = Nothing
        If Directory.Exists(carpetaProc) Then
            ruta = Directory.GetFiles(carpetaProc, "*.sql", SearchOption.AllDirectories).FirstOrDefault(
                Function(f) Path.GetFileNameWithoutExtension(f).Equals(corto, StringComparison.OrdinalIgnoreCase))
        End If
        If ruta Is Nothing Then Throw New FileNotFoundException("No se encontró el procedimiento almacenado '" & nombre & "' (procedimientos/" & corto & ".sql).")
        Return ruta
    End Function
End Class

''' <summary>mono SqlServer.exe PUERTO ARCHIVO_BASE_DATOS: inicia el sustituto y queda esperando.</summary>
Module Programa
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Uso: mono SqlServer.exe <puerto> <archivo de base de datos SQLite>")
            Environment.Exit(2)
        End If
        Dim servidor As New ServidorSql(CInt(args(0)), args(1))
        servidor.Iniciar()
        Console.WriteLine("ServidorSql (sustituto de SQL Server sobre SQLite) escuchando en 127.0.0.1:" & servidor.Puerto)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
