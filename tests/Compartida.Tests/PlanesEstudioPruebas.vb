' una materia contra los planes de estudio de la carrera (PlanesEstudios, cortes de niveles y bibliotecas hermanas).
Public Class PlanesEstudioPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    Private lplanes As ArrayList

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ' Carrera 101: planes 2006 y 2023 (semestrales, niveles 1-10); 102: plan anual. El 2006 usa el corte "3, 6, 9".
        If CInt(bd.Valor("select count(*) from PlanesEstudios")) = 0 Then bd.Ejecuta(
            "insert into PlanesEstudios values ('101', 2006, '1-10', 'S', 'Plan 2006'), ('101', 2023, '1-10', 'S', 'Plan 2023'), ('102', 2010, '2-6', 'A', 'Anual');" &
            "insert into MateriasxPlanEstudios (clave_carrera, clave_plan_estudios, clave_materia, nivel) values ('101', 2006, 501, 2), ('101', 2006, 502, 5), ('101', 2006, 503, 9);" &
            "insert into NivelesCorte values (1, '3, 6, 9', 'Tres'), (2, '4', 'Uno'), (3, '4, 7, 10', 'Diez'); insert into PlanesCarrerasxCorte values ('101', 2006, 1), ('102', 2010, 2), ('103', 2010, 3);" &
            "insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, nivel) values (1001, '101', 2023, 2022, 4)")
    End Sub

    Private Function Tabla(sql As String) As DataTable
        Dim dt As New DataTable()
        Using da As New SqlClient.SqlDataAdapter(sql, bd.CadenaConexion)
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Private Function Ciclo(c As String, Optional p As String = "S1") As Calcular_Ciclo_Periodo.CicloEscolar
        Return New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear(c, p)
    End Function

    ' Existira_Materia_Vs_PlanEstudios4 con los planes de la carrera leídos de la base (900 es inglés): "RESULTADO:mensaje".
    Private Function Valida(carrera As String, plan As Short, clave As String, nivel As Short, Optional grado As Char = "L"c,
                            Optional opcion As ForAll.OPCION_PREINSCRIPCION = ForAll.OPCION_PREINSCRIPCION.NORMAL) As String
        Dim ultimo As Short = 0, mostrar As Boolean, abrira As Boolean, mensaje = ""
        Dim r = f.Existira_Materia_Vs_PlanEstudios4(grado, carrera, Ciclo("2024-2025"), "S"c, plan, ultimo, clave, mensaje, mostrar, 0, Nothing, Tabla("select * from PlanesEstudios where clave_carrera = '" & carrera & "'"),
                                                    NivelesPruebas.Tabla({"clave_materia"}, {"900"}), lplanes, abrira, nivel, bd.CadenaConexion, opcion)
        Return r.ToString() & ":" & If(mensaje = ForAll.AVISO_NO_ABRIRA_PLAN, "AVISO", mensaje)
    End Function

    Private Function Rangos() As String
        Return String.Join(" ", lplanes.Cast(Of Calcular_NivelPlanEstudios.calcular.Struct_Planes)().OrderBy(Function(x) x.plan).Select(Function(x) x.plan & ":" & x.rango_niveles.X & "-" & x.rango_niveles.Y & ":" & x.ultimo_plan))
    End Function

    <Fact>
    Public Sub MateriasDelAlumno_ContraLosPlanesDeSuCarrera()
        Dim cn = bd.Conexion(), bandera As Boolean = True, err = "", nivelGen As Short
        Dim carreras = Tabla("select clave_plan_estudios from PlanesEstudios where clave_carrera = '101' order by clave_plan_estudios desc")
        ' Alumno 1001 del plan 2006 (generación 2022): el último plan de la carrera es 2023.
        Assert.Equal(2023, f.Busca_Ultimo_PlanEstudioxCarrera("1001", carreras, "2006", Ciclo("2024-2025"), "L", bandera, Tabla("select * from PlanesEstudios"), "101", Nothing, "S"c, 2022, "001", cn, err, 0, 0, nivelGen, 0))
        Assert.Equal({"False", "5"}, {CStr(bandera), CStr(nivelGen)})
        ' Cada materia de su plan: el 2006 ya solo abre de 3 a 10.
        Dim materias = Tabla("select clave_materia, nivel from MateriasxPlanEstudios where clave_plan_estudios = 2006 order by clave_materia").Rows.Cast(Of DataRow)()
        Assert.Equal({"SIGUE_REVALIDACIONES:", "ES_VALIDO:", "ES_VALIDO:"}, materias.Select(Function(m) Valida("101", 2006, CStr(m("clave_materia")), CShort(m("nivel")))))
        ' El nivel que lleva (5) no es de corte; el 6 cierra en el 9.
        Dim corte As Boolean
        Assert.Equal({5S, 9S}, {f.Regresa_Nivel_Ultimo_Corte(5, "101", 2006, corte, cn), f.Regresa_Nivel_Ultimo_Corte(6, "101", 2006, corte, cn)})
        Assert.True(corte)
    End Sub

    <Fact>
    Public Sub RangosDeNivelesDeCadaPlan_YSusRamas()
        ' En 2024-2025 S1 el plan 2023 (el último) ha abierto 3 niveles; el 2006 ya no ofrece los dos primeros.
        Assert.Equal("ES_VALIDO:", Valida("101", 2023, "601", 3))
        Assert.Equal("2006:3-10:False 2023:1-3:True", Rangos())
        ' Último plan: arriba de lo abierto no es válido, salvo el inglés. Plan anterior: debajo sigue a revalidaciones salvo
        ' por clave del plan, encima es válido con aviso. Revalidación y grado no válido.
        Assert.Equal({"NO_VALIDO:AVISO", "ES_VALIDO:", "ES_VALIDO:", "ES_VALIDO:AVISO", "SIGUE_REVALIDACIONES:", "NO_VALIDO:El Grado del Alumno, no esta validado"},
                     {Valida("101", 2023, "602", 4), Valida("101", 2023, "900", 4), Valida("101", 2006, "501", 2, opcion:=ForAll.OPCION_PREINSCRIPCION.CLAVE_PLAN), Valida("101", 2006, "504", 11),
                      Valida("101", 2023, "602", 4, opcion:=ForAll.OPCION_PREINSCRIPCION.REVALIDACION), Valida("101", 2023, "601", 1, "X"c)})
        ' Plan anual 2-6 (todo abierto): el nivel semestral 7 pasa a anual 4, el 13 a 7. Carrera sin planes: sin revisar nivel.
        Assert.Equal({"ES_VALIDO:", "NO_VALIDO:AVISO", "SIGUE_REVALIDACIONES:"}, {Valida("102", 2010, "701", 7), Valida("102", 2010, "701", 13), Valida("999", 2006, "501", 30)})
    End Sub

    <Fact>
    Public Sub UltimoPlan_SegunElCicloYErrores()
        Dim err = "", bandera As Boolean, n As Short, carreras = Tabla("select clave_plan_estudios from PlanesEstudios where clave_carrera = '101' order by clave_plan_estudios desc")
        Dim busca = Function(plan As String, c As String, grado As String, dt As DataTable, con As SqlClient.SqlConnection)
                        bandera = False : err = ""
                        Return f.Busca_Ultimo_PlanEstudioxCarrera("1002", dt, plan, Ciclo(c), grado, bandera, Tabla("select * from PlanesEstudios"), "101", Nothing, "S"c, 2022, "001", con, err, 0, 0, n, 0) & ":" & bandera & ":" & err
                    End Function
        ' Ya es del último plan; un ciclo anterior al 2023 toma el plan más nuevo hasta su año (aquí el suyo) o ninguno;
        ' grado no válido; sin planes; y la consulta que falla (conexión ya abierta).
        Assert.Equal({"2023:True:", "2006:True:", "0:False:", "-1:False:El Grado del Alumno, no esta validado", "0:False:"},
                     {busca("2023", "2024-2025", "L", carreras, bd.Conexion()), busca("2006", "2022-2023", "L", carreras, bd.Conexion()), busca("2006", "2001-2002", "L", carreras, bd.Conexion()),
                      busca("2006", "2024-2025", "Z", carreras, bd.Conexion()), busca("2006", "2024-2025", "L", carreras.Clone(), bd.Conexion())})
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.Equal("-1:False:Ocurrió un error al buscar el plan de estudios", busca("2006", "2022-2023", "L", carreras, abierta))
        End Using
        ' Nivel inicial del último plan (uno que no está en PlanesEstudios empieza en 1) y nivel de la generación.
        Assert.Equal(1S, f.Valida_Nivel_Materias_Ultimo_Plan_vs_Plan_Alumno(Ciclo("2024-2025", "S2"), "2030", "101", "001", 2006, n, 2024, "1002", bd.CadenaConexion, 0))
        Assert.Equal(2S, n)
    End Sub

    <Fact>
    Public Sub AplicaUltimoPlan_YNivelDeCorte()
        Dim cn = bd.Conexion(), nivelGen As Short, carreras = Tabla("select clave_plan_estudios from PlanesEstudios where clave_carrera = '101' order by clave_plan_estudios desc")
        Dim aplica = Function(alumno As String, generacion As Short, nivel As Short, clave As String) f.Valida_Aplica_Ultimo_Plan(alumno, Ciclo("2024-2025"), "101", nivel, clave, carreras,
                                                                                                  NivelesPruebas.Tabla({"clave_materia"}, {"900"}), "001", nivelGen, generacion, bd.CadenaConexion, 0)
        ' 1001 tiene nivel 4 en el plan 2023: debe llevar el 5; arriba de él aplica el último plan (no al inglés). Sin datos en
        ' la facultad, el nivel que lleva es el de su generación (2023: nivel 3 en 2024-2025 S1).
        Assert.Equal({False, True, False}, {aplica("1001", 2022, 5, "602"), aplica("1001", 2022, 6, "602"), aplica("1001", 2022, 6, "900")})
        Assert.Equal(5S, nivelGen)
        Assert.Equal({False, True}, {aplica("1003", 2023, 3, "602"), aplica("1003", 2023, 4, "602")})
        Assert.Equal(3S, nivelGen)
        ' Corte: nivel sin corte o plan sin corte regresan el nivel y no marcan encontrado.
        Dim corte As Boolean
        Assert.Equal({4S, 7S}, {f.Regresa_Nivel_Ultimo_Corte(4, "101", 2006, corte, cn), f.Regresa_Nivel_Ultimo_Corte(7, "101", 2023, corte, cn)})
        Assert.False(corte)
        Assert.Equal(4S, f.Regresa_Nivel_Ultimo_Corte(4, "102", 2010, corte, cn))
        Assert.True(corte)
        ' El nivel 1 no está en el corte "4, 7, 10".
        corte = False
        Assert.Equal(1S, f.Regresa_Nivel_Ultimo_Corte(1, "103", 2010, corte, cn))
        Assert.False(corte)
    End Sub
End Class
