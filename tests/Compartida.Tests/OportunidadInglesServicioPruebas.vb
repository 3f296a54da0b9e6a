' número de oportunidad, inglés, servicio social, equivalencias e impartición anual contra el sustituto de SQL Server.
Public Class OportunidadInglesServicioPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    ''' <summary>
    ''' One shared fixture instance serves every test in the class, so rows inserted by one test
    ''' stay visible to the others; each test therefore uses its own student keys (600001, 600002,
    ''' 610001 and so on).
    ''' </summary>
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    ''' <summary>
    ''' Current cycle 2024-2025 S1, built in the constructor. Its Ciclo and Periodo values are what
    ''' the bitácora and the schedule rows are expected to carry.
    ''' </summary>
    Private ReadOnly ciclo As Calcular_Ciclo_Periodo.CicloEscolar

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ciclo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S1")
    End Sub

    ''' <summary>
    ''' Inserts one kardex row with carrera '001', plan 2013, generation 2022 and numero_oportunidad
    ''' 1 fixed. The values are placed straight into the SQL text: strings inside single quotes, the
    ''' subject key and exam type unquoted.
    ''' </summary>
    Private Sub Kardex(clave As Integer, materia As Integer, ciclo As String, periodo As String, estado As String, tipoExamen As Integer)
        bd.Ejecuta(String.Format("insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, estado_materia, numero_oportunidad, clave_tipo_examen) " &
                                 "values ({0}, '001', 2013, 2022, {1}, '{2}', '{3}', '{4}', 1, {5})", clave, materia, ciclo, periodo, estado, tipoExamen))
    End Sub

    <Fact>
    Public Sub NumeroDeOportunidad_PorMateriaSegunSusExamenes()
        ' Subject 501 has one ordinario, 502 one extra, 503 an extra in S1 and a nivelación in S2,
        ' and 504 an extra plus a nivelación in the same S2. Subject 505 has no row at all.
        Kardex(600001, 501, "2023-2024", "S1", "R", ForAll.TIPOEXAMEN.ORDINARIO)
        Kardex(600001, 502, "2023-2024", "S1", "R", ForAll.TIPOEXAMEN.EXTRA)
        Kardex(600001, 503, "2023-2024", "S1", "R", ForAll.TIPOEXAMEN.EXTRA)
        Kardex(600001, 503, "2023-2024", "S2", "R", ForAll.TIPOEXAMEN.NIVELACION)
        Kardex(600001, 504, "2023-2024", "S2", "R", ForAll.TIPOEXAMEN.EXTRA)
        Kardex(600001, 504, "2023-2024", "S2", "R", ForAll.TIPOEXAMEN.NIVELACION)
        ' Each call passes a new connection from the fixture, with carrera, plan and generation
        ' matching the kardex rows.
        Dim oportunidad = Function(clave As String, materia As String) f.Inicia_Calculo_Numero_Oportunidad(clave, materia, "001", 2013, 2022, bd.Conexion())
        ' The expected results follow from the rows above: 501 gives 1, 502 gives 2, 503 gives -1,
        ' 504 gives 2, and 505, with no kardex history, gives 1.
        Assert.Equal({1S, 2S, -1S, 2S, 1S}, {"501", "502", "503", "504", "505"}.Select(Function(m) oportunidad("600001", m)).ToArray())
        ' Un error de la base se ve como -2, no como primera oportunidad.
        Assert.Equal(-2S, oportunidad("x", "501"))
    End Sub

    <Fact>
    Public Sub Ingles_NivelesCompletosYBitacora()
        ' Two English entries for carrera 001, plan 2013. The kardex rows below grade the keys 951
        ' and 952 from these entries.
        bd.Ejecuta("insert into MateriasInglesxPlan values ('001', 2013, 901, 951, 1), ('001', 2013, 902, 952, 2)")
        ' Student 600002 passes both keys, while 600003 fails 952, so only 600002 should come back
        ' with an empty message.
        Kardex(600002, 951, "2023-2024", "S1", "A", 1) : Kardex(600002, 952, "2023-2024", "S2", "A", 1)
        Kardex(600003, 951, "2023-2024", "S1", "A", 1) : Kardex(600003, 952, "2023-2024", "S2", "R", 1)
        Dim niveles = Function(clave As String) f.Valida_Niveles_Ingles_Completos_BD(clave, "001", bd.Conexion(), 2013, 2022)
        Assert.Equal("", niveles("600002"))
        Assert.Equal("Aún no tienes aprobados todos los niveles de inglés.", niveles("600003"))
        Assert.Equal("Ocurrió una excepción, al validar los niveles de inglés", niveles("x"))

        ' Only the student key, process, plan, carrera and requested tramite cycle vary. The
        ' periodo tramite is always "S2", and the current cycle comes from the constructor.
        Dim registra = Function(clave As String, proceso As ForAll.PROCESO_REALIZAR, plan As Short, carrera As String, cicloTramite As String) f.InsertaLogInscripciones_INGLES_BD(clave, 1, ciclo.Ciclo, ciclo.Periodo, proceso, "alumno", "",
                           ForAll.LOGPROCESO.Inscripcion, ForAll.LOGTRAMITE.Normal, cicloTramite, "S2", ForAll.PROCESO_CALENDARIO.NADA, plan, carrera, "2022", bd.Conexion(), "127.0.0.1", "equipo", "", "901", "I01")
        Assert.NotNull(registra("600002", ForAll.PROCESO_REALIZAR.INSCRIBIR, 2013, "001", ""))
        Assert.NotNull(registra("600003", ForAll.PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO, 1900, "", "2023-2024"))
        Assert.NotNull(registra("600004", ForAll.PROCESO_REALIZAR.BAJA, 2013, "001", "2023-2024"))
        Assert.Null(registra("x", ForAll.PROCESO_REALIZAR.INSCRIBIR, 2013, "001", ""))
        ' Three rows are expected in call order, and the failing "x" call adds none. INSCRIBIR
        ' with an empty tramite cycle stores 2024-2025 S1 from the current cycle, not "S2".
        ' PREINSCRIBIR_POSGRADO stores id 16, plan 1900 as 0 and the empty carrera as XXX. BAJA
        ' stores 00.
        Assert.Equal("01 2024-2025 S1 2013 001 1|16 2023-2024 S2 0 XXX 1|00 2023-2024 S2 2013 001 1", bd.Valor("select group_concat(id_proceso || ' ' || clave_ciclo_escolar_tramite || ' ' || periodo_tramite || ' ' || cve_plan_estudios || ' ' || cve_carrera || ' ' || id_logaplicacion, '|') from BITACORA_LOG_INSCRIPCIONES_LIC"))
    End Sub

    <Fact>
    Public Sub Ingles_VigenciasYRenglonDelGrupoEnElHorario()
        Dim s2 = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S2")
        ' For S1, True gives 8/16/2024 and False gives 2/15/2025. For S2, True gives 2/16/2025,
        ' one day after S1's False date, and False gives 8/15/2025.
        Assert.Equal(#8/16/2024#, f.CalcularVigenciasIngles(True, ciclo))
        Assert.Equal(#2/15/2025#, f.CalcularVigenciasIngles(False, ciclo))
        Assert.Equal(#2/16/2025#, f.CalcularVigenciasIngles(True, s2))
        Assert.Equal(#8/15/2025#, f.CalcularVigenciasIngles(False, s2))

        ' Group I01 has two time slots, so two schedule rows are expected for it.
        Dim grupo As New InformacionDUI.ClassDUI.GRUPOSINGLES With {.grupo = "I01", .materia = "Ingles III"}
        grupo.lista_DIASXHORAINGLES.Add(New InformacionDUI.ClassDUI.DIASXHORAINGLES With {.horai = "07:30", .horaf = "09:00", .dias = "LU"})
        grupo.lista_DIASXHORAINGLES.Add(New InformacionDUI.ClassDUI.DIASXHORAINGLES With {.horai = "11:00", .horaf = "12:30", .dias = "VI"})
        Dim materias As New ArrayList From {New ForAll.MATERIAS(401, "ALGEBRA", "", 1, 8, 1, 0, 1), New ForAll.MATERIAS(903, "INGLES III", "", 1, 8, 1, 0, 3)}
        ' Keys 901 and 902 mark English rows, which the method drops from an existing schedule.
        Dim ingles = NivelesPruebas.Tabla({"clave_materia"}, {"901"}, {"902"})
        Dim ds As DataSet = Nothing
        ' With no schedule passed in, the method builds the DataSet itself and hands it back
        ' through ds. That is why ds.Tables(0) can be read afterwards.
        f.AgregaRenglonDatatable(Nothing, ds, ciclo, New List(Of InformacionDUI.ClassDUI.GRUPOSINGLES) From {grupo}, ingles, materias)
        Dim horario = ds.Tables(0)
        Assert.Equal(14, horario.Columns.Count)
        Assert.Equal(2, horario.Rows.Count)
        ' En el horario se quitan los renglones de inglés y los del grupo van primero, uno por cada horario.
        horario.Rows.Clear()
        ' Only the first column is filled. 901 and 902 are in the English table, while 401 is not.
        horario.Rows.Add("901") : horario.Rows.Add("401") : horario.Rows.Add("902")
        f.AgregaRenglonDatatable(horario, ds, ciclo, New List(Of InformacionDUI.ClassDUI.GRUPOSINGLES) From {grupo}, ingles, materias)
        Assert.Equal({"903", "903", "401"}, horario.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("clave_materia"))).ToArray())
        ' Times given as "07:30" come back as "07.30". The group key and days come from each slot,
        ' and the cycle and period come from the current cycle.
        Assert.Equal({"I01 LU 07.30 09.00 2024-2025 S1", "I01 VI 11.00 12.30 2024-2025 S1"}, horario.Rows.Cast(Of DataRow).Take(2).Select(Function(r0) String.Join(" ", {r0("clave_grupo"), r0("dias"), r0("hora_inicio"), r0("hora_final"), r0("clave_ciclo_escolar"), r0("periodo")})).ToArray())
    End Sub

    <Fact>
    Public Sub ServicioSocial_ModalidadSegunPromedioCondicionYTallerVIII()
        ' Students: 610001 has average 8.5 and is regular; 610002 has 7.5 and is regular; 610003
        ' has 9 with condition 'I'; 610004 has 9 and is regular. Subject 950, Taller VIII, belongs
        ' to plan 001/2013.
        bd.Ejecuta("insert into Materias (clave_materia, nombre) values (950, 'TALLER VIII'); insert into MateriasxPlanEstudios (clave_carrera, clave_plan_estudios, clave_materia) values ('001', 2013, 950); " &
                   "insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, promedio, condicion) values " &
                   "(610001, '001', 2013, 2022, 8.5, 'R'), (610002, '001', 2013, 2022, 7.5, 'R'), (610003, '001', 2013, 2022, 9, 'I'), (610004, '001', 2013, 2022, 9, 'R')")
        Dim err As String = ""
        For Each m In {"950", "101"}
            ' Reuses the pre-inscription helper with this class's fixture. Its cycle, plan,
            ' carrera and generation match the ones evalua passes.
            Assert.True(New PreinscripcionPruebas(bd).PreInscribe("610001", m, err), err)
        Next
        ' 610002 already has Taller VIII approved, unlike 610001, who only has it pre-inscribed.
        Kardex(610002, 950, "2023-2024", "S2", "A", 1)
        Dim consejo As New ArrayList, modalidad As Char
        ' Modalidad and consejo are shared across calls. Each call overwrites modalidad, and each
        ' rejection is expected to append one entry to consejo.
        Dim evalua = Function(clave As String, semestre As Short) f.Evaluar_Servicio_Social(clave, "001", "2013", semestre, ciclo.Ciclo, ciclo.Periodo, modalidad, 2022, consejo, "990", bd.Conexion(), New ArrayList)
        ' Expected modalities: 610001 in semester 7 gives B; 610002 in semester 7 gives A; 610002
        ' in semester 8 gives D; 610004 in semester 5 gives D. Successful calls add no consejo
        ' entry.
        Assert.Equal("", evalua("610001", 7))
        Assert.Equal("B"c, modalidad)
        Assert.Equal("", evalua("610002", 7))
        Assert.Equal("A"c, modalidad)
        Assert.Equal("", evalua("610002", 8))
        Assert.Equal("D"c, modalidad)
        Assert.Equal("", evalua("610004", 5))
        Assert.Equal("D"c, modalidad)
        Assert.Equal(0, consejo.Count)
        Assert.Equal("En tu semestre actual, Solo puedes PreInscribir Servicio Social, si preinscribes Taller VIII", evalua("610004", 7))
        Assert.Equal("Es necesario que sea Regular para poder Pre-Inscribir Servicio Social", evalua("610003", 7))
        ' 610009 has no AlumnosDatosFacultad row, so modalidad ends as X.
        Assert.Equal("No fué posible determinar la modalidad del Servicio Social", evalua("610009", 7))
        Assert.Equal("X"c, modalidad)
        ' The three condition types come back in the same order as the three rejections above.
        Assert.Equal({ForAll.TIPOSCONDICION.NO_SS_X_SIN_PRE_TALLER_VIII, ForAll.TIPOSCONDICION.NO_SS_X_NO_REGULAR, ForAll.TIPOSCONDICION.NO_SS_X_NO_TENER_MOD},
                     consejo.Cast(Of ForAll.INSCRIPCIONXCONSEJO).Select(Function(c) c.RegresaTipoCondicion()).ToArray())
    End Sub

    <Fact>
    Public Sub EquivalenciasYMateriasDeImparticionAnual()
        ' Equivalences pair 951 with 851 and 952 with 852 for 001/2013. Annual subjects are 963
        ' and 961 for carrera 001, and 962 for carrera 002.
        bd.Ejecuta("insert into MateriasEquivalencias values ('001', 2013, 951, 851), ('001', 2013, 952, 852); " &
                   "insert into MateriasImparticionAnual values ('001', 2013, 963), ('001', 2013, 961), ('002', 2013, 962)")
        Dim cn = bd.Conexion()
        ' Looking up 851 returns its partner 951. 853 has no pair and returns an empty string, as
        ' does the right key under plan 2006.
        Assert.Equal({"951", "952", ""}, {"851", "852", "853"}.Select(Function(m) f.RegresaEquivalenciaClave(m, "001", 2013, cn)).ToArray())
        Assert.Equal("", f.RegresaEquivalenciaClave("851", "001", 2006, cn))
        Assert.True(f.ValidaMateriaImparticionAnual(961, "001", 2013, cn))
        Assert.False(f.ValidaMateriaImparticionAnual(962, "001", 2013, cn))
        ' The list comes back in ascending order even though 963 was inserted before 961.
        Assert.Equal({"961", "963"}, f.ObtenerMateriasImparticionAnual("001", 2013, cn).ToArray())
        Assert.Empty(f.ObtenerMateriasImparticionAnual("001", 2006, cn))
        ' The same connection is reused across all calls and is expected to be left closed.
        Assert.Equal(ConnectionState.Closed, cn.State)
    End Sub
End Class
