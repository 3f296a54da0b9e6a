' cargar los datos de un alumno (Carga_Datasets_Varios y sus consultas) y completar sus variables.

' Un plan pequeño (Economía, planes 2006 y 2016) que usan también las pruebas de las listas del alumno.
Public Module PlanEconomiaPrueba
    ''' <summary>
    ''' The count check lets every test in the class call this on the shared BaseDatosPrueba: only
    ''' the first call inserts, and later calls find carrera ECO and return.
    ''' </summary>
    Public Sub Sembrar(bd As BaseDatosPrueba)
        If CInt(bd.Valor("select count(*) from Carreras where clave_carrera = 'ECO'")) > 0 Then Return
        ' Plan 2006 holds 1001 to 1006 and plan 2016 holds 3001 and 3002. 1003 needs 1001 and 1004
        ' with 'A', and 1005 needs 1003 with 'C'. 3001 and 3002 revalidate 1001 and 1005, and 1006
        ' has options 3003 and 3004, which are in Materias but in no plan. 1004 is the only
        ' materia with clave_area 0 and clave_departamento 0, which Es_Materia_Taller_TE treats as
        ' a taller in DbMiembrosListasPruebas.
        bd.Ejecuta("insert into Carreras (clave_carrera, nombre, clave_facultad) values ('ECO', 'ECONOMIA', '015');" &
            "insert into PlanesEstudios (clave_carrera, clave_plan_estudios, orden_niveles, periodo_lectivo, nombre) values ('ECO', 2006, '1-10', 'S', 'Plan 2006'), ('ECO', 2016, '1-10', 'S', 'Plan 2016');" &
            "insert into Materias (clave_materia, nombre, clave_habitat, numero_examenes, creditos, clave_tipo, clave_area, clave_departamento, nivel) values (1001, 'MATEMATICAS I', '015', 3, 8, 1, 1, 10, 1), (1002, 'CONTABILIDAD', '015', 3, 8, 1, 2, 11, 1)," &
            " (1003, 'MICROECONOMIA', '015', 3, 8, 1, 1, 10, 2), (1004, 'TALLER DE REDACCION', '015', 1, 4, 1, 0, 0, 1)," &
            " (1005, 'MACROECONOMIA', '015', 3, 8, 2, 1, 10, 3), (1006, 'ELECTIVA COMPLEMENTARIA I', '015', 3, 6, 4, 2, 11, 4)," &
            " (3001, 'ALGEBRA', '015', 3, 8, 1, 1, 10, 1), (3002, 'MACROECONOMIA AVANZADA', '015', 3, 8, 1, 1, 10, 3)," &
            " (3003, 'HISTORIA ECONOMICA', '015', 3, 6, 4, 2, 11, 4), (3004, 'ECONOMIA AMBIENTAL', '015', 3, 6, 4, 2, 11, 4);" &
            "insert into MateriasxPlanEstudios (clave_carrera, clave_plan_estudios, clave_materia, nivel, tipo_materia, clave_tipo, materia_comun, area_especializacion) values ('ECO', 2006, 1001, 1, 'OBLI', 1, 1, 0), ('ECO', 2006, 1002, 1, 'OBLI', 1, 0, 0)," &
            " ('ECO', 2006, 1003, 2, 'OBLI', 1, 1, 0), ('ECO', 2006, 1004, 1, 'OBLI', 3, 0, 0), ('ECO', 2006, 1005, 3, 'OPTA', 2, 0, 0)," &
            " ('ECO', 2006, 1006, 4, 'OBLI', 4, 0, 0), ('ECO', 2016, 3001, 1, 'OBLI', 1, 0, 0), ('ECO', 2016, 3002, 3, 'OBLI', 1, 0, 0);" &
            "insert into MateriasRequisito (clave_carrera, clave_plan_estudios, clave_materia, clave_materia_r, Cursada_o_Aprobada) values ('ECO', 2006, 1003, 1001, 'A'), ('ECO', 2006, 1003, 1004, 'A'), ('ECO', 2006, 1005, 1003, 'C');" &
            "insert into MateriasRevalidadas (clave_carrera, clave_plan_estudios, clave_materia, clave_plan_revalidada, clave_materia_revalidada, clave_tipo, incluyente, area_especializacion) values ('ECO', 2016, 3001, 2006, 1001, 1, 1, 0), ('ECO', 2016, 3002, 2006, 1005, 2, 0, 0);" &
            "insert into MateriasElectivasxOpcion (clave_carrera, clave_plan_estudios, clave_materia, clave_materia_opcion, nivel, clave_tipo) values ('ECO', 2006, 1006, 3003, 4, 4), ('ECO', 2006, 1006, 3004, 4, 4)")
    End Sub

    ' Un alumno de Economía 2006, generación 2022, con 1001 y 1004 aprobadas y 1002 reprobada.
    Public Sub Alumno(bd As BaseDatosPrueba, clave As Integer)
        ' Seeds the plan first, so the alumno rows always find their carrera and plan.
        Sembrar(bd)
        ' Nothing guards this insert, so a clave can go in only once per shared database; that is
        ' why each test uses its own (250001, 250002, 250003). Generacion 2022, area 0,
        ' tipo_ingreso 1 and RegistroPortalAlumos 1 are the values
        ' Regresa_Variables_Faltantes_Alumno must copy out.
        bd.Ejecuta(String.Format("insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, nivel, promedio, clave_grado, tipo_ingreso, area_especializacion, RegistroPortalAlumos) values ({0}, 'ECO', 2006, 2022, 5, 8.5, 'L', 1, 0, 1);" &
            "insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_materia_revalidada, clave_ciclo_escolar, periodo, calificacion, estado_materia, numero_oportunidad, clave_tipo_examen) values ({0}, 'ECO', 2006, 2022, 1001, null, '2022-2023', 'S1', 9, 'A', 1, 1)," &
            " ({0}, 'ECO', 2006, 2022, 1002, null, '2022-2023', 'S1', 5, 'R', 1, 1), ({0}, 'ECO', 2006, 2022, 1004, null, '2022-2023', 'S2', 8, 'A', 1, 1)", clave))
    End Sub
