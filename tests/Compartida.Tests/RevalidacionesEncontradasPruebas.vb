Imports E = Compartida.ForAll.EDOMATERIAS
Imports TM = Compartida.ForAll.TIPOS_MATERIAS
Imports Modal = Compartida.ForAll.TIPO_MODALIDAD_PRE
Imports MP = Compartida.ForAll.MAT_PRE_INSCRITAA
Imports MRU = Compartida.ForAll.MAT_REV_USADAA
Imports MI = Compartida.ForAll.MAT_INSCRITAA
Imports EI = Compartida.ForAll.EDO_INSCRIPCION
Imports TMat = Compartida.ForAll.TIPOMATERIAS

''' <summary>
''' la lista de revalidaciones encontradas (ArrayList de ForAll.MAT_REV_USADAA) y el catálogo
''' de revalidaciones (ArrayList de ForAll.MAT_REVALIDADAA).
''' </summary>
Public Class RevalidacionesEncontradasPruebas
    Private ReadOnly f As New ForAll()

    ''' <summary>
    ''' Builds a found pair where Clave is the subject taken and CLaveRevalidada the plan subject it
    ''' stands for; the type is fixed to OBLIGATORIA and the pair is not inclusive, so tests vary
    ''' only the keys and the state.
    ''' </summary>
    Private Shared Function Rev(clave As String, claveRevalidada As String, edo As E) As MRU
        Return New MRU(clave, claveRevalidada, edo, TM.OBLIGATORIA, False)
    End Function

    Private Shared Function Par(l As ArrayList, i As Integer) As MRU
        Return CType(l(i), MRU)
    End Function

    Private Shared Function Estados(l As ArrayList) As E()
        Return l.Cast(Of MRU)().Select(Function(r) r.Estado()).ToArray()
    End Function

    ''' <summary>
    ''' Renders the list in order as Clave&gt;CLaveRevalidada joined by commas, for example
    ''' "2050&gt;1003,2060&gt;1004", so one string checks both the order and the keys.
    ''' </summary>
    Private Shared Function Pares(l As ArrayList) As String
        Return String.Join(",", l.Cast(Of MRU)().Select(Function(r) r.Clave() & ">" & r.CLaveRevalidada()))
    End Function

    ''' <summary>
    ''' Only the first two keys vary between tests; every other constructor argument is fixed.
    ''' </summary>
    Private Shared Function Pre(clave As String, plan As String) As MP
        Return New MP(clave, "01/08/2024", "alumnos", ForAll.AREAS.TEC, plan, Modal.REV_NORMAL, 1, 3,
                                            TMat.OBLI_NCO, 0, "X"c, ForAll.ELECTIVA_LIBRE.NO_APLICA, "0", TM.OBLIGATORIA, False, False)
    End Function

    ''' <summary>
    ''' Builds an INSCRITA enrolment; Inscrita("1003", "2050", REV_NORMAL) describes a subject
    ''' enrolled through revalidation with 2050 taken.
    ''' </summary>
    Private Shared Function Inscrita(plan As String, revalidada As String, modalidad As Modal) As MI
        Return New MI(plan, 1, revalidada, modalidad, 3, TMat.OBLI_NCO, EI.INSCRITA, "", "A1", 1)
    End Function

    <Fact>
    Public Sub RegistrarYConsultarRevalidacionesEncontradas()
        ' Starts from Nothing: Inserta_lMatRevalidadas_Encontradas creates the list on the first
        ' call, so its result must be reassigned each time.
        Dim revs As ArrayList = Nothing
        revs = f.Inserta_lMatRevalidadas_Encontradas("2050", "1003", E.REV_CUR, revs, TM.OBLIGATORIA, 2006, False)
        revs = f.Inserta_lMatRevalidadas_Encontradas("2060", "1004", E.PRE, revs, TM.OPTATIVA, 2006, True)
        revs = f.Inserta_lMatRevalidadas_Encontradas("2070", "1005", E.NOB, revs, TM.E_LIBRE, 2012, False)
        ' Entries keep insertion order.
        Assert.Equal("2050>1003,2060>1004,2070>1005", Pares(revs))
        ' The plan year argument is stored per entry, here 2012 for the third call.
        Assert.Equal("2012", CStr(Par(revs, 2).Plan()))
        Assert.Equal(TM.OPTATIVA, Par(revs, 1).TipoMateria())
        Assert.True(Par(revs, 1).incluyente())
        ' A newly registered entry starts as not used.
        Assert.False(Par(revs, 1).Usada())

        ' Por clave llevada (Clave) o por clave del plan revalidada (CLaveRevalidada).
        Assert.True(f.Existe_Materia_lmaterias_revalidadas_encontradas("2060", revs))
        ' This lookup matches only the taken key, so the plan key 1004 is not found.
        Assert.False(f.Existe_Materia_lmaterias_revalidadas_encontradas("1004", revs))
        ' The "2" variant, Busca_Materia_Revalidada_encontrada and the _electivas variant match
        ' only the plan key.
        Assert.True(f.Existe_Materia_lmaterias_revalidadas_encontradas2("1004", revs))
        Assert.False(f.Existe_Materia_lmaterias_revalidadas_encontradas2("2060", revs))
        Assert.True(f.Busca_Materia_Revalidada_encontrada("1005", revs))
        Assert.False(f.Busca_Materia_Revalidada_encontrada("2070", revs))
        Assert.True(f.Existe_Materia_lmaterias_revalidadas_encontradas_electivas("1003", revs))
        Assert.False(f.Existe_Materia_lmaterias_revalidadas_encontradas_electivas("2050", revs))

        ' Changes the 2060>1004 entry found by its plan key from PRE to CUR and leaves the other
        ' states as they were.
        revs = f.Actualiza_edo_lmaterias_revalidadas(revs, "1004", E.CUR)
        Assert.Equal({E.REV_CUR, E.CUR, E.NOB}, Estados(revs))

        revs = f.Inserta_Materia_lmaterias_revalidadas(revs, "2080", "1006", E.PRE, TM.OBLIGATORIA, False)
        ' Re-inserting the existing pair 2060>1004 leaves the list unchanged; only 2080>1006 is
        ' appended.
        revs = f.Inserta_Materia_lmaterias_revalidadas(revs, "2060", "1004", E.PRE, TM.OBLIGATORIA, False)
        Assert.Equal("2050>1003,2060>1004,2070>1005,2080>1006", Pares(revs))
    End Sub

    <Fact>
    Public Sub InsertaPar_AgregaSoloParesQueNoEstan()
        Dim revs As New ArrayList
        ' On an empty list, the pair is stored with the given state, type and inclusive flag.
        revs = f.Inserta_Materia_lmaterias_revalidadas(revs, "2050", "1003", E.REV_CUR, TM.E_LIBRE, True)
        Assert.Equal("2050>1003", Pares(revs))
        Assert.Equal(E.REV_CUR, Par(revs, 0).Estado())
        Assert.Equal(TM.E_LIBRE, Par(revs, 0).TipoMateria())
        Assert.True(Par(revs, 0).incluyente())
        ' Unlike Inserta_lMatRevalidadas_Encontradas, this function returns Nothing for a Nothing
        ' list instead of creating one.
        Assert.Null(f.Inserta_Materia_lmaterias_revalidadas(Nothing, "2050", "1003", E.REV_CUR, TM.E_LIBRE, True))

        ' These are added directly, so the duplicate check below runs against pairs that are not
        ' the first element.
        revs.Add(Rev("2060", "1004", E.CUR))
        revs.Add(Rev("2070", "1005", E.CUR))
        ' El par repetido (no el primero) no se agrega; otra pareja con la misma clave sí.
        revs = f.Inserta_Materia_lmaterias_revalidadas(revs, "2070", "1005", E.PRE, TM.OBLIGATORIA, False)
        revs = f.Inserta_Materia_lmaterias_revalidadas(revs, "2070", "1006", E.PRE, TM.OBLIGATORIA, False)
        revs = f.Inserta_Materia_lmaterias_revalidadas(revs, "2080", "1004", E.PRE, TM.OBLIGATORIA, False)
        ' Only an exact match on both keys blocks an insert: 2070>1006 and 2080>1004 each share
        ' one key with an existing pair and are appended.
        Assert.Equal("2050>1003,2060>1004,2070>1005,2070>1006,2080>1004", Pares(revs))
        ' The existing 2070>1005 keeps CUR; the PRE passed with the duplicate is not applied.
        Assert.Equal(E.CUR, Par(revs, 2).Estado())
    End Sub

    <Fact>
    Public Sub Existe_ReglasDeClaveYEstado()
        ' These states count as not pre-enrolled; PRE, CUR, REV_CUR, SDE, AUTO and the approved
        ' states do not.
        Dim noPre = {E.NOB, E.NOC, E.NOP, E.PCU, E.REP, E.SIG, E.RC2}
        For Each edo As E In [Enum].GetValues(GetType(E))
            ' Key 1003 appears once as a taken key (1003>9999) and once as a plan key (2050>1003),
            ' both with the looped state, next to an unrelated PRE entry.
            Dim revs As New ArrayList From {Rev("2060", "1004", E.PRE), Rev("1003", "9999", edo), Rev("2050", "1003", edo)}
            ' The NOPREINSCRITA search is True exactly for the states in noPre, and the
            ' PREINSCRITA search is True exactly for PRE.
            Assert.Equal(noPre.Contains(edo), f.Existe_Materia_lmaterias_revalidadas("1003", revs, ForAll.EDOBUSCAPRE.NOPREINSCRITA))
            Assert.Equal(edo = E.PRE, f.Existe_Materia_lmaterias_revalidadas("1003", revs, ForAll.EDOBUSCAPRE.PREINSCRITA))
            ' Looks up 2050, which appears only as a taken key, against the two given states, so
            ' it is True only for CUR or REV_CUR.
            Assert.Equal(edo = E.CUR OrElse edo = E.REV_CUR,
                         f.Existe_Materia_lmaterias_revalidadas2("2050", revs, E.CUR, E.REV_CUR))
        Next
        ' Nothing and an empty list behave alike: every lookup returns False.
        For Each vacia In {Nothing, New ArrayList}
            Assert.False(f.Existe_Materia_lmaterias_revalidadas("1003", vacia, ForAll.EDOBUSCAPRE.PREINSCRITA))
            Assert.False(f.Existe_Materia_lmaterias_revalidadas2("1003", vacia, E.CUR, E.CUR))
            Assert.False(f.Existe_Materia_lmaterias_revalidadas_encontradas("1003", vacia))
            Assert.False(f.Busca_Materia_Revalidada_encontrada("1003", vacia))
        Next
    End Sub

    <Fact>
    Public Sub ExistenMaterias2_CuentaCoincidenciasContraLasIniciales()
        ' The result is True when every key of the first list appears in the second, whatever the
        ' states: A and B are both in bac (A with a different state, plus an extra C), but B is
        ' missing from ac.
        Dim ab As New ArrayList From {New ForAll.MAT_REV_PRE("A", E.PRE), New ForAll.MAT_REV_PRE("B", E.CUR)}
        Dim bac As New ArrayList From {New ForAll.MAT_REV_PRE("B", E.PRE), New ForAll.MAT_REV_PRE("A", E.NOC), New ForAll.MAT_REV_PRE("C", E.PRE)}
        Dim ac As New ArrayList From {New ForAll.MAT_REV_PRE("A", E.PRE), New ForAll.MAT_REV_PRE("C", E.PRE)}
        Assert.True(f.Existen_Materias_lmaterias_revalidadas2(ab, bac))
        Assert.False(f.Existen_Materias_lmaterias_revalidadas2(ab, ac))
        Assert.False(f.Existen_Materias_lmaterias_revalidadas2(ab, Nothing))
        ' An empty or Nothing first list has nothing to match, so it gives True; a Nothing second
        ' list with a non-empty first list gives False.
        Assert.True(f.Existen_Materias_lmaterias_revalidadas2(New ArrayList, ac))
        Assert.True(f.Existen_Materias_lmaterias_revalidadas2(Nothing, ac))
    End Sub

    <Fact>
    Public Sub ActualizaEstados_PorClaveYDesdeInscritas()
        Dim revs As New ArrayList From {Rev("2050", "1003", E.PRE), Rev("1003", "1009", E.NOB),
                                        Rev("2070", "1005", E.NOB)}
        ' Todas las coincidencias por cualquiera de las dos claves, en su lugar.
        Assert.Same(revs, f.Actualiza_edo_lmaterias_revalidadas(revs, "1003", E.CUR))
        ' The same list object is updated: 2050>1003 (matched by plan key) and 1003>1009 (matched
        ' by taken key) both become CUR, and the keys themselves are unchanged.
        Assert.Equal({E.CUR, E.CUR, E.NOB}, Estados(revs))
        Assert.Equal("2050>1003,1003>1009,2070>1005", Pares(revs))

        ' Desde inscritas: REV_CUR si la inscrita viene de revalidación, CUR si no.
        revs = New ArrayList From {Rev("2050", "1003", E.PRE), Rev("1001", "1008", E.NOB),
                                   Rev("2070", "1005", E.NOB)}
        ' 1001 is enrolled normally and 1003 through revalidation with 2050 taken.
        Dim inscritas As New ArrayList From {Inscrita("1001", "1001", Modal.NORMAL), Inscrita("1003", "2050", Modal.REV_NORMAL)}
        revs = f.Actualiza_Edo_lMateriasRevalidadasEncontradas_de_MateriasInscritas(revs, inscritas)
        ' 2050>1003 matches the revalidated enrolment and becomes REV_CUR; 1001>1008 shares key
        ' 1001 with the normal enrolment and becomes CUR; 2070>1005 matches neither and keeps NOB.
        Assert.Equal({E.REV_CUR, E.CUR, E.NOB}, Estados(revs))
        Assert.Equal("2050>1003,1001>1008,2070>1005", Pares(revs))
        ' A Nothing list gives Nothing back.
        Assert.Null(f.Actualiza_Edo_lMateriasRevalidadasEncontradas_de_MateriasInscritas(Nothing, inscritas))
    End Sub

    <Fact>
    Public Sub BuscaYCuentaRevalidaciones_DeUnaClaveDelPlan()
        ' Plan key 1003 is revalidated by two taken subjects, 2050 and 2051; 1005 is taken under
        ' its own key.
        Dim revs As New ArrayList From {Rev("2050", "1003", E.PRE), Rev("2051", "1003", E.PRE),
                                        Rev("1005", "1005", E.CUR)}
        Dim llevada As String = "sin cambio", modalidad = Modal.NORMAL
        Assert.True(f.Buscar_Revalidada_list_mat_revalidadas_encontrada2(revs, "1003", llevada, modalidad))
        ' The first pair for 1003 in list order supplies the taken key, and the modality becomes
        ' REV_NORMAL.
        Assert.Equal("2050", llevada)
        Assert.Equal(Modal.REV_NORMAL, modalidad)
        llevada = "sin cambio"
        Assert.True(f.Buscar_Revalidada_list_mat_revalidadas_encontrada2(revs, "1005", llevada, modalidad))
        ' When the taken key equals the plan key, the search succeeds but llevada is left as it
        ' was.
        Assert.Equal("sin cambio", llevada)
        modalidad = Modal.NORMAL
        Assert.False(f.Buscar_Revalidada_list_mat_revalidadas_encontrada2(revs, "2050", llevada, modalidad))
        ' 2050 appears only as a taken key, so searching for it as a plan key fails and leaves the
        ' modality unchanged.
        Assert.Equal(Modal.NORMAL, modalidad)

        ' Dos cursos para una clave del plan: cuenta cuántos están preinscritos con ella.
        Dim preinscritas As New ArrayList From {Pre("1001", "1001"), Pre("2051", "1003"), Pre("2050", "1003"), Pre("2050", "1009")}
        ' For 1003, the items 2051/1003 and 2050/1003 both correspond to pairs of 1003, while
        ' 2050/1009 and 1001/1001 do not, so the count is 2.
        Assert.Equal(2S, f.Existe_Numero_lmaterias_revalidadas_encontradas("1003", revs, preinscritas))
        Assert.Equal(0S, f.Existe_Numero_lmaterias_revalidadas_encontradas("1005", revs, preinscritas))
        ' Nothing lists give 0.
        Assert.Equal(0S, f.Existe_Numero_lmaterias_revalidadas_encontradas("1003", Nothing, Nothing))

        ' Nombres: solo pares con otra clave llevada; la misma clave marca encontrada sin nombre.
        Dim materias As New ArrayList From {New ForAll.MATERIAS(2050, "Cálculo I", "", 2, 8, 1, ForAll.AREAS.TEC, 1),
                                            New ForAll.MATERIAS(2051, "Cálculo A", "", 2, 8, 1, ForAll.AREAS.TEC, 1)}
        Dim encontro As Boolean = False
        ' Each name comes from the MATERIAS entry whose key is the taken key of a 1003 pair,
        ' followed by vbNewLine, in pair order.
        Assert.Equal("Cálculo I" & vbNewLine & "Cálculo A" & vbNewLine, f.Regresa_NombresMateriasRevalidar(revs, "1003", materias, encontro))
        encontro = False
        Assert.Equal("", f.Regresa_NombresMateriasRevalidar(revs, "1005", materias, encontro))
        ' The only 1005 pair has the same key on both sides, so no name is added but encontro is
        ' set to True.
        Assert.True(encontro)
    End Sub

    <Fact>
    Public Sub ActualizaClaveMateriaRevalidada_LigaSoloLaPreinscritaDeLaMateriaLlevada()
        ' The second enrolment has plan and taken key 2050 and the state SOLICITA_BAJA, which the
        ' call below is expected to copy into edo.
        Dim inscritas As New ArrayList From {Inscrita("1001", "1001", Modal.NORMAL),
                                             New MI("2050", 1, "2050", Modal.REV_NORMAL, 3, TMat.OBLI_NCO, EI.SOLICITA_BAJA, "", "A1", 1)}
        Dim listas(2) As ArrayList
        ' Three identical copies, so each of the three list arguments is checked on its own.
        For k As Integer = 0 To 2
            listas(k) = New ArrayList From {Pre("1002", "1002"), Pre("2050", "2050"), Pre("1004", "1004")}
        Next
        Dim revs As New ArrayList From {Rev("2070", "1005", E.NOB), Rev("2050", "1003", E.PRE)}
        Dim edo = EI.INSCRITA

        ' The pair 2050>1003 already exists in PRE, so revs is left unchanged and, in each list,
        ' only the 2050 item gets ClaveMateriaPlan 1003.
        f.Actualiza_ClaveMateria_Revalidada("1003", "2050", edo, inscritas, listas(0), revs, listas(1), listas(2), TM.OBLIGATORIA, False)
        Assert.Equal(EI.SOLICITA_BAJA, edo)
        Assert.Equal("2070>1005,2050>1003", Pares(revs))
        For Each l In listas
            Assert.Equal({"1002", "1003", "1004"}, l.Cast(Of MP)().Select(Function(m) m.ClaveMateriaPlan()).ToArray())
        Next

        ' Sin el par todavía: se registra y, como no está en PRE, no se liga ninguna preinscrita.
        revs = New ArrayList From {Rev("2070", "1005", E.NOB)}
        listas(0) = New ArrayList From {Pre("1002", "1002"), Pre("2050", "2050")}
        edo = EI.INSCRITA
        ' The two trailing lists are Nothing here, and the call still registers the pair.
        f.Actualiza_ClaveMateria_Revalidada("1003", "2050", edo, inscritas, listas(0), revs, Nothing, Nothing, TM.OPTATIVA, True)
        Assert.Equal("2070>1005,2050>1003", Pares(revs))
        ' The new pair takes the type passed in, OPTATIVA.
        Assert.Equal(TM.OPTATIVA, Par(revs, 1).TipoMateria())
        ' Because the new pair is not in PRE, the 2050 item in listas(0) keeps its key.
        Assert.Equal("1002,2050", String.Join(",", listas(0).Cast(Of MP)().Select(Function(m) m.ClaveMateriaPlan())))
    End Sub

    <Fact>
    Public Sub RegistraRevalidaciones_DesdeKardexYDesdeElCatalogo()
        ' A minimal kardex with the four columns the update reads: 2050 is present but not
        ' approved, and 2060 is approved.
        Dim kardex As New DataSet
        Dim t = kardex.Tables.Add()
        t.Columns.Add("clave_materia", GetType(String))
        t.Columns.Add("estado_materia", GetType(String))
        t.Columns.Add("numero_oportunidad", GetType(Short))
        t.Columns.Add("clave_tipo_examen", GetType(Short))
        t.Rows.Add("2050", "R", 1, 1)
        t.Rows.Add("2060", "A", 1, 1)
        Dim revs As New ArrayList From {Rev("2090", "1009", E.CUR)}
        Dim edo = E.NOB, esta As Boolean = False

        ' No aprobada pero en el kardex: REV_CUR, y el par se registra como NOC.
        Assert.Equal("", f.Actualiza_List_Mat_Revalidadas_Encontrada("1003", kardex, "2050", edo, esta, revs, TM.OBLIGATORIA))
        Assert.Equal(E.REV_CUR, edo)
        Assert.True(esta)
        ' PRE se queda PRE; aprobada no se registra.
        edo = E.PRE
        ' 2070 is not in the kardex: the state stays PRE and the pair is still appended.
        f.Actualiza_List_Mat_Revalidadas_Encontrada("1004", kardex, "2070", edo, esta, revs, TM.OBLIGATORIA)
        Assert.Equal(E.PRE, edo)
        edo = E.CUR
        ' 2060 is approved, so no 1006>2060 pair is added and CUR stays.
        f.Actualiza_List_Mat_Revalidadas_Encontrada("1006", kardex, "2060", edo, esta, revs, TM.OBLIGATORIA)
        Assert.Equal(E.CUR, edo)
        Assert.Equal("2090>1009,1003>2050,1004>2070", Pares(revs))
        ' New pairs are stored as the first argument > taken key with state NOC, while the
        ' existing 2090>1009 keeps CUR.
        Assert.Equal({E.CUR, E.NOC, E.NOC}, Estados(revs))

        ' Catálogo: la última revalidación de la materia llevada en el último plan gana.
        Dim catalogo As New ArrayList From {New ForAll.MAT_REVALIDADAA(1003, 2050, "2006", 1, False), New ForAll.MAT_REVALIDADAA(1007, 2055, "2006", 1, False),
                                            New ForAll.MAT_REVALIDADAA(1004, 2050, "2006", 2, True), New ForAll.MAT_REVALIDADAA(1005, 2050, "1999", 1, False)}
        revs = New ArrayList
        ' For taken key 2050 in plan 2006, 1003 and 1004 match (1005 is in plan 1999 and 1007 has
        ' another taken key); each match is registered as REV_CUR, and the last one, 1004, is
        ' returned.
        Assert.Equal("1004", f.BuscaMateriaRevalidada_MateriaAutorizada_Cargar(catalogo, "2050", 2006, "ING", revs))
        Assert.Equal("2050>1003,2050>1004", Pares(revs))
        Assert.Equal({E.REV_CUR, E.REV_CUR}, Estados(revs))
        Assert.Equal(TM.OPTATIVA, Par(revs, 1).TipoMateria())
        Assert.Equal("2006", CStr(Par(revs, 1).Plan()))
        Assert.Equal("2099", f.BuscaMateriaRevalidada_MateriaAutorizada_Cargar(catalogo, "2099", 2006, "ING", revs))
        Assert.Equal("2050", f.BuscaMateriaRevalidada_MateriaAutorizada_Cargar(Nothing, "2050", 2006, "ING", revs))
        ' With no match, or with a Nothing catalog, the taken key itself is returned and nothing
        ' is added.
        Assert.Equal(2, revs.Count)
    End Sub

    <Fact>
    Public Sub ValidaEdoMateria_SoloInsertaLosEstadosSinCursoNiAprobacion()
        Dim nada = {E.AP1, E.AP2, E.AP3, E.CUR, E.RC2,
                    E.REV_CUR, E.SDE, E.PRE}
        For Each edo As E In [Enum].GetValues(GetType(E))
            ' INSERTA is expected only for NOC, REP, PCU, NOP, NOB, SIG and AUTO.
            Assert.Equal(If(nada.Contains(edo), ForAll.PROCESOMATERIA.NADA, ForAll.PROCESOMATERIA.INSERTA), f.Valida_EdoMateria_Insertar_ListaRevalidaciones(edo))
        Next
    End Sub
End Class
