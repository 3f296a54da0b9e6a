' Ejemplo de un programa de inscripción que usa Compartida: se conecta por su puerto al sustituto de SQL Server
' (stubs/SqlServer, ya arrancado; ver correr.sh), carga los datos de un alumno y arma sus listas de materias
' pre-inscritas e inscritas, y las imprime. Uso: mono Ejemplo.exe PUERTO [CLAVE_UNICA]
Imports System.Data.SqlClient

Module Ejemplo
    Sub Main(args As String())
        ' With no arguments the program uses port 14330 and student key 250001, so it can run with
        ' just the executable.
        Dim puerto = If(args.Length > 0, args(0), "14330")
        Dim clave = If(args.Length > 1, args(1), "250001")
        ' SqlClient reads "host,port" in Data Source, so the port from the command line goes after
        ' the comma.
        Dim cadena = "Data Source=127.0.0.1," & puerto & ";Initial Catalog=SIAE;User ID=sa;Password=x;Persist Security Info=True"
        Dim f As New ForAll()
        ' Cerrada: cada miembro _BD la abre y la cierra.
        Dim cn As New SqlConnection(cadena)

        ' Datos del alumno con sólo su clave: la carrera y el plan salen de la base.
        Dim kardex As DataSet = Nothing, datos As DataSet = Nothing
        ' Only the key is known here, so the career and plan go in empty with generation 1900.
        ' kardex and datos come back filled through their arguments. The returned table lists the
        ' subjects that have a workshop requirement.
        Dim talleres = f.Carga_Datasets_Varios(clave, "", "", kardex, datos, 1900, cn)
        ' When datos stays Nothing there is no student, and the program ends with exit code 1
        ' before anything reads its tables.
        If datos Is Nothing Then
            Console.WriteLine("No se encontraron datos del alumno " & clave & ".")
            Environment.Exit(1)
        End If
        Dim cicloIns = "", periodoIns = "", plan As Short = 0, generacion As Short = 1900, portal = False, ingreso = 0, facultad = "", ancho = 0, area As Short = 0
        ' This call fills the variables declared above through their arguments, including the
        ' inscription cycle and period. The generation starts at 1900, the same value passed
        ' earlier.
        f.Regresa_Variables_Faltantes_Alumno(cicloIns, periodoIns, plan, generacion, portal, ingreso, facultad, ancho, datos, "", "", area, "2024-2025", "S1")
        ' Rows(0) of each table is read without a check, so an empty career or plan table throws
        ' here.
        Dim carrera = CStr(datos.Tables(ForAll.DS_ALUMNO.CARRERA).Rows(0)("clave_carrera"))
        Dim ultimoPlan = CShort(datos.Tables(ForAll.DS_ALUMNO.PLANESXCARRERA).Rows(0)("clave_plan_estudios"))
        Dim planMaterias = datos.Tables(ForAll.DS_ALUMNO.MAT_PLAN)
        Console.WriteLine("Alumno " & clave & ": carrera " & carrera & ", plan " & plan & " (último " & ultimoPlan & "), generación " & generacion &
                          ", facultad " & facultad & ", inscribe en " & cicloIns & " " & periodoIns)

        ' The full subject list is loaded once and reused by every Busca_Nombre_Materia2 lookup
        ' below.
        Dim materias = f.Regresa_lMateriasTODAS(cn, Nothing)
        Console.WriteLine("Kardex:")
        For Each r As DataRow In kardex.Tables(0).Rows
            Console.WriteLine("  " & r("clave_materia") & " " & f.Busca_Nombre_Materia2(r("clave_materia"), materias) & ": " & r("estado_materia") & " " & r("calificacion") &
                              " (" & r("clave_ciclo_escolar") & " " & r("periodo") & ")")
        Next
        ' A Nothing table counts as zero.
        Console.WriteLine("Materias con requisito de taller: " & If(talleres Is Nothing, 0, talleres.Rows.Count))

        ' Listas del alumno para el ciclo en que inscribe.
        Dim ciclo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(cadena).Crear(cicloIns, periodoIns)
        ' The plan is passed as text here, unlike the Short used in the other calls.
        Dim revalidadas = f.Regresa_lMateriasREVALIDADAS(cn, carrera, CStr(plan), area, Nothing)
        Dim electivas = f.Regresa_lMateriasELECTIVASXOPCION(cn, carrera, plan)
        ' The same encontradas list and [error] string are passed to both the pre-enrolled and the
        ' enrolled call.
        Dim encontradas As New ArrayList, [error] = "", autorizadas As Short = 0, dsPre As DataSet = Nothing
        ' The same ciclo object is passed in both cycle positions.
        Dim pre = f.Regresa_lMateriasPRE_INSCRITAS(cn, carrera, plan, ForAll.APLICACION.Win_Inscrip, ciclo, ciclo, generacion, clave, ultimoPlan, kardex, electivas,
                                                   planMaterias, encontradas, [error], revalidadas, ForAll.PROCESO_REALIZAR.INSCRIBIR, Nothing, autorizadas, materias, True, dsPre)
        Console.WriteLine("Pre-inscritas:" & If([error] <> "", " " & [error], ""))
        If pre IsNot Nothing Then
            For Each p As ForAll.MAT_PRE_INSCRITAA In pre
                ' An Autorizada value of exactly 1 adds the "autorizada" mark.
                Console.WriteLine("  " & p.ClaveMateria & " " & f.Busca_Nombre_Materia2(p.ClaveMateria, materias) & " -> plan " & p.ClaveMateriaPlan & " " &
                                  f.Busca_Nombre_Materia2(p.ClaveMateriaPlan, materias) & ", nivel " & p.Nivel & ", " & p.ModalidadPreinscripcion.ToString() &
                                  ", oportunidad " & p.NumOportunidad & If(p.Autorizada = 1, ", autorizada", ""))
            Next
        End If

        Dim inscritasPre As ArrayList = Nothing, solicitudes As ArrayList = Nothing
        Dim inscritas = f.Regresa_lMateriasINSCRITAS(cn, carrera, plan, ciclo, ciclo, generacion, clave, ultimoPlan, kardex, electivas, planMaterias, encontradas, [error],
                                                     revalidadas, ForAll.PROCESO_REALIZAR.INSCRIBIR, inscritasPre, Nothing, solicitudes, False)
        Console.WriteLine("Inscritas:" & If([error] <> "", " " & [error], ""))
        If inscritas IsNot Nothing Then
            For Each m As ForAll.MAT_INSCRITAA In inscritas
                Console.WriteLine("  " & m.RegresaMateriaRevalidada & " " & f.Busca_Nombre_Materia2(m.RegresaMateriaRevalidada, materias) & " -> plan " & m.RegresaMateriaPlanEstudio &
                                  ", grupo " & m.Regresa_Clave_Grupo & ", " & m.Regresa_Edo_Inscripcion.ToString())
            Next
        End If
        ' With no list the line says "ninguna". Otherwise each request shows its subject key,
        ' followed by the key being taken in parentheses.
        Console.WriteLine("Solicitudes de alta: " & If(solicitudes Is Nothing, "ninguna",
                          String.Join(", ", solicitudes.Cast(Of ForAll.MAT_SOL_ALTAS)().Select(Function(s) s.clave_materia & " (cursando " & s.clave_materia_revalidada1 & ")"))))
    End Sub
End Module
