' J9: una materia contra los planes de estudio de la carrera (PlanesEstudios, cortes de niveles y bibliotecas hermanas).
Public Class PlanesEstudioPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ' Carrera 101: planes 2006 y 2023 (semestrales, niveles 1-10); 102: plan anual. El 2006 usa el corte "3, 6, 9".
        If CInt(bd.Valor("select count(*) from PlanesEstudios")) = 0 Then bd.Ejecuta(
            "insert into PlanesEstudios values ('101', 2006, '1-10', 'S', 'Plan 2006'), ('101', 2023, '1-10', 'S', 'Plan 2023'), ('102', 2010, '2-6', 'A', 'Anual');" &
            "insert into MateriasxPlanEstudios (clave_carrera, clave_plan_estudios, clave_materia, nivel) values ('101', 2006, 501, 2), ('101', 2006, 502, 5), ('101', 2006, 503, 9);" &
            "insert into NivelesCorte values (1, '3, 6, 9', 'Tres cortes'), (2, '4', 'Uno');" &
            "insert into PlanesCarrerasxCorte values ('101', 2006, 1), ('102', 2010, 2);" &
            "insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, nivel) values (1001, '101', 2023, 2022, 4)")
    End Sub

    Friend Shared Function Tabla(cadena As String, sql As String) As DataTable
        Dim dt As New DataTable()
        Using da As New SqlClient.SqlDataAdapter(sql, cadena)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Private Function Ciclo(c As String, p As String) As Calcular_Ciclo_Periodo.CicloEscolar
        Return New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear(c, p)
    End Function

    ' Existira_Materia_Vs_PlanEstudios4 con los planes de la carrera leídos de la base.
    Private Function Valida(f As ForAll, carrera As String, plan As Short, clave As String, nivel As Short, ByRef mensaje As String, ByRef lplanes As ArrayList,
                            Optional grado As Char = "L"c, Optional periodo As Char = "S"c, Optional opcion As ForAll.OPCION_PREINSCRIPCION = ForAll.OPCION_PREINSCRIPCION.NORMAL) As ForAll.VALIDA_NIVEL_PLAN_ESTUDIO
        Dim planes = Tabla(bd.CadenaConexion, "select * from PlanesEstudios where clave_carrera = '" & carrera & "'")
        Dim ingles = NivelesPruebas.Tabla({"clave_materia"}, {"900"})
        Dim ultimo As Short = 0, mostrar As Boolean, abrira As Boolean
        mensaje = ""
        Return f.Existira_Materia_Vs_PlanEstudios4(grado, carrera, Ciclo("2024-2025", "S1"), periodo, plan, ultimo, clave, mensaje, mostrar, 0, Nothing, planes, ingles, lplanes, abrira, nivel, bd.CadenaConexion, opcion)
    End Function

    <Fact>
    Public Sub MateriasDelAlumno_ContraLosPlanesDeSuCarrera()
        Dim f As New ForAll(), cn = bd.Conexion(), ciclo = Me.Ciclo("2024-2025", "S1")
        Dim carreras = Tabla(bd.CadenaConexion, "select clave_plan_estudios from PlanesEstudios where clave_carrera = '101' order by clave_plan_estudios desc")
        Dim planes = Tabla(bd.CadenaConexion, "select * from PlanesEstudios where clave_carrera = '101'")
        Dim bandera As Boolean = True, err = "", nivelGen As Short
        ' Alumno 1001 del plan 2006 (generación 2022): el último plan de la carrera es 2023.
        Assert.Equal(2023, f.Busca_Ultimo_PlanEstudioxCarrera("1001", carreras, "2006", ciclo, "L", bandera, planes, "101", Nothing, "S"c, 2022, "001", cn, err, 0, 0, nivelGen, 0))
        Assert.False(bandera)
        Assert.Equal({5S, 1S}, {nivelGen, f.Valida_Nivel_Materias_Ultimo_Plan_vs_Plan_Alumno(ciclo, "2023", "101", "001", 2006, nivelGen, 2022, "1001", bd.CadenaConexion, 0)})
        ' Cada materia de su plan: el 2006 ya solo abre de 3 a 10.
        Dim resultados As New List(Of String), mensaje = "", lplanes As ArrayList = Nothing
        For Each m As DataRow In Tabla(bd.CadenaConexion, "select clave_materia, nivel from MateriasxPlanEstudios where clave_plan_estudios = 2006 order by clave_materia").Rows
            resultados.Add(m("clave_materia") & ":" & Valida(f, "101", 2006, CStr(m("clave_materia")), CShort(m("nivel")), mensaje, lplanes).ToString())
            Assert.Equal("", mensaje)
        Next
        Assert.Equal({"501:SIGUE_REVALIDACIONES", "502:ES_VALIDO", "503:ES_VALIDO"}, resultados)
        ' El nivel que lleva (5) no es de corte; el 6 cierra en el 9.
        Dim corte As Boolean
        Assert.Equal({5S, 9S}, {f.Regresa_Nivel_Ultimo_Corte(5, "101", 2006, corte, cn), f.Regresa_Nivel_Ultimo_Corte(6, "101", 2006, corte, cn)})
        Assert.True(corte)
    End Sub

    <Fact>
    Public Sub RangosDeNivelesDeCadaPlan_YSusRamas()
        Dim f As New ForAll(), mensaje = "", lplanes As ArrayList = Nothing
        ' En 2024-2025 S1 el plan 2023 (el último) ha abierto 3 niveles; el 2006 ya no ofrece los dos primeros.
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.ES_VALIDO, Valida(f, "101", 2023, "601", 3, mensaje, lplanes))
        Dim p = lplanes.Cast(Of Calcular_NivelPlanEstudios.calcular.Struct_Planes)().OrderBy(Function(x) x.plan).ToList()
        Assert.Equal({"2006:3-10:False", "2023:1-3:True"}, p.Select(Function(x) x.plan & ":" & x.rango_niveles.X & "-" & x.rango_niveles.Y & ":" & x.ultimo_plan))
        ' Último plan: arriba de lo abierto no es válido, salvo el inglés.
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.NO_VALIDO, Valida(f, "101", 2023, "602", 4, mensaje, lplanes))
        Assert.Equal(ForAll.AVISO_NO_ABRIRA_PLAN, mensaje)
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.ES_VALIDO, Valida(f, "101", 2023, "900", 4, mensaje, lplanes))
        ' Plan anterior: debajo del rango sigue a revalidaciones salvo por clave del plan; encima es válido con aviso.
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.ES_VALIDO, Valida(f, "101", 2006, "501", 2, mensaje, lplanes, opcion:=ForAll.OPCION_PREINSCRIPCION.CLAVE_PLAN))
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.ES_VALIDO, Valida(f, "101", 2006, "504", 11, mensaje, lplanes))
        Assert.Equal(ForAll.AVISO_NO_ABRIRA_PLAN, mensaje)
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.SIGUE_REVALIDACIONES, Valida(f, "101", 2023, "602", 4, mensaje, lplanes, opcion:=ForAll.OPCION_PREINSCRIPCION.REVALIDACION))
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.NO_VALIDO, Valida(f, "101", 2023, "601", 1, mensaje, lplanes, grado:="X"c))
        Assert.Equal("El Grado del Alumno, no esta validado", mensaje)
        ' Plan anual (niveles 2-6, desde 2010 lleva 15 años: todo abierto): el nivel semestral 7 pasa a anual 4, el 13 a 7.
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.ES_VALIDO, Valida(f, "102", 2010, "701", 7, mensaje, lplanes))
        Assert.Equal({"2010:2-6:True"}, lplanes.Cast(Of Calcular_NivelPlanEstudios.calcular.Struct_Planes)().Select(Function(x) x.plan & ":" & x.rango_niveles.X & "-" & x.rango_niveles.Y & ":" & x.ultimo_plan))
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.NO_VALIDO, Valida(f, "102", 2010, "701", 13, mensaje, lplanes))
        ' Carrera sin planes: sigue a revalidaciones sin revisar el nivel.
        Assert.Equal(ForAll.VALIDA_NIVEL_PLAN_ESTUDIO.SIGUE_REVALIDACIONES, Valida(f, "999", 2006, "501", 30, mensaje, lplanes))
    End Sub

    <Fact>
    Public Sub UltimoPlan_SegunElCicloYErrores()
        Dim f As New ForAll(), cn = bd.Conexion(), err = "", bandera As Boolean, n As Short
        Dim carreras = Tabla(bd.CadenaConexion, "select clave_plan_estudios from PlanesEstudios where clave_carrera = '101' order by clave_plan_estudios desc")
        Dim planes = Tabla(bd.CadenaConexion, "select * from PlanesEstudios where clave_carrera = '101'")
        Dim busca = Function(plan As String, c As String, grado As String, dt As DataTable, con As SqlClient.SqlConnection) As Integer
                        bandera = False : err = ""
                        Return f.Busca_Ultimo_PlanEstudioxCarrera("1002", dt, plan, Ciclo(c, "S1"), grado, bandera, planes, "101", Nothing, "S"c, 2022, "001", con, err, 0, 0, n, 0)
                    End Function
        ' El alumno ya es del último plan.
        Assert.Equal(2023, busca("2023", "2024-2025", "L", carreras, cn))
        Assert.True(bandera)
        ' Un ciclo anterior al plan 2023 toma el plan más nuevo hasta su año (PlanesEstudios), aquí el del alumno.
        Assert.Equal(2006, busca("2006", "2022-2023", "L", carreras, cn))
        Assert.True(bandera)
        Assert.Equal(0, busca("2006", "2001-2002", "L", carreras, cn))
        Assert.Equal("", err)
        ' Grado no válido, sin planes, y la consulta que falla (conexión ya abierta).
        Assert.Equal(-1, busca("2006", "2024-2025", "Z", carreras, cn))
        Assert.Equal("El Grado del Alumno, no esta validado", err)
        Assert.Equal(0, busca("2006", "2024-2025", "L", carreras.Clone(), cn))
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.Equal(-1, busca("2006", "2022-2023", "L", carreras, abierta))
        End Using
        Assert.Equal("Ocurrió un error al buscar el plan de estudios", err)
        ' Nivel inicial de un plan que no está en PlanesEstudios.
        Assert.Equal(1S, f.Valida_Nivel_Materias_Ultimo_Plan_vs_Plan_Alumno(Ciclo("2024-2025", "S2"), "2030", "101", "001", 2006, n, 2024, "1002", bd.CadenaConexion, 0))
        Assert.Equal(2S, n)
    End Sub

    <Fact>
    Public Sub AplicaUltimoPlan_YNivelDeCorte()
        Dim f As New ForAll(), cn = bd.Conexion(), ciclo = Me.Ciclo("2024-2025", "S1"), nivelGen As Short
        Dim carreras = Tabla(bd.CadenaConexion, "select clave_plan_estudios from PlanesEstudios where clave_carrera = '101' order by clave_plan_estudios desc")
        Dim ingles = NivelesPruebas.Tabla({"clave_materia"}, {"900"})
        Dim aplica = Function(clave As String, generacion As Short, nivel As Short) f.Valida_Aplica_Ultimo_Plan(clave, ciclo, "101", nivel, "602", carreras, ingles, "001", nivelGen, generacion, bd.CadenaConexion, 0)
        ' 1001 tiene nivel 4 en el plan 2023: debe llevar el 5; arriba de él aplica el último plan.
        Assert.Equal({False, True}, {aplica("1001", 2022, 5), aplica("1001", 2022, 6)})
        Assert.Equal(5S, nivelGen)
        Assert.False(f.Valida_Aplica_Ultimo_Plan("1001", ciclo, "101", 6, "900", carreras, ingles, "001", nivelGen, 2022, bd.CadenaConexion, 0))
        ' Sin datos en la facultad, el nivel que lleva es el de su generación (2023: nivel 3 en 2024-2025 S1).
        Assert.Equal({False, True}, {aplica("1003", 2023, 3), aplica("1003", 2023, 4)})
        Assert.Equal(3S, nivelGen)
        ' Corte: nivel sin corte o plan sin corte regresan el nivel y no marcan encontrado.
        Dim corte As Boolean
        Assert.Equal(4S, f.Regresa_Nivel_Ultimo_Corte(4, "101", 2006, corte, cn))
        Assert.Equal(7S, f.Regresa_Nivel_Ultimo_Corte(7, "101", 2023, corte, cn))
        Assert.False(corte)
        Assert.Equal(4S, f.Regresa_Nivel_Ultimo_Corte(4, "102", 2010, corte, cn))
        Assert.True(corte)
    End Sub
End Class
