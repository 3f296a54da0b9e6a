' electivas libres (L), complementarias (C) y de profundización (K) contra el sustituto de SQL Server.
Public Class ElectivasPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    ''' <summary>
    ''' The fixed current ciclo. Kardex defaults to 2023-2024 S2, which is before it, and Registro
    ''' writes into it.
    ''' </summary>
    Private ReadOnly ciclo As New Calcular_Ciclo_Periodo.CicloEscolar With {.Ciclo = "2024-2025", .Periodo = "S1", .AnioInicio = 2024, .AnioFin = 2025}

    ' Carrera 001, plan 2012: 1591 libre (opciones 3001 JALVIVIO y 3002 tercer idioma), 1600 complementaria (3101, 3102;
    ' requisito 1200 aprobada), 1604 de profundización (3201, 3202); 3202 pide haber cursado 3201.
    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ' The constructor runs for every test, so the count guard keeps the catalog from being
        ' inserted twice into the shared database.
        If CInt(bd.Valor("select count(*) from MateriasElectivasxOpcion where clave_carrera = '001'")) > 0 Then Return
        ' The 1600 and 1604 options carry null in the last MateriasElectivasxOpcion column, and
        ' for them e.Tipo comes back 0; the 11, 12 and 13 column comes back as e.Nivel for C and K
        ' electivas.
        bd.Ejecuta("insert into Materias (clave_materia, nombre) values (1591, 'ELECTIVA LIBRE I'), (1600, 'ELECTIVA COMPLEMENTARIA'), (1604, 'ELECTIVA DE PROFUNDIZACION')," &
                   " (1200, 'Contabilidad'), (3001, 'Fotografía'), (3002, 'Francés'), (3101, 'Economía'), (3102, 'Finanzas'), (3201, 'Auditoría'), (3202, 'Impuestos');" &
                   "insert into MateriasElectivasxOpcion values ('001', 2012, 1591, 3001, 11, 6, 2), ('001', 2012, 1591, 3002, 11, 6, 4), ('001', 2012, 1600, 3101, 12, 4, null)," &
                   " ('001', 2012, 1600, 3102, 12, 4, null), ('001', 2012, 1604, 3201, 13, 7, null), ('001', 2012, 1604, 3202, 13, 7, null);" &
                   "insert into MateriasRequisito values ('001', 2012, 1600, 1200, 'A'), ('001', 2012, 3202, 3201, 'C');")
    End Sub

    ''' <summary>
    ''' Inserts one kardex row for carrera 001, plan 2012, generacion 2018; only the ciclo, periodo
    ''' and estado vary.
    ''' </summary>
    Private Sub Kardex(clave As Integer, materia As Integer, estado As String, Optional cicloK As String = "2023-2024", Optional periodo As String = "S2")
        bd.Ejecuta($"insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, estado_materia) values ({clave}, '001', 2012, 2018, {materia}, '{cicloK}', '{periodo}', '{estado}')")
    End Sub

    ''' <summary>
    ''' Writes a row in the current ciclo into the named table. plan is the electiva's plan clave
    ''' (1591, 1600 or 1604), stored as clave_materia_revalidacion_normal, and tipo goes to
    ''' id_tipo_electiva.
    ''' </summary>
    Private Sub Registro(tabla As String, clave As Integer, materia As Integer, plan As Integer, tipo As Integer)
        bd.Ejecuta($"insert into {tabla} (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal, id_tipo_electiva) values ({clave}, '001', 2012, 2018, '2024-2025', 'S1', {materia}, {plan}, {tipo})")
    End Sub

    Private Class Electiva
        ''' <summary>
        ''' Holds every output of Consulta_Datos_Electiva_BD. Tipo and Nivel start at -1, and Edo
        ''' and Req at 9, so an assertion of 0 or of a named state shows the call wrote the field.
        ''' </summary>
        Public Ok, SinPre, Directa As Boolean, Rev As Integer, Nombre As String = "", Tipo As Short = -1, Nivel As Short = -1
        Public Edo As ForAll.EDOMATERIAKARDEX = CType(9, ForAll.EDOMATERIAKARDEX), Req As ForAll.REQUISITO = CType(9, ForAll.REQUISITO), MReq As String = ""
    End Class

    Private Function Consulta(clave As Integer, materia As String, tipo As Char) As Electiva
        Dim e As New Electiva
        ' The fields of e are passed ByRef, so the call writes straight into them; Ok takes its
        ' return value.
        e.Ok = f.Consulta_Datos_Electiva_BD(clave.ToString(), materia, bd.Conexion(), 2012, "001", 2018, tipo, e.Rev, e.Nombre, e.Tipo, e.Nivel, e.Edo, e.SinPre, e.Directa, e.Req, e.MReq, ciclo)
        Return e
    End Function

    <Fact>
    Public Sub ElectivaLibreCubiertaPorUnaOpcionDelKardex()
        ' Alumno 2001 reprobated 3002 in 2022-2023 and approved 3001 later, so 3001 is the option
        ' that covers 1591.
        Kardex(2001, 3002, "R", "2022-2023") : Kardex(2001, 3001, "A") : Kardex(2001, 1200, "A")
        Dim e = Consulta(2001, "1591", "L"c)
        Assert.True(e.Ok) : Assert.True(e.SinPre) : Assert.False(e.Directa)
        ' For a libre electiva, Nivel comes back 0.
        Assert.Equal(3001, e.Rev) : Assert.Equal("Fotografía", e.Nombre) : Assert.Equal(0S, e.Nivel)
        ' The Tipo taken from 3001's row (2 in the last column) names JALVIVIO.
        Assert.Equal("Materias JALVIVIO", f.RegresaNombreElectivaLibre(e.Tipo))
        ' La opción encontrada se marca pre-inscrita en la lista de opciones (solo ese renglón).
        Dim op = Function(o As String, pre As Boolean, ins As Boolean) New ForAll.MAT_ELECTIVASXOPCION("1591", "ELECTIVA LIBRE I", o, "", 11, pre, ins, 0)
        Dim lista As New ArrayList From {op("3002", False, False), op("3001", False, False)}
        ' With the third argument False, the matching row is marked pre-inscrita; the same list
        ' object comes back.
        Assert.Same(lista, f.Actualiza_List_Mat_Electivas_Opcion(lista, e.Rev.ToString(), False, True))
        Assert.Equal({op("3002", False, False), op("3001", True, False)}, lista.Cast(Of ForAll.MAT_ELECTIVASXOPCION))
        ' With True, the 3002 row is marked inscrita instead, and its pre-inscrita flag stays
        ' False.
        f.Actualiza_List_Mat_Electivas_Opcion(lista, "3002", True, True)
        Assert.Equal(op("3002", False, True), lista(0))
    End Sub

    <Fact>
    Public Sub ElectivaLibreDirectaOSinPreinscripcion()
        ' Aprobada en el ciclo que corre: pasa a la inscripción directa de otra opción.
        Kardex(2002, 3001, "A", "2024-2025", "S1") : Registro("AlumnosInscripciones", 2002, 3002, 1591, 4)
        ' The inscripción is stored with plan 1591 and tipo 4, and the result takes its option
        ' 3002 and its name.
        Dim e = Consulta(2002, "1591", "L"c)
        Assert.True(e.Ok) : Assert.True(e.Directa) : Assert.Equal(3002, e.Rev) : Assert.Equal("Francés", e.Nombre)
        ' Tipo 4, from the inscripción, names Tercer Idioma.
        Assert.Equal("Tercer Idioma", f.RegresaNombreElectivaLibre(e.Tipo))
        ' Sin opción cursada ni inscrita: directa y sin pre-inscripción si no la ha pre-inscrito.
        e = Consulta(2003, "1591", "L"c)
        ' Even with Ok False, the call writes Directa, SinPre and the NOLLEVADA state.
        Assert.False(e.Ok) : Assert.True(e.Directa) : Assert.True(e.SinPre) : Assert.Equal(ForAll.EDOMATERIAKARDEX.NOLLEVADA, e.Edo)
        ' The pre-inscripción alone turns Directa and SinPre False, while Ok stays False.
        Registro("AlumnosPre_Inscripciones", 2003, 3002, 1591, 4)
        e = Consulta(2003, "1591", "L"c)
        Assert.False(e.Ok) : Assert.False(e.Directa) : Assert.False(e.SinPre)
    End Sub

    <Fact>
    Public Sub ComplementariaYProfundizacionSegunKardexYRequisito()
        ' An option reprobated in an earlier ciclo still counts: Ok True, REPROBADA, and Nivel 12
        ' from the option row.
        Kardex(2004, 3101, "R")
        Dim e = Consulta(2004, "1600", "C"c)
        Assert.True(e.Ok) : Assert.Equal(ForAll.EDOMATERIAKARDEX.REPROBADA, e.Edo) : Assert.Equal(3101, e.Rev) : Assert.Equal(12S, e.Nivel)
        ' Approving 3102 in the current ciclo replaces 3101 as the result.
        Kardex(2004, 3102, "A", "2024-2025", "S1")
        e = Consulta(2004, "1600", "C"c)
        Assert.Equal(ForAll.EDOMATERIAKARDEX.APROBADA, e.Edo) : Assert.Equal("Finanzas", e.Nombre) : Assert.Equal(0S, e.Tipo)
        ' Sin opción cursada: el requisito 1200 debe estar aprobado.
        e = Consulta(2005, "1600", "C"c)
        ' The unmet requisito is reported as REPROBADA together with the requisito's name, and the
        ' electiva stays NOLLEVADA.
        Assert.False(e.Ok) : Assert.Equal(ForAll.REQUISITO.REPROBADA, e.Req) : Assert.Equal("Contabilidad", e.MReq) : Assert.Equal(ForAll.EDOMATERIAKARDEX.NOLLEVADA, e.Edo)
        Kardex(2005, 1200, "A")
        Assert.Equal(ForAll.REQUISITO.APROBADA, Consulta(2005, "1600", "C"c).Req)
        ' K: una opción reprobada no cuenta; dos, sí (reprobada, la más reciente).
        Kardex(2006, 3201, "R", "2022-2023")
        ' The single reprobated option, 3201, was in 2022-2023.
        e = Consulta(2006, "1604", "K"c)
        Assert.False(e.Ok) : Assert.Equal(ForAll.EDOMATERIAKARDEX.NOLLEVADA, e.Edo)
        ' 3202 is reprobated in 2023-2024, later than 3201's 2022-2023, so it becomes the result.
        Kardex(2006, 3202, "R")
        e = Consulta(2006, "1604", "K"c)
        Assert.True(e.Ok) : Assert.Equal(ForAll.EDOMATERIAKARDEX.REPROBADA, e.Edo) : Assert.Equal(3202, e.Rev) : Assert.Equal(13S, e.Nivel) : Assert.Equal(0S, e.Tipo)
        ' Consulta_MateriaRequisito_BD: siempre False; 3202 pide haber cursado 3201.
        Dim edo = ForAll.EDOMATERIAKARDEX.APROBADA, req = ForAll.REQUISITO.NO_NECESARIA, nombre = ""
        ' edo, req and nombre are shared ByRef outputs, so each mr call rewrites them.
        Dim mr = Function(clave As String, materia As String) f.Consulta_MateriaRequisito_BD(clave, materia, bd.Conexion(), 2012, "001", 2018, "K"c, edo, req, nombre)
        ' Alumno 2007 has no 3201 in the kardex, so req is REPROBADA and carries the requisito's
        ' name, Auditoría.
        Assert.False(mr("2007", "3202"))
        Assert.Equal(ForAll.REQUISITO.REPROBADA, req) : Assert.Equal("Auditoría", nombre) : Assert.Equal(ForAll.EDOMATERIAKARDEX.NOLLEVADA, edo)
        ' Alumno 2006 only reprobated 3201, and that meets a 'C' requisito.
        mr("2006", "3202") : Assert.Equal(ForAll.REQUISITO.APROBADA, req)
        ' 1591 has no requisito row.
        mr("2006", "1591") : Assert.Equal(ForAll.REQUISITO.NO_NECESARIA, req)
    End Sub

    <Fact>
    Public Sub RequisitosDeUnaOpcionElectiva()
        ' One connection serves every call, and the test ends by checking it was left Closed.
        Dim c = bd.Conexion()
        Const pre = "Para preinscribir esta materia, es necesario haber cursado o estar preinscrito en la materia de Auditoría"
        Const ins = "Para inscribir esta materia, es necesario haber cursado o estar inscrito en la materia de Auditoría"
        ' Returns an empty string when the requisito is met and the message otherwise; the Boolean
        ' picks inscripción (True) or pre-inscripción (False).
        Dim req = Function(opcion As String, clave As String, son As Boolean) f.ValidaRequisitosOpcion(opcion, clave, "001", "2012", "2018", ciclo, son, c)
        ' Gives 2008's pre-inscribed options in the current ciclo, or Nothing when there are none.
        Dim opciones = Function() CType(f.Retorna_Opciones_Electivas_X_Clave_Unica_BD("2008", "001", "2012", "2018", ciclo, False, c, ""), DataTable)
        Assert.Equal({pre, ins}, {req("3202", "2008", False), req("3202", "2008", True)})
        Assert.Null(opciones())
        ' Pre-inscrita la 3201 en el ciclo: basta para pre-inscribir, no para inscribir.
        Registro("AlumnosPre_Inscripciones", 2008, 3201, 1604, 0) : Registro("AlumnosPre_Inscripciones", 2008, 3001, 1591, 2)
        ' Both come back, 3001 before 3201.
        Assert.Equal({"3001", "3201"}, opciones().Rows.Cast(Of DataRow).Select(Function(r) r("clave_opcion").ToString()))
        Assert.Equal({"", ins}, {req("3202", "2008", False), req("3202", "2008", True)})
        ' Aprobada en el kardex basta para ambos; una opción sin requisitos pasa.
        Kardex(2009, 3201, "R", "2022-2023") : Kardex(2009, 3201, "A")
        ' 3201 was reprobated and then approved a ciclo later; the query returns both kardex rows,
        ' R before A.
        Dim k As DataTable = f.RegresaMateriaKardex_x_ClaveUnica3BD("2009", "3201", "001", "2012", "2018", c)
        Assert.Equal({"R", "A"}, k.Rows.Cast(Of DataRow).Select(Function(r) r("estado_materia").ToString()))
        ' An approval meets both requisito kinds, and 3001, which has no requisito, passes for
        ' 2008.
        Assert.Equal({"", ""}, {req("3202", "2009", True), req("3001", "2008", False)})
        Assert.Equal(ConnectionState.Closed, c.State)
    End Sub

    <Fact>
    Public Sub ElectivasPorDepartamentoYProfundizacionAdelantada()
        Dim materias As ArrayList = Nothing
        ' Given a list holding "x", the call fills materias with 11 entries and returns
        ' ELECTIVASXDPTO items.
        Dim lista = f.Genera_Lelectivasxdpto(New ArrayList From {"x"}, materias)
        Assert.Equal(11, materias.Count) : Assert.IsType(Of ForAll.ELECTIVASXDPTO)(lista(0))
        ' Reads the clave_departamento of the 1591 entry for one carrera: 11 for 001, 13 for 004
        ' and 12 for PSICOLOGIA.
        Dim nivel = Function(dpto As String) lista.Cast(Of ForAll.ELECTIVASXDPTO).First(Function(x) x.clave_materia = "1591" AndAlso x.clave_carrera = dpto).clave_departamento
        Assert.Equal({11S, 13S, 12S}, {nivel("001"), nivel("004"), nivel(ForAll.PSICOLOGIA)})
        ' 1604 necesita la 1600 en el kardex (su revalidada) o pre-inscrita (la otra clave del renglón).
        Dim kardex = NivelesPruebas.Tabla({"clave_materia", "clave_materia_revalidada"}, {"1200", "0"}, {"1600", "3101"}, {"1600", "3102"})
        Dim pre As New ArrayList
        ' Each pair is a pre-inscrita clave and the other clave of its row: 3202 with 1604, and
        ' 3102 with 1600.
        For Each par In {({"3202", "1604"}), ({"3102", "1600"})}
            pre.Add(New ForAll.MAT_PRE_INSCRITAA(par(0), "", "", ForAll.AREAS.TEC, par(1), ForAll.TIPO_MODALIDAD_PRE.NORMAL, 1, 12,
                                                 ForAll.TIPOMATERIAS.OBLI_NCO, 0, "A"c, ForAll.ELECTIVA_LIBRE.NO_APLICA, "", 0, False, False))
        Next
        ' "-" marks any output the call leaves untouched.
        Dim enKardex = "-", enPre = "-"
        Assert.True(f.Valida_Caso_Adelantada_Electiva_Profundizacion("1604", kardex, pre, enKardex, enPre))
        ' Of the two kardex rows for 1600, the first revalidada (3101) is returned, and the
        ' pre-inscrita 3102 is found through its other clave, 1600.
        Assert.Equal("3101", enKardex) : Assert.Equal("3102", enPre)
        enKardex = "-" : enPre = "-"
        ' For 1600 itself the call still returns True but writes neither output.
        Assert.True(f.Valida_Caso_Adelantada_Electiva_Profundizacion("1600", kardex, pre, enKardex, enPre))
        Assert.Equal("-", enKardex) : Assert.Equal("-", enPre)
    End Sub
End Class
