Imports E = Compartida.ForAll.EDOMATERIAS
Imports TM = Compartida.ForAll.TIPOS_MATERIAS
Imports Modal = Compartida.ForAll.TIPO_MODALIDAD_PRE
Imports LM = Compartida.ForAll.LMATERIAS
Imports MP = Compartida.ForAll.MAT_PRE_INSCRITAA
Imports MRU = Compartida.ForAll.MAT_REV_USADAA
Imports MI = Compartida.ForAll.MAT_INSCRITAA
Imports EI = Compartida.ForAll.EDO_INSCRIPCION
Imports TMat = Compartida.ForAll.TIPOMATERIAS

''' <summary>
''' la lista de materias preinscritas (ArrayList de ForAll.MAT_PRE_INSCRITAA).
''' </summary>
Public Class ListaPreinscritasPruebas
    ''' <summary>
    ''' Every test calls the list routines through this ForAll instance. xUnit builds a new instance
    ''' of the test class for each test, so no state carries over from one test to the next.
    ''' </summary>
    Private ReadOnly f As New ForAll()

    ''' <summary>
    ''' Builds a preinscribed entry directly, without Inserta_materia_lMaterias, so tests can seed
    ''' lists with known keys. clave is the subject's own key and plan its plan key. revNormal
    ''' becomes ClaveMateriaRevalidacionNormal, with "0" when there is none. autorizada is the value
    ''' that Busca_Esta_PreInscrita_y_Regresa_Edo_Materia later copies out.
    ''' </summary>
    Private Shared Function Pre(clave As String, plan As String, Optional revNormal As String = "0", Optional autorizada As Short = 0) As MP
        Return New MP(clave, "01/08/2024", "alumnos 1234", ForAll.AREAS.TEC, plan, Modal.NORMAL, 1, 3,
                                            TMat.OBLI_NCO, autorizada, "X"c, ForAll.ELECTIVA_LIBRE.MAT_FACULTAD, revNormal, TM.OBLIGATORIA, False, False)
    End Function

    ''' <summary>
    ''' The cast throws if the element is not a MAT_PRE_INSCRITAA, so a wrong element type fails the
    ''' test at this point.
    ''' </summary>
    Private Shared Function Item(l As ArrayList, i As Integer) As MP
        Return CType(l(i), MP)
    End Function

    ''' <summary>
    ''' Renders a list as "own/plan" pairs in list order; for example, Pre("2050", "1003") yields
    ''' "2050/1003". One string assertion can then check order and both keys at once. A list that is
    ''' Nothing, or that holds any other element type, throws here.
    ''' </summary>
    Private Shared Function Claves(l As ArrayList) As String
        Return String.Join(",", l.Cast(Of MP)().Select(Function(m) m.ClaveMateria & "/" & m.ClaveMateriaPlan))
    End Function

    ''' <summary>Preinscribe como lo hace el programa: lista normal o por sesión.</summary>
    Private Function Preinscribe(ByRef lista As ArrayList, clave As String, plan As String, Optional intermedia As String = "0", Optional incluyente As Boolean = False,
                                 Optional tipo As LM = LM.PRE_INSCRITAS, Optional sesion As ArrayList = Nothing,
                                 Optional revalidadas As ArrayList = Nothing, Optional ByRef todas As ArrayList = Nothing) As Boolean
        ' The electives list is built fresh on every call, so separate insertions never share it.
        Dim elect As New ArrayList From {New ForAll.MAT_ELECTIVASXOPCION("1010", "Electiva", clave, "Opción", 3, False, False, EI.INSCRITA)}
        ' lista and todas are ByRef because the routine can create the list when it is Nothing and
        ' can empty todas. The asserted fields show how the arguments map: "alumnos" and "1234"
        ' become Autorizo "alumnos 1234", 4 becomes Nivel, 2 becomes NumOportunidad, 1 becomes
        ' Autorizada, and the True after incluyente becomes Modular.
        Return f.Inserta_materia_lMaterias(tipo, clave, lista, ForAll.AREAS.HUM, plan, intermedia, Modal.REV_NORMAL, 4, TMat.OPTA_NCO, 1, 2,
                                           elect, 1, "alumnos", "1234", revalidadas, TM.OPTATIVA, incluyente, True, sesion, todas)
    End Function

    <Fact>
    Public Sub Preinscribir_Consultar_y_Borrar_VariasMaterias()
        ' The list starts as Nothing, so the first insertion must create it through the ByRef
        ' parameter.
        Dim lista As ArrayList = Nothing
        ' todas is seeded with a stale string, and after a normal insertion it comes back empty.
        Dim todas As New ArrayList From {"vieja"}
        Assert.True(Preinscribe(lista, "1001", "1001", todas:=todas))
        Assert.Empty(todas)
        Assert.True(Preinscribe(lista, "1002", "1002"))
        ' intermedia "2050" becomes the revalidation key, which is why Esta_PreInscrita(2050)
        ' below is True for the entry whose own key is 2050 and whose plan key is 1003.
        Assert.True(Preinscribe(lista, "2050", "1003", intermedia:="2050"))
        ' The count comes back as a Short, hence the 3S literal.
        Assert.Equal(3S, f.RegresaNumMateriasPreinscritas(lista))
        Assert.Equal("1001/1001,1002/1002,2050/1003", Claves(lista))

        Assert.True(f.Esta_Materia_Lista_PreInscritas(lista, "1003"))
        Assert.True(f.ValidarMateriaPreInscrita(lista, "2050"))
        ' Busca_Clave_materia_Plan_list_mat_presinscritas maps the own key 2050 to its plan key
        ' 1003.
        Assert.Equal("1003", f.Busca_Clave_materia_Plan_list_mat_presinscritas(lista, "2050"))
        Assert.True(f.Esta_PreInscrita(2050, lista))

        Dim revalidadas As New ArrayList, elect As New ArrayList, [error] As String = ""
        ' Elimina_materia_lMaterias returns the resulting list, so the caller must reassign it.
        ' PREINSCRITAS_ENCONTRADA removes the entry whose own key is 1002 and leaves error empty.
        lista = f.Elimina_materia_lMaterias(LM.PREINSCRITAS_ENCONTRADA, "1002", lista, elect, revalidadas, [error])
        Assert.Equal("", [error])
        Assert.Equal("1001/1001,2050/1003", Claves(lista))

        Dim inicial As ArrayList = Nothing
        ' The routine fills the ByRef inicial and returns that same reference.
        Dim regresada As ArrayList = f.Genera_lMateria_PreInscrita_Inicial(lista, inicial)
        Assert.Same(inicial, regresada)
        ' The copy keeps the order and keys of the source, but every copy has TipoMateria
        ' NO_VALIDO. Entry 1 of the source still reports OPTA_NCO, so building the copy leaves the
        ' source entries untouched.
        Assert.Equal(Claves(lista), Claves(inicial))
        Assert.All(inicial.Cast(Of MP)(), Sub(m) Assert.Equal(TMat.NO_VALIDO, m.TipoMateria()))
        Assert.Equal(TMat.OPTA_NCO, Item(lista, 1).TipoMateria())
    End Sub

    <Fact>
    Public Sub Inserta_GuardaLosDatosYRechazaPlanRepetidoSalvoIncluyente()
        Dim lista As New ArrayList From {Pre("1001", "1001"), Pre("1002", "1002"), Pre("1005", "1005")}
        ' Plan 1002 is already in the list, so the insert returns False and the count stays at 3.
        Assert.False(Preinscribe(lista, "2050", "1002"))
        Assert.Equal(3, lista.Count)
        ' The same plan is accepted when incluyente is True, and the new entry is appended at
        ' index 3.
        Assert.True(Preinscribe(lista, "2050", "1002", intermedia:="3070", incluyente:=True))
        Assert.Equal(4, lista.Count)

        Dim m As MP = Item(lista, 3)
        ' The area is compared through CInt because it is joined into the expected string as a
        ' number. Fecha must equal today's short date, so the insert stamps the current date.
        Assert.Equal(String.Join("|", "2050", "1002", "3070", "alumnos 1234", Today.ToShortDateString(), CInt(ForAll.AREAS.HUM), Modal.REV_NORMAL, 4, 2, 1, "X", ForAll.ELECTIVA_LIBRE.MAT_FACULTAD, TM.OPTATIVA, True, True, False),
                     String.Join("|", m.ClaveMateria(), m.ClaveMateriaPlan(), m.ClaveMateriaRevalidacionNormal(), m.Autorizo(), m.Fecha(), m.Area(), m.ModalidadPreinscripcion(),
                                 m.Nivel(), m.NumOportunidad(), m.Autorizada(), m.ModalidadSS(), m.ElectivaLibre(), m.TipoMateriaRevalidacionNormal(), m.Incluyente(), m.Modular(), m.Cambio()))

        ' Un tipo de lista sin rama no agrega nada.
        Assert.False(Preinscribe(lista, "1009", "1009", tipo:=LM.INSCRITAS))
        ' LM.INSCRITAS is passed here as the list type, and the call returns False without
        ' touching the list.
        Assert.Equal(4, lista.Count)
    End Sub

    <Fact>
    Public Sub InsertaPorSesion_TomaDatosDeLaSesionYSiempreRegresaFalse()
        ' The session holds whole entries. The 2050/1003 entry carries E_LIBRE, Incluyente True
        ' and Modular False, which differ from what the helper passes (OPTATIVA, False, True). The
        ' asserts below therefore show that the inserted entry is taken from the session.
        Dim sesion As New ArrayList From {Pre("1001", "1001"),
            New MP("2050", "", "", ForAll.AREAS.TEC, "1003", Modal.NORMAL, 1, 3, TMat.OBLI_NCO, 0, "X"c,
                                         ForAll.ELECTIVA_LIBRE.NO_APLICA, "0", TM.E_LIBRE, True, False)}
        Dim tipo = LM.PRE_INSCRITASxSESION
        Dim lista As New ArrayList From {Pre("1007", "1007"), Pre("1008", "1008")}

        ' The call returns False even though it appends 2050/1003 at the end.
        Assert.False(Preinscribe(lista, "2050", "1003", tipo:=tipo, sesion:=sesion))
        Assert.Equal("1007/1007,1008/1008,2050/1003", Claves(lista))
        Assert.Equal(TM.E_LIBRE, Item(lista, 2).TipoMateriaRevalidacionNormal())
        Assert.True(Item(lista, 2).Incluyente())
        Assert.False(Item(lista, 2).Modular())

        ' Sin entrada igual en la sesión no se agrega.
        Assert.False(Preinscribe(lista, "2050", "1004", tipo:=tipo, sesion:=sesion))
        Assert.Equal(3, lista.Count)

        ' Ya revalidada como no preinscrita (NOB): no se agrega.
        Dim revalidadas As New ArrayList From {New MRU("9001", "1005", E.CUR, TM.OBLIGATORIA, False),
                                               New MRU("9002", "1001", E.NOB, TM.OBLIGATORIA, False)}
        Assert.False(Preinscribe(lista, "1001", "1001", tipo:=tipo, sesion:=sesion, revalidadas:=revalidadas))
        Assert.Equal(3, lista.Count)

        ' Sin lista previa se crea con la materia.
        Dim nueva As ArrayList = Nothing
        ' With the same arguments but no list, the list is created holding 1001/1001, so the NOB
        ' revalidation does not block this path.
        Preinscribe(nueva, "1001", "1001", tipo:=tipo, sesion:=sesion, revalidadas:=revalidadas)
        Assert.Equal("1001/1001", Claves(nueva))
    End Sub

    <Fact>
    Public Sub Busquedas_DistinguenClavePropiaDePlanYDeRevalidacionNormal()
        ' Only the middle entry has a revalidation key (3070), which keeps the three kinds of key
        ' apart.
        Dim lista As New ArrayList From {Pre("1001", "1001"), Pre("2050", "1003", "3070"), Pre("1005", "1005")}

        ' Esta_PreInscrita matches the revalidation key 3070 and not the own key 2050. A Nothing
        ' list yields False.
        Assert.True(f.Esta_PreInscrita(3070, lista))
        Assert.False(f.Esta_PreInscrita(2050, lista))
        Assert.False(f.Esta_PreInscrita(3070, Nothing))
        ' Esta_PreInscrita_Revalidando matches the own key 2050 and not the plan key 1003.
        Assert.True(f.Esta_PreInscrita_Revalidando(2050, lista))
        Assert.False(f.Esta_PreInscrita_Revalidando(1003, lista))
        Assert.False(f.Esta_PreInscrita_Revalidando(2050, Nothing))

        ' Both routines match either the own key (2050) or the plan key (1003 and 1005).
        For Each clave In {"1003", "2050", "1005"}
            Assert.True(f.ValidarMateriaPreInscrita(lista, clave))
            Assert.True(f.Esta_Materia_Lista_PreInscritas(lista, clave))
        Next
        ' Neither routine matches the revalidation key 3070. A Nothing list or an empty list
        ' yields False.
        Assert.False(f.ValidarMateriaPreInscrita(lista, "3070"))
        Assert.False(f.Esta_Materia_Lista_PreInscritas(lista, "3070"))
        Assert.False(f.ValidarMateriaPreInscrita(Nothing, "1001"))
        Assert.False(f.Esta_Materia_Lista_PreInscritas(New ArrayList, "1001"))

        ' A plan key maps to itself. An unknown key, or a Nothing list, comes back as the input
        ' key.
        Assert.Equal("1003", f.Busca_Clave_materia_Plan_list_mat_presinscritas(lista, "1003"))
        Assert.Equal("1005", f.Busca_Clave_materia_Plan_list_mat_presinscritas(lista, "1005"))
        Assert.Equal("9999", f.Busca_Clave_materia_Plan_list_mat_presinscritas(lista, "9999"))
        Assert.Equal("2050", f.Busca_Clave_materia_Plan_list_mat_presinscritas(Nothing, "2050"))

        ' Busca_Materias_PreInscritas searches by plan key and returns the matching entries. It
        ' returns an empty result, without throwing, for a miss or a Nothing list.
        Dim encontradas = f.Busca_Materias_PreInscritas("1003", lista)
        Assert.Equal("2050", encontradas.Single().ClaveMateria())
        Assert.Equal("1005", f.Busca_Materias_PreInscritas("1005", lista).Single().ClaveMateriaPlan())
        Assert.Empty(f.Busca_Materias_PreInscritas("9999", lista))
        Assert.Empty(f.Busca_Materias_PreInscritas("1001", Nothing))

        Assert.Equal(0S, f.RegresaNumMateriasPreinscritas(Nothing))
    End Sub

    <Fact>
    Public Sub BuscaPreinscritaYEstado_ResuelveContraLasRevalidadas()
        Dim lista As New ArrayList From {Pre("1001", "1001"), Pre("2050", "1003", autorizada:=1), Pre("1005", "1005")}
        ' Only the first revalidation (2050/1003, NOB) matches a list entry. The second is a
        ' control that must stay CUR.
        Dim revalidadas As New ArrayList From {New MRU("2050", "1003", E.NOB, TM.OBLIGATORIA, False),
                                               New MRU("2060", "1009", E.CUR, TM.OBLIGATORIA, False)}
        ' This overload takes a DataRow and reads the plan key from its "clave_materia" column,
        ' here 1003.
        Dim tabla As New DataTable
        tabla.Columns.Add("clave_materia", GetType(String))
        Dim fila As DataRow = tabla.Rows.Add("1003")
        ' autorizada -1 and NO_APLICA are sentinels, so the asserts prove that both outputs are
        ' overwritten from the found entry.
        Dim edo = E.NOB, autorizada As Short = -1, electiva = ForAll.ELECTIVA_LIBRE.NO_APLICA

        ' Estado no aprobado ni cursando: pasa a PRE en ambas listas y se marca la preinscrita 1.
        Assert.True(f.Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(lista, fila, False, edo, autorizada, electiva, revalidadas))
        Assert.Equal(E.PRE, edo)
        Assert.Equal(E.PRE, CType(revalidadas(0), MRU).Estado())
        Assert.Equal(E.CUR, CType(revalidadas(1), MRU).Estado())
        Assert.Equal({False, True, False}, lista.Cast(Of MP)().Select(Function(m) m.Cambio()).ToArray())
        Assert.Equal(1S, autorizada)
        Assert.Equal(ForAll.ELECTIVA_LIBRE.MAT_FACULTAD, electiva)

        ' Cursando se copia a la revalidada.
        edo = E.CUR
        ' This is the string overload. CUR is copied to the matching revalidation and edo stays
        ' CUR.
        Assert.True(f.Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(lista, "1003", False, edo, autorizada, electiva, revalidadas))
        Assert.Equal(E.CUR, edo)
        Assert.Equal(E.CUR, CType(revalidadas(0), MRU).Estado())

        ' Sin revalidada para la materia, o sin lista de revalidadas, el estado es PRE.
        edo = E.AP1
        ' 1005 has no revalidation, so AP1 becomes PRE. With revalidadas Nothing, even CUR becomes
        ' PRE.
        Assert.True(f.Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(lista, "1005", False, edo, autorizada, electiva, revalidadas))
        Assert.Equal(E.PRE, edo)
        edo = E.CUR
        Assert.True(f.Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(lista, "1001", False, edo, autorizada, electiva, Nothing))
        Assert.Equal(E.PRE, edo)

        ' Sin coincidencia regresa lo recibido y no toca el estado; se busca por clave de plan.
        edo = E.NOB
        ' The third argument is what the routine returns when nothing matches. "2050" is an own
        ' key, not a plan key, so False comes back; with a Nothing list, True comes back. In both
        ' cases edo stays NOB.
        Assert.False(f.Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(lista, "2050", False, edo, autorizada, electiva, revalidadas))
        Assert.True(f.Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(Nothing, "1003", True, edo, autorizada, electiva, revalidadas))
        Assert.Equal(E.NOB, edo)
    End Sub

    <Fact>
    Public Sub EliminaPreinscrita_QuitaLaSuyaYDejaSuRevalidacionEnNOC()
        Dim lista As New ArrayList From {Pre("1001", "1001"), Pre("1002", "1003"), Pre("1005", "1005")}
        ' The first two revalidations share own key 1002 but have plans 1003 and 1004. The third
        ' is unrelated.
        Dim revalidadas As New ArrayList From {New MRU("1002", "1003", E.PRE, TM.OBLIGATORIA, False),
                                               New MRU("1002", "1004", E.CUR, TM.OBLIGATORIA, False),
                                               New MRU("1009", "1010", E.PRE, TM.OBLIGATORIA, False)}
        Dim elect As New ArrayList, [error] As String = ""

        ' Removing own key 1002 drops the 1002/1003 entry. Only the first revalidation moves to
        ' NOC, while the CUR one for plan 1004 and the unrelated PRE one keep their states.
        lista = f.Elimina_materia_lMaterias(LM.RELACION_MATERIAS_ULTIMO_CICLO, "1002", lista, elect, revalidadas, [error])
        Assert.Equal("1001/1001,1005/1005", Claves(lista))
        Assert.Equal({E.NOC, E.CUR, E.PRE},
                     revalidadas.Cast(Of MRU)().Select(Function(r) r.Estado()).ToArray())

        ' Clave ausente o lista REVALIDADAS: sin cambios.
        lista = f.Elimina_materia_lMaterias(LM.PREINSCRITAS_ENCONTRADA, "9999", lista, elect, revalidadas, [error])
        lista = f.Elimina_materia_lMaterias(LM.REVALIDADAS, "1001", lista, elect, revalidadas, [error])
        Assert.Equal(2, lista.Count)
        Assert.Equal("", [error])

        ' Una lista con otro tipo de elemento deja el error y la lista como estaba.
        Dim inscritas As New ArrayList From {New MI("1001", 1, "1001", Modal.NORMAL, 3, TMat.OBLI_NCO, EI.INSCRITA, "", "A1", 1)}
        ' A list of MAT_INSCRITAA passed as preinscribed makes the routine fill error and return
        ' the list unchanged.
        inscritas = f.Elimina_materia_lMaterias(LM.PREINSCRITAS_ENCONTRADA, "1001", inscritas, elect, revalidadas, [error])
        Assert.Equal("ocurrió una excepción.", [error])
        Assert.Equal(1, inscritas.Count)
    End Sub

    <Fact>
    Public Sub EliminaInscrita_QuitaLaDeLaClaveOLaDeSuRevalidacionCursando()
        Dim inscritas As New ArrayList
        ' Each pair is split into the first and third constructor arguments of the inscribed
        ' entry. The first one is what RegresaMateriaPlanEstudio reports.
        For Each par In From t In {"1001:1001", "1003:2050", "1005:1005", "1007:2070"} Select t.Split(":"c)
            inscritas.Add(New MI(par(0), 1, par(1), Modal.REV_NORMAL, 3, TMat.OBLI_NCO, EI.INSCRITA, "", "A1", 1))
        Next
        Dim revalidadas As New ArrayList From {New MRU("2050", "1003", E.REV_CUR, TM.OBLIGATORIA, False),
                                               New MRU("2070", "1007", E.PRE, TM.OBLIGATORIA, False)}
        Dim elect As New ArrayList, [error] As String = ""
        ' The lambda reads the inscritas variable itself, so each call reflects the latest
        ' reassignment.
        Dim planes = Function() String.Join(",", inscritas.Cast(Of MI)().Select(Function(m) m.RegresaMateriaPlanEstudio()))

        ' No entry reports 2050, but the REV_CUR revalidation 2050/1003 points at the entry that
        ' reports 1003, so that entry is removed.
        inscritas = f.Elimina_materia_lMaterias(LM.INSCRITAS, "2050", inscritas, elect, revalidadas, [error])
        Assert.Equal("1001,1005,1007", planes())
        ' Su revalidación no está cursando: no se quita.
        inscritas = f.Elimina_materia_lMaterias(LM.INSCRITAS, "2070", inscritas, elect, revalidadas, [error])
        Assert.Equal("1001,1005,1007", planes())
        inscritas = f.Elimina_materia_lMaterias(LM.INSCRITAS, "1005", inscritas, elect, revalidadas, [error])
        Assert.Equal("1001,1007", planes())
        Assert.Equal("", [error])
    End Sub

    <Fact>
    Public Sub InsertaListaTmp_AgregaSoloClavesNuevas()
        Dim l As New ArrayList From {"1001", "1002"}
        ' The same list is returned. A key that is already present ("1002") is not added again,
        ' and new keys go at the end.
        Assert.Same(l, f.Inserta_Lista_Tmp(l, "1003"))
        f.Inserta_Lista_Tmp(l, "1002")
        Assert.Equal(New Object() {"1001", "1002", "1003"}, l.ToArray())
        Dim vacia As New ArrayList
        Assert.Equal(New Object() {"1001"}, f.Inserta_Lista_Tmp(vacia, "1001").ToArray())
        ' A Nothing list comes back as Nothing instead of being created.
        Assert.Null(f.Inserta_Lista_Tmp(Nothing, "1001"))
    End Sub
End Class
