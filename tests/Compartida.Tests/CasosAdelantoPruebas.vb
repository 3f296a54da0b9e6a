Imports C13 = Compartida.ForAll.CASOS_2013
Imports Caso = Compartida.ForAll.CASO_ALUMNO_ADELANTADO

' reglas de adelanto de materias (casos del alumno, niveles 9 y 10) contra el sustituto de SQL Server.
Public Class CasosAdelantoPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    ''' <summary>
    ''' The single row makes 3500 the only English key here. Da gives it level 7 instead of 3500 \
    ''' 100, and both English requests below pass whatever the case.
    ''' </summary>
    Private ReadOnly ingles As DataTable = NivelesPruebas.Tabla({"clave_materia"}, {"3500"})
    ''' <summary>
    ''' This table has column names but no rows, so the outcomes below depend on the kardex rows
    ''' inserted through the database.
    ''' </summary>
    Private ReadOnly dtKardex As DataTable = NivelesPruebas.Tabla({"estado_materia", "nivel"})
    ''' <summary>
    ''' The catalog handed to the validator holds only subject 1001, Proyecto II.
    ''' </summary>
    Private ReadOnly materias As New ArrayList From {New ForAll.MATERIAS(1001, "Proyecto II", "", 1, 8, 1, ForAll.AREAS.TAL, 10)}

    ' Carrera 003, plan 2014 de niveles 1 a 10: antes del nivel 9 están 101, 102, 201, 501 y 801.
    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ' Every test in the class shares the fixture database, so the plan is seeded only when
        ' career 003 has no plan row yet. A second seeding would duplicate the plan and its
        ' subjects.
        If CInt(bd.Valor("select count(*) from PlanesEstudios where clave_carrera = '003'")) > 0 Then Return
        Dim sql = "insert into PlanesEstudios values ('003', 2014, '1-10', 'S', 'Plan 2014');"
        ' Each entry is a key followed by a name. The key sets the level by integer division, e.g.
        ' 801 \ 100 = 8 and 1002 \ 100 = 10, so the seeded levels are 1, 2, 5, 8, 9 and 10.
        For Each m In {"101 Álgebra", "102 Cálculo", "201 Física", "501 Dibujo", "801 Estática", "901 Proyecto I", "902 Ética", "1001 Proyecto II", "1002 Seminario"}
            Dim p = m.Split(" "c)
            sql &= $"insert into Materias (clave_materia, nombre) values ({p(0)}, '{String.Join(" ", p.Skip(1))}');" &
                   $"insert into MateriasxPlanEstudios (clave_carrera, clave_plan_estudios, clave_materia, nivel) values ('003', 2014, {p(0)}, {CInt(p(0)) \ 100});"
        Next
        ' All the inserts built above run as one batch in a single call.
        bd.Ejecuta(sql)
    End Sub

    ''' <summary>
    ''' Inserts faculty data for career 003, plan 2014, generation 2019. The promedio string is
    ''' spliced in as a numeric literal such as 8.5. The ss and pp values go into
    ''' servicio_social_liberado and practicas_liberadas, and both default to 0.
    ''' </summary>
    Private Sub Alumno(clave As Integer, promedio As String, Optional ss As Integer = 0, Optional pp As Integer = 0)
        bd.Ejecuta($"insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, promedio, servicio_social_liberado, practicas_liberadas) values ({clave}, '003', 2014, 2019, {promedio}, {ss}, {pp})")
    End Sub

    ''' <summary>
    ''' Adds one kardex row per key, all in 2023-2024 S2. Calls accumulate, so the tests clear a
    ''' pending subject by adding a later A row for a key that already has an R.
    ''' </summary>
    Private Sub Kardex(clave As Integer, estado As String, ParamArray claves As Integer())
        For Each m In claves
            bd.Ejecuta($"insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, estado_materia) values ({clave}, '003', 2014, 2019, {m}, '2023-2024', 'S2', '{estado}')")
        Next
    End Sub

    ' Pre-inscritas con nivel = clave \ 100.
    Private Shared Function Lista(ParamArray claves As Integer()) As ArrayList
        ' Only the key and level differ between entries; every other field is the same fixed
        ' value. For example, 602 gets level 6.
        Dim l As New ArrayList
        For Each c In claves
            l.Add(New ForAll.MAT_PRE_INSCRITAA(c.ToString(), "", "", ForAll.AREAS.TEC, c.ToString(), ForAll.TIPO_MODALIDAD_PRE.NORMAL, 1, CShort(c \ 100),
                                             ForAll.TIPOMATERIAS.OBLI_NCO, 0, "A"c, ForAll.ELECTIVA_LIBRE.NO_APLICA, "", 0, False, False))
        Next
        Return l
    End Function

    ' Como la llama el programa de pre-inscripción (3 materias por nivel, 2024-2025 S1, nivel a llevar 10): mensaje y caso esperados.
    Private Sub Da(msg As String, caso As Caso, pre As ArrayList, clave As Integer, materia As Integer, adelantar As Short, Optional c13 As C13 = C13.TODO_BIEN,
                   Optional xGen As Short = 6, Optional ingreso As ForAll.TINGRESO = ForAll.TINGRESO.EXAMEN_ADM,
                   Optional tipo As ForAll.TIPOS_MATERIAS = ForAll.TIPOS_MATERIAS.OBLIGATORIA, Optional cadena As String = "preinscritas")
        Dim c = C13.TODO_BIEN
        ' The subject level passed in is 7 for 3500 and materia \ 100 otherwise, so 602 gives 6
        ' and 1001 gives 10. The returned string must equal msg exactly.
        Assert.Equal(msg, f.Valida_Materia_x_Caso_Alumno_v2(caso, pre, "M", materia.ToString(), CShort(If(materia = 3500, 7, materia \ 100)), adelantar, "", 3, cadena, New ArrayList From {1, 2}, c, ingles,
                                                 clave.ToString(), "003", 2014, "2024-2025", "S1", 2019, dtKardex, bd.CadenaConexion, New Valida_Ultimo_Nivel.UltimoNivel, 10,
                                                 ingreso, bd.Conexion(), "003", materias, xGen, tipo))
        Assert.Equal(c13, c)
    End Sub

    <Fact>
    Public Sub AdelantaMateriasSegunElCasoDelAlumno()
        ' The same level-6 request, 602, is tried under different cases and entry types for this
        ' 8.5-average student.
        Alumno(3001, "8.5")
        Dim pre = Lista(501, 502, 503, 601)
        ' APARTIR_NIVEL_3 accepts 602 on top of four pre-inscribed subjects, while NINGUNO rejects
        ' the same request with QUIERE_ADELANTAR.
        Da("", Caso.APARTIR_NIVEL_3, pre, 3001, 602, 6)
        Da("No es posible adelantar materias, de este nivel. ", Caso.NINGUNO, pre, 3001, 602, 6, C13.QUIERE_ADELANTAR)
        ' Under NINGUNO, neither the English key nor an exchange entry type is blocked.
        Da("", Caso.NINGUNO, pre, 3001, 3500, 6)
        Da("", Caso.NINGUNO, pre, 3001, 602, 6, ingreso:=ForAll.TINGRESO.INTERCAMBIO)
        ' Once 602 is added, two level-6 subjects (601 and 602) sit above the level-5 block. A
        ' third, 603, then exceeds the limit of two, and NIVEL_CASI_9 gives the same answer for
        ' 503.
        pre.AddRange(Lista(602))
        Da("No es posible adelantar mas de 2 materias.", Caso.APARTIR_NIVEL_3, pre, 3001, 603, 6, C13.EXCEDE_LIM_MATERIAS)
        Da("No es posible adelantar mas de 2 materias.", Caso.NIVEL_CASI_9, pre, 3001, 503, 6, C13.EXCEDE_LIM_MATERIAS)
    End Sub

    <Fact>
    Public Sub RequisitosParaAdelantarDesdeNivel3()
        ' Three students with averages 7.5, 9 and 8.5. Student 3003 is never inserted, which
        ' produces the validation error below.
        Alumno(3002, "7.5") : Alumno(3004, "9") : Alumno(3011, "8.5")
        Dim pre = Lista(501, 502, 503, 601), a3 = Caso.APARTIR_NIVEL_3
        ' The 7.5 average fails the requirement check; 3001, with 8.5, passes it in the first
        ' test.
        Da("No cumples los requisitos para adelantar materias.", a3, pre, 3002, 602, 6, C13.ERROR)
        Da("Error al validar los requisitos", a3, pre, 3003, 602, 6, C13.ERROR)
        ' Asking for 402 with 4 as the level to advance gives the bare message with
        ' EXCEDE_LIM_MATERIAS, yet the English key passes with the same arguments.
        Da("No es posible adelantar materias.", a3, pre, 3011, 402, 4, C13.EXCEDE_LIM_MATERIAS)
        Da("", a3, pre, 3011, 3500, 4)
        ' Only one level-5 subject is pre-inscribed while Da declares three per level, so the
        ' current level counts as incomplete.
        Da("Es requisito preinscribir el total de las materias del nivel que debe llevar, para poder adelantar materias.", a3, Lista(501, 601), 3011, 602, 6, C13.REQUISITO_TODAS_NIVEL)
        ' Pendientes (reprobadas sin aprobar): solo quien cambió de carrera, universidad o plan adelanta, si son de su nivel o antes.
        Const pend = "Tienes materias pendientes. No puedes adelantar materias."
        ' An R row for 201 leaves 3004 with a pending subject.
        Kardex(3004, "R", 201)
        Da(pend, a3, pre, 3004, 602, 6, C13.ERROR)
        ' A change-of-career entry is accepted despite the pending subject. A change of university
        ' with xGen 9 is still rejected.
        Da("", a3, pre, 3004, 602, 6, ingreso:=ForAll.TINGRESO.CAMBIO_CARRERA_I)
        Da(pend, a3, pre, 3004, 602, 6, C13.ERROR, xGen:=9, ingreso:=ForAll.TINGRESO.CAMBIO_UNIV)
        ' With 801 pending as well, a change of plan is rejected too.
        Kardex(3004, "R", 801)
        Da(pend, a3, pre, 3004, 602, 6, C13.ERROR, ingreso:=ForAll.TINGRESO.CAMBIO_PLAN)
        ' Later A rows for both keys clear the pending subjects, and the default entry type passes
        ' again.
        Kardex(3004, "A", 201, 801)
        Da("", a3, pre, 3004, 602, 6)
    End Sub

    <Fact>
    Public Sub ListasDeMasDeNueveYElectivasLibres()
        Const exc = "Excede el límite de 9 materias preinscritas por semestre.", libre = ForAll.TIPOS_MATERIAS.E_LIBRE
        ' The list of nine level-5 entries triggers exc; uno holds a single level-5 subject.
        Dim nueve = Lista(501, 502, 503, 504, 505, 506, 507, 508, 509), uno = Lista(501)
        ' Nine pre-inscribed subjects trigger exc under both APARTIR_NIVEL_3 and NIVEL_9. With
        ' cadena set to inscritas and case NINGUNO, the same list passes.
        Da(exc, Caso.APARTIR_NIVEL_3, nueve, 3001, 602, 6, C13.EXCEDE_LIM_MATERIAS)
        Da(exc, Caso.NIVEL_9, nueve, 3001, 901, 9, C13.EXCEDE_LIM_MATERIAS)
        Da("", Caso.NINGUNO, nueve, 3001, 501, 6, cadena:="inscritas")
        ' With one pre-inscribed subject, the rejection wording depends on case and type. A normal
        ' subject under APARTIR_NIVEL_3, an elective under NIVEL_9 and an elective under NINGUNO
        ' each get their own text.
        Da("No es posible adelantar materias, de este nivel.", Caso.APARTIR_NIVEL_3, uno, 3001, 702, 6, C13.QUIERE_ADELANTAR)
        Da("No es posible adelantar materias electivas libres, de este nivel.", Caso.NIVEL_9, uno, 3001, 702, 6, C13.QUIERE_ADELANTAR, tipo:=libre)
        Da("No es posible adelantar electiva libre, de este nivel.", Caso.NINGUNO, uno, 3001, 602, 6, C13.QUIERE_ADELANTAR, tipo:=libre)
        ' A Nothing list is handled without failing. NINGUNO rejects outright, APARTIR_NIVEL_3
        ' asks for the whole level in different words from the list case, and inscritas passes.
        Da("No es posible adelantar materias.", Caso.NINGUNO, Nothing, 3001, 602, 6, C13.QUIERE_ADELANTAR)
        Da("Es necesario que preinscriba todas las materias de su nivel, para poder adelantar materias.", Caso.APARTIR_NIVEL_3, Nothing, 3001, 602, 6, C13.REQUISITO_TODAS_NIVEL)
        Da("", Caso.APARTIR_NIVEL_3, Nothing, 3001, 602, 6, cadena:="inscritas")
        ' Valida_LIMITE_MATERIAS: el límite y un error que ya venía.
        Dim err = "", c = C13.TODO_BIEN
        ' Returns False on nine subjects and writes exc into err.
        Assert.False(f.Valida_LIMITE_MATERIAS(nueve, err, "preinscritas", Nothing, c)) : Assert.Equal(exc, err)
        ' With err already holding previo, a Nothing list also returns False.
        err = "previo" : Assert.False(f.Valida_LIMITE_MATERIAS(Nothing, err, "preinscritas", Nothing, c))
    End Sub

    <Fact>
    Public Sub RequisitosDelNivel9()
        ' Both students have every subject before level 9 approved except 801, which 3006
        ' pre-inscribes in the target cycle.
        Alumno(3005, "8.2") : Alumno(3006, "9.5")
        Kardex(3005, "A", 101, 102, 201, 501) : Kardex(3006, "A", 101, 102, 201, 501)
        bd.Ejecuta("insert into AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia) values (3006, '003', 2014, 2019, '2024-2025', 'S1', 801)")
        ' The first cells of the four tables match the seeded data: five subjects before level 9,
        ' four approved, one pre-inscribed and an average of 9.5.
        Dim ds = f.Regresa_Requisitos_Nivel_9_BD("3006", "003", "2014", "2024-2025", "S1", 2019, 9, bd.Conexion())
        Assert.Equal({5.0, 4.0, 1.0, 9.5}, ds.Tables.Cast(Of DataTable).Select(Function(t) CDbl(t.Rows(0)(0))))
        ' req9 is evaluated again after 3005 approves 801, and its result switches from False to
        ' True.
        Dim req9 = Function() f.ValidaRequisitosNivel9("3005", "003", "2014", "2024-2025", "S1", 2019, 9, bd.Conexion(), Caso.NIVEL_9)
        Assert.False(req9())
        Dim pre = Lista(901, 902, 903)
        ' While 801 is missing, NIVEL_9 refuses level-9 subjects and anything after them. The
        ' message depends on the subject requested and the level to advance.
        Da("No cumples los requisitos para llevar NIVEL 9." & vbCrLf & vbCrLf & "(Es necesario tener aprobadas todas las materias anteriores al nivel).", Caso.NIVEL_9, pre, 3005, 901, 10, C13.ERROR)
        Da("No cumples los requisitos para adelantar despues del NIVEL 9.", Caso.NIVEL_9, pre, 3005, 1001, 10, C13.ERROR)
        Da("No cumples los requisitos para adelantar NIVEL 9.", Caso.NIVEL_9, Lista(801, 802, 803), 3005, 901, 9, C13.ERROR)
        ' Desde el nivel 9 (V2): con promedio de 9 o menos cuentan solo las aprobadas; arriba de 9, también las que lleva.
        Da("No cumples los requisitos para llevar NIVEL 9", Caso.APARTIR_NIVEL_9, pre, 3005, 901, 9, C13.REQUISITO_TODAS_NIVEL)
        ' 3006 passes with the same list under which 3005 failed just above.
        Da("", Caso.APARTIR_NIVEL_9, pre, 3006, 901, 9)
        Kardex(3005, "A", 801)
        Assert.True(req9())
        ' Even with 801 approved, only two pre-inscribed level-9 subjects fall short of the three
        ' per level.
        Da("Es requisito preinscribir el total de las materias del nivel que debe llevar, para poder adelantar materias.", Caso.NIVEL_9, Lista(901, 902), 3005, 1001, 10, C13.REQUISITO_TODAS_NIVEL)
        ' With all three level-9 subjects pre-inscribed, 901 and 1001 pass under NIVEL_9, and 901
        ' passes under APARTIR_NIVEL_9.
        Da("", Caso.NIVEL_9, pre, 3005, 901, 10)
        Da("", Caso.NIVEL_9, pre, 3005, 1001, 10)
        Da("", Caso.APARTIR_NIVEL_9, pre, 3005, 901, 9)
        ' An already opened connection makes the query return Nothing instead of a DataSet.
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.Null(f.Regresa_Requisitos_Nivel_9_BD("3005", "003", "2014", "2024-2025", "S1", 2019, 9, abierta))
        End Using
    End Sub

    <Fact>
    Public Sub RequisitosDelUltimoNivel()
        ' All three have the same average but different releases: 3007 has neither, 3008 only
        ' servicio social, and 3009 both.
        Alumno(3007, "8", 0, 0) : Alumno(3008, "8", 1, 0) : Alumno(3009, "8", 1, 1)
        For Each a In {3007, 3008, 3009}
            ' At this point all three still lack 801, 901 and 902.
            Kardex(a, "A", 101, 102, 201, 501)
        Next
        Dim pre = Lista(901, 902, 903), n10 = Caso.NIVEL_10
        ' With xGen 10, every missing requisite is named, joined by a comma and two spaces. With
        ' xGen 11, only Estática is listed.
        Da("Faltan materias requisito por cursar: Estática,  Proyecto I,  Ética", n10, pre, 3007, 1001, 10, C13.ERROR, xGen:=10)
        Da("Faltan materias requisito por cursar: Estática", n10, pre, 3007, 1001, 10, C13.ERROR, xGen:=11)
        For Each a In {3007, 3008, 3009}
            ' Approving 801, 901 and 902 leaves only the release checks, which reject 3007 and
            ' 3008 with different messages and accept 3009.
            Kardex(a, "A", 801, 901, 902)
        Next
        Da("Es requisito tener liberado el Servicio Social.", n10, pre, 3007, 1001, 10, C13.ERROR, xGen:=10)
        Da("Es requisito tener liberadas las Prácticas Profesionales.", n10, pre, 3008, 1001, 10, C13.ERROR, xGen:=10)
        Da("", n10, pre, 3009, 1001, 10, xGen:=10)
        ' With cadena set to inscritas, 3007 passes even without servicio social.
        Da("", n10, pre, 3007, 1001, 10, xGen:=10, cadena:="inscritas")
        ' Un nivel que no es el último revisa hacia atrás con las reglas del nivel 9; la señal no deja el caso en ERROR.
        Da("", n10, pre, 3007, 901, 10, xGen:=10)
        ' An open connection makes the level-10 query return Nothing and fill err.
        Using abierta = bd.Conexion()
            abierta.Open()
            Dim err = ""
            Assert.Null(f.Regresa_Requisitos_Nivel_10_BD("3007", "003", "2014", 2019, 10, abierta, err))
            Assert.Equal("Ocurrió un error al validar los requisitos.", err)
        End Using
    End Sub

    <Fact>
    Public Sub PendientesDelUltimoNivelYBorrarAdelantadas()
        ' 3010 has no faculty row. 901 and 1001 are R, with 901 failing twice, while 902 and 801
        ' are approved.
        Kardex(3010, "R", 901, 1001) : Kardex(3010, "A", 902, 801) : Kardex(3010, "R", 901)
        ' The calls below share consejo and each adds one INSCRIPCIONXCONSEJO, so the second
        ' call's entry is read at index 1.
        Dim consejo As New ArrayList
        ' The requested key is passed in two argument positions.
        Dim pend = Function(cn As Data.SqlClient.SqlConnection, materia As String, l As ArrayList) f.Existen_Materias_Pendiendtes_Ultimo_Nivel_TE("3010", cn, materia, "2014", "003", 2019, l, materia)
        ' Requesting 1002 names both pending subjects in plural wording, and 901 appears once
        ' despite its two R rows.
        Assert.Equal("NO es posible pre-inscribirlo, es necesario que apruebes las Materias: " & vbNewLine & "Proyecto I, Proyecto II", pend(bd.Conexion(), "1002", consejo))
        Dim cond = CType(consejo(0), ForAll.INSCRIPCIONXCONSEJO)
        Assert.Equal("1002", cond.RegresaClaveMateria) : Assert.Equal(ForAll.TIPOSCONDICION.FALTAN_MAT_PENDIENTES, cond.RegresaTipoCondicion)
        Assert.Equal({"901", "1001"}, cond.Regresa_lMateriasCondicionales.Cast(Of Object).Select(Function(x) CStr(x)))
        ' Requesting 1001 itself leaves only 901 pending, so the message switches to the singular.
        Assert.Equal("NO es posible pre-inscribirlo, es necesario que apruebes la Materia: " & vbNewLine & "Proyecto I", pend(bd.Conexion(), "1001", consejo))
        ' Con una sola pendiente, la condición es esa materia, no la que se pide.
        Assert.Equal({"901"}, CType(consejo(1), ForAll.INSCRIPCIONXCONSEJO).Regresa_lMateriasCondicionales.Cast(Of Object).Select(Function(x) CStr(x)))
        ' Approving both keys removes every pending subject, and the message becomes empty.
        Kardex(3010, "A", 901, 1001)
        Assert.Equal("", pend(bd.Conexion(), "1002", consejo))
        Using abierta = bd.Conexion()
            abierta.Open()
            ' An open connection yields the generic error text instead of an exception.
            Assert.Equal("Ocurrió un error al validar la Materia.", pend(abierta, "1002", consejo))
        End Using
        ' Borrar una materia del nivel que lleva avisa si hay adelantadas (el inglés no cuenta).
        Dim msg = f.Valida_Permitir_Borrar_Materia(Lista(501, 601), 5, 6, 5, ingles, False)
        Assert.StartsWith("Tiene materias adelantadas preinscritas.", msg) : Assert.EndsWith("¿Desea continuar?", msg)
        Assert.Equal("", f.Valida_Permitir_Borrar_Materia(Lista(501, 601), 6, 6, 5, ingles, False))
        ' ins builds inscribed entries whose level is 5 for 501 and 6 for every other key,
        ' including 3500.
        Dim ins = Function(c As Integer()) New ArrayList(c.Select(Function(x) New ForAll.MAT_INSCRITAA(x, 1, x, 4, If(x = 501, 5, 6), 10, 1, "", "001", 1)).ToArray())
        ' The English key at level 6 is ignored, while adding 601 brings back the warning, worded
        ' for inscribed subjects.
        Assert.Equal("", f.Valida_Permitir_Borrar_Materia(ins({501, 3500}), 5, 6, 5, ingles, True))
        Assert.StartsWith("Tiene materias adelantadas inscritas.", f.Valida_Permitir_Borrar_Materia(ins({501, 3500, 601}), 5, 6, 5, ingles, True))
    End Sub
End Class