End Module

Public Class DatosAlumnoPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    ''' <summary>
    ''' This is shared by all tests of the class through IClassFixture, so rows seeded by one test
    ''' stay visible to the next.
    ''' </summary>
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
    End Sub

    ''' <summary>
    ''' Joins one column of every row, in row order, with commas: the kardex of 250001 gives
    ''' "1001,1002,1004", and an empty table gives an empty string.
    ''' </summary>
    Private Shared Function Claves(t As DataTable, columna As String) As String
        Return String.Join(",", t.Rows.Cast(Of DataRow)().Select(Function(r) r(columna).ToString()))
    End Function

    <Fact>
    Public Sub CargaAlumno_ConCarreraYPlan_y_CompletaSusVariables()
        PlanEconomiaPrueba.Alumno(bd, 250001)
        Dim kardex As DataSet = Nothing, datos As DataSet = Nothing
        ' Returns the taller seriación table and fills kardex and datos through ByRef arguments;
        ' 2022S matches the alumno's generacion.
        Dim taller = f.Carga_Datasets_Varios("250001", "ECO", "2006", kardex, datos, 2022S, bd.Conexion())

        Assert.Equal("1001,1002,1004", Claves(kardex.Tables(0), "clave_materia"))
        Assert.Equal("A,R,A", Claves(kardex.Tables(0), "estado_materia"))
        ' clave_tipo_examen must come back as Decimal.
        Assert.IsType(Of Decimal)(kardex.Tables(0).Rows(0)("clave_tipo_examen"))
        ' The plan's six materias come ordered by nivel: 1001, 1002 and 1004 at nivel 1, then
        ' 1003, 1005 and 1006.
        Assert.Equal("1001,1002,1004,1003,1005,1006", Claves(datos.Tables(1), "clave_materia"))
        Assert.Equal(8, datos.Tables.Count)
        ' Sólo la seriación cuyo requisito es el taller 1004.
        Assert.Equal("1004", Claves(taller, "clave_materia_r"))
        ' The other seriaciones, 1003 on 1001 and 1005 on 1003, are left out.
        Assert.Equal("1003", Claves(taller, "clave_materia"))

        ' The starting values show which outputs the call fills. Plan 2006 is given and must stay,
        ' and generacion 1900 must become 2022 from datos. Ancho -1 becomes 0 for grado L, and the
        ' empty ciclo and periodo take the passed 2024-2025 and S1.
        Dim ciclo = "", periodo = "", plan As Int16 = 2006, generacion As Int16 = 1900, portal = False, ingreso = 0, facultad = "", ancho = -1, area As Int16 = -1
        f.Regresa_Variables_Faltantes_Alumno(ciclo, periodo, plan, generacion, portal, ingreso, facultad, ancho, datos, "L", "ECO", area, "2024-2025", "S1")
        Assert.Equal(2006S, plan)
        Assert.Equal(2022S, generacion)
        Assert.True(portal)
        Assert.Equal(1, ingreso)
        Assert.Equal("015", facultad)
        ' Regresa_Facultad reads the same 015 from datos.
        Assert.Equal("015", f.Regresa_Facultad(datos))
        Assert.Equal(0, ancho)
        Assert.Equal(0S, area)
        Assert.Equal("2024-2025", ciclo)
        Assert.Equal("S1", periodo)
    End Sub

    ' Sin carrera ni plan se consulta por el alumno solo: sus datos, su kardex y sus talleres salen de su plan.
    <Fact>
    Public Sub CargaAlumno_SinCarreraNiPlan_TomaLosDelAlumno()
        PlanEconomiaPrueba.Alumno(bd, 250002)
        Dim kardex As DataSet = Nothing, datos As DataSet = Nothing
        ' Empty carrera and plan with 1900S make the load start from the alumno's own row.
        Dim taller = f.Carga_Datasets_Varios("250002", "", "", kardex, datos, 1900S, bd.Conexion())

        Assert.Equal("ECO", datos.Tables(0).Rows(0)("clave_carrera"))
        Assert.Equal("1001,1002,1004", Claves(kardex.Tables(0), "clave_materia"))
        Assert.Equal("1004", Claves(taller, "clave_materia_r"))

        ' Plan 0 (no dado) se toma de los datos del alumno; un plan dado se queda.
        Dim ciclo = "2023-2024", periodo = "S2", plan As Int16 = 0, generacion As Int16 = 2022, portal = False, ingreso = 0, facultad = "", ancho = 0, area As Int16 = 0
        ' Grado M gives ancho 50, and a non-empty ciclo (2023-2024) is kept over the passed
        ' 2024-2025.
        f.Regresa_Variables_Faltantes_Alumno(ciclo, periodo, plan, generacion, portal, ingreso, facultad, ancho, datos, "M", "", area, "2024-2025", "S1")
        Assert.Equal(2006S, plan)
        Assert.Equal(50, ancho)
        Assert.Equal("2023-2024", ciclo)
        plan = 2016
        f.Regresa_Variables_Faltantes_Alumno(ciclo, periodo, plan, generacion, portal, ingreso, facultad, ancho, datos, "M", "", area, "2024-2025", "S1")
        Assert.Equal(2016S, plan)
    End Sub

    ' Alumno desconocido: sin datos (Nothing) y kardex vacío; una consulta que falla da Nothing y el error, y la
    ' conexión queda cerrada para la siguiente llamada.
    <Fact>
    Public Sub CargaAlumno_Vacio_y_ConsultaFallida()
        ' Seeds only the plan; alumno 999999 has no rows anywhere.
        PlanEconomiaPrueba.Sembrar(bd)
        Dim cn = bd.Conexion()
        Dim kardex As DataSet = Nothing, datos As DataSet = Nothing
        ' One connection object serves the whole test, including the calls after the failures
        ' below.
        Dim taller = f.Carga_Datasets_Varios("999999", "ECO", "2006", kardex, datos, 2022S, cn)
        ' With carrera and plan given, the kardex still holds one table with zero rows.
        Assert.Null(datos)
        Assert.Equal(0, kardex.Tables(0).Rows.Count)
        Assert.NotNull(taller)
        Assert.Null(f.Carga_Datasets_Varios("999999", "", "", kardex, datos, 1900S, cn))
        Assert.Null(datos)
        Assert.Null(f.Consulta_PlanEstudiosxClaveAlumno_BD("999999", cn, "", 0, 1900))
        ' Plan 2016 has no MateriasRequisito rows, so the taller query gives Nothing.
        Assert.Null(f.Consulta_Materias_Requisito_Taller_BD("250001", cn, "ECO", "2016"))

        PlanEconomiaPrueba.Alumno(bd, 250003)
        ' Renaming the two tables makes the queries below fail. The Finally restores the names so
        ' that the last assertion, and later tests sharing the database, see them.
        bd.Ejecuta("alter table kardex rename to kardex_fuera; alter table AlumnosDatosFacultad rename to adf_fuera")
        Try
            Dim [error] = ""
            ' The error text names the table that is missing.
            Assert.Null(f.Consulta_PlanEstudiosxCarreraxPlanxClaveAlumno_BD("250003", cn, "ECO", 2006, 2022, [error]))
            Assert.Contains("AlumnosDatosFacultad", [error])
            Assert.Null(f.Consulta_MateriasxKardexCarreraxPlan_BD("250003", cn, "ECO", "2006", 2022))
            ' On failure this query returns a DataSet with no tables rather than Nothing.
            Assert.Equal(0, f.Consulta_MateriasxKardex_BD("250003", cn, "ECO", "2006", 2022).Tables.Count)
            Assert.Null(f.Consulta_PlanEstudiosxClaveAlumno_BD("250003", cn, "ECO", 2006, 2022))
            ' After the failed queries the connection is left Closed.
            Assert.Equal(ConnectionState.Closed, cn.State)
        Finally
            bd.Ejecuta("alter table kardex_fuera rename to kardex; alter table adf_fuera rename to AlumnosDatosFacultad")
        End Try
        ' Once the tables are restored, the same connection serves again: 250003 has three kardex
        ' rows.
        Assert.Equal(3, f.Consulta_MateriasxKardex_BD("250003", cn, "ECO", "2006", 2022).Tables(0).Rows.Count)
    End Sub
End Class
