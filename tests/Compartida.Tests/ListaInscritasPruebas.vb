' lista de materias inscritas (ArrayList de ForAll.MAT_INSCRITAA).
Public Class ListaInscritasPruebas
    Private ReadOnly f As New ForAll()

    ''' <summary>
    ''' Builds an inscribed entry with the plan key first and the revalidated key third, period
    ''' "P1", the given state and group, and modality NORMAL unless told otherwise.
    ''' </summary>
    Private Shared Function Ins(plan As String, rev As String, edo As ForAll.EDO_INSCRIPCION, grupo As String,
                                Optional modalidad As ForAll.TIPO_MODALIDAD_PRE = ForAll.TIPO_MODALIDAD_PRE.NORMAL) As ForAll.MAT_INSCRITAA
        Return New ForAll.MAT_INSCRITAA(plan, 1, rev, modalidad, 3, ForAll.TIPOMATERIAS.OBLI_COM, edo, "P1", grupo, ForAll.TIPOS_MATERIAS.OBLIGATORIA)
    End Function

    ''' <summary>
    ''' Builds a preinscribed entry: clave is the key it is taken under and plan is the plan key it
    ''' covers, with the given modality, level and type.
    ''' </summary>
    Private Shared Function Pre(clave As String, plan As String, modalidad As ForAll.TIPO_MODALIDAD_PRE, nivel As Short,
                                tipo As ForAll.TIPOMATERIAS) As ForAll.MAT_PRE_INSCRITAA
        Return New ForAll.MAT_PRE_INSCRITAA(clave, "01/08/2024", "", ForAll.AREAS.TEC, plan, modalidad, 1, nivel, tipo, 0, "A"c,
                                            ForAll.ELECTIVA_LIBRE.NO_APLICA, "", ForAll.TIPOS_MATERIAS.OBLIGATORIA, False, False)
    End Function

    ''' <summary>
    ''' Pairs a key with its revalidated plan key and a state. Some calls rewrite that state, and
    ''' the tests read it back through Estado.
    ''' </summary>
    Private Shared Function Par(clave As String, claveRevalidada As String, edo As ForAll.EDOMATERIAS) As ForAll.MAT_REV_USADAA
        Return New ForAll.MAT_REV_USADAA(clave, claveRevalidada, edo, ForAll.TIPOS_MATERIAS.OBLIGATORIA, False)
    End Function

    Private Shared Function Item(l As ArrayList, i As Integer) As ForAll.MAT_INSCRITAA
        Return CType(l(i), ForAll.MAT_INSCRITAA)
    End Function

    ' "clave:estado" de cada materia, en el orden de la lista.
    Private Shared Function Resumen(l As ArrayList) As String
        Return String.Join(",", l.Cast(Of ForAll.MAT_INSCRITAA)().Select(Function(m) m.RegresaMateriaPlanEstudio & ":" & m.Regresa_Edo_Inscripcion.ToString()))
    End Function

    ' Tres materias del plan: 1001, 1002 y 1003 (esta última se cursa con 2005, la que la revalida).
    Private Shared Function TresInscritas() As ArrayList
        ' Returns a new list on each call, so a test can change it and still compare against a
        ' fresh copy.
        Return New ArrayList From {Ins("1001", "1001", ForAll.EDO_INSCRIPCION.INSCRITA, "G01"),
                                   Ins("1002", "1002", ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, "G02"),
                                   Ins("1003", "2005", ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, "G03")}
    End Function

    <Fact>
    Public Sub Inscribir_CambiarEstado_BuscarGrupo_y_Borrar_ComoElPrograma()
        ' 2005 is preinscribed covering plan key 1003 with REV_NORMAL at level 5, and 1002 is
        ' OPTA_COM at level 4.
        Dim preinscritas As New ArrayList From {
            Pre("1001", "1001", ForAll.TIPO_MODALIDAD_PRE.NORMAL, 2, ForAll.TIPOMATERIAS.OBLI_COM),
            Pre("1002", "1002", ForAll.TIPO_MODALIDAD_PRE.NORMAL, 4, ForAll.TIPOMATERIAS.OPTA_COM),
            Pre("2005", "1003", ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, 5, ForAll.TIPOMATERIAS.OBLI_COM)}
        Dim revalidadas As New ArrayList
        Dim inscritas As ArrayList = Nothing

        ' ALTAS gives each new entry SOLICITA_ALTA, and 2005 is stored under plan key 1003, taken
        ' from its preinscription.
        Assert.True(f.Inserta_materia_lMaterias_Inscritas("1001", inscritas, preinscritas, ForAll.TIPOS_PROCESOS.ALTAS, revalidadas, "P1", "G01"))
        Assert.True(f.Inserta_materia_lMaterias_Inscritas("1002", inscritas, preinscritas, ForAll.TIPOS_PROCESOS.ALTAS, revalidadas, "P1", "G02"))
        Assert.True(f.Inserta_materia_lMaterias_Inscritas("2005", inscritas, preinscritas, ForAll.TIPOS_PROCESOS.ALTAS, revalidadas, "P1", "G03"))
        Assert.Equal("1001:SOLICITA_ALTA,1002:SOLICITA_ALTA,1003:SOLICITA_ALTA", Resumen(inscritas))
        ' The new entries take their revalidated key, modality, level and type from the matching
        ' preinscription.
        Dim rev = Item(inscritas, 2)
        Assert.Equal("2005", rev.RegresaMateriaRevalidada)
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, rev.RegresaTipoModalidad)
        Assert.Equal(5S, rev.Regresa_Nivel)
        Assert.Equal(4S, Item(inscritas, 1).Regresa_Nivel)
        Assert.Equal(ForAll.TIPOMATERIAS.OPTA_COM, Item(inscritas, 1).Regresa_TipoMateria_PreInscrita)
        ' La primera inscrita, sin lista aún, también lleva la clave del plan que cubre.
        Dim primera As ArrayList = Nothing
        Assert.True(f.Inserta_materia_lMaterias_Inscritas("2005", primera, preinscritas, ForAll.TIPOS_PROCESOS.ALTAS, revalidadas, "P1", "G03"))
        Assert.Equal("1003:SOLICITA_ALTA", Resumen(primera))

        ' Ya inscrita: no se agrega otra vez, sólo toma el estado del proceso.
        Assert.False(f.Inserta_materia_lMaterias_Inscritas("1002", inscritas, preinscritas, ForAll.TIPOS_PROCESOS.BAJAS, revalidadas, "P1", "G09"))
        ' The list comes back from the call and replaces the one held, as for every list-returning
        ' method here.
        inscritas = f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas(inscritas, "1001", ForAll.EDO_INSCRIPCION.INSCRITA, "", revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA,1003:SOLICITA_ALTA", Resumen(inscritas))
        ' The G09 passed together with BAJAS was not stored, so the entry keeps G02.
        Assert.Equal("G02", Item(inscritas, 1).Regresa_Clave_Grupo)

        ' Found either by revalidated key 2005 or by plan key 1003; an unknown key gives an empty
        ' string.
        Assert.Equal("G03", f.BuscaGrupoMateriaInscrita("2005", inscritas))
        Assert.Equal("G03", f.BuscaGrupoMateriaInscrita("1003", inscritas))
        Assert.Equal("", f.BuscaGrupoMateriaInscrita("9999", inscritas))
        ' Looks the entry up by its revalidated key 2005.
        Assert.True(f.ValidarMateriaInscrita(inscritas, "2005"))
        Assert.False(f.ValidarMateriaInscrita(inscritas, "9999"))

        Dim edo As ForAll.EDO_INSCRIPCION = ForAll.EDO_INSCRIPCION.DESCONOCIDO
        ' 1003 has REV_NORMAL modality and is expected as REV_CUR, while 1002 below, with NORMAL,
        ' gives CUR. Both calls also report the entry's inscription state through edo.
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, f.Esta_materia_Inscrita(inscritas, "1003", edo, revalidadas))
        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, edo)
        Dim estado As ForAll.EDOMATERIAS
        Assert.Equal(ForAll.EDOMATERIAS.CUR, f.EstaMateriaInscrita(inscritas, "1002", revalidadas, edo, estado))
        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, edo)

        ' Removing by 2005 drops the entry stored as 1003.
        inscritas = f.Elimina_materias_lMaterias_Inscritas("2005", inscritas, revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA", Resumen(inscritas))
        Dim vieja = inscritas
        ' Returns Nothing without shrinking the old list, which keeps two elements and whose first
        ' element becomes Nothing.
        Assert.Null(f.Elimina_lMaterias_Inscritas(inscritas))
        Assert.Equal(2, vieja.Count)
        Assert.Null(vieja(0))
    End Sub

    <Fact>
    Public Sub Inserta_EstadoSegunProceso_y_MateriaNoPreinscrita()
        Dim inscritas As ArrayList = Nothing
        Dim vacia As New ArrayList
        ' Each process sets the new entry's state: ALTAS_DUI gives SOLICITA_ALTA, BAJAS and
        ' BAJAS_DUI give SOLICITA_BAJA, ALTAS_BAJAS gives INSCRITA and SOLICITUDES gives
        ' DESCONOCIDO.
        Dim procesos = {ForAll.TIPOS_PROCESOS.ALTAS_DUI, ForAll.TIPOS_PROCESOS.BAJAS, ForAll.TIPOS_PROCESOS.BAJAS_DUI,
                        ForAll.TIPOS_PROCESOS.ALTAS_BAJAS, ForAll.TIPOS_PROCESOS.SOLICITUDES}
        For i = 0 To procesos.Length - 1
            ' Keys 1000 to 1004 and groups G00 to G04 are all distinct, so each call adds an entry
            ' even with no preinscriptions.
            Assert.True(f.Inserta_materia_lMaterias_Inscritas("100" & i, inscritas, vacia, procesos(i), vacia, "P1", "G0" & i))
        Next
        Assert.Equal({ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, ForAll.EDO_INSCRIPCION.SOLICITA_BAJA,
                      ForAll.EDO_INSCRIPCION.INSCRITA, ForAll.EDO_INSCRIPCION.DESCONOCIDO},
                     inscritas.Cast(Of ForAll.MAT_INSCRITAA)().Select(Function(m) m.Regresa_Edo_Inscripcion).ToArray())
        ' Sin preinscripción la entrada nueva lleva los campos por omisión y la clave dada como revalidada.
        Dim m1 = Item(inscritas, 1)
        Assert.Null(m1.RegresaMateriaPlanEstudio)
        Assert.Equal("1001", m1.RegresaMateriaRevalidada)
        Assert.Equal("G01", m1.Regresa_Clave_Grupo)
        Assert.Equal(0S, m1.Regresa_Nivel)
        ' Una lista con otra cosa que MAT_INSCRITAA cae en el Catch: False y nada cambia.
        Dim rara As New ArrayList From {"no es materia"}
        Assert.False(f.Inserta_materia_lMaterias_Inscritas("1001", rara, vacia, ForAll.TIPOS_PROCESOS.ALTAS, vacia, "P1", "G01"))
        Assert.Equal(1, rara.Count)
    End Sub

    ' La lista de revalidadas encontradas dice que 2005 (Clave) se cursa por 1003 (CLaveRevalidada, la del plan).
    ' Buscar 2005 debe tocar la inscrita 1003, no la primera de la lista.
    <Fact>
    Public Sub Revalidada_TocaLaInscritaPareada_NoLaPrimera()
        ' Pairs 2005 with 1003 (CUR), 2007 with 1009 (REV_CUR) and 2008 with 1001 (NOC).
        Dim revalidadas As New ArrayList From {Par("2005", "1003", ForAll.EDOMATERIAS.CUR), Par("2007", "1009", ForAll.EDOMATERIAS.REV_CUR),
                                               Par("2008", "1001", ForAll.EDOMATERIAS.NOC)}
        Dim vacia As New ArrayList

        Dim l = TresInscritas()
        ' The pair maps 2005 to the inscribed 1003, so nothing is added and 1003 takes
        ' SOLICITA_BAJA from the process.
        Assert.False(f.Inserta_materia_lMaterias_Inscritas("2005", l, vacia, ForAll.TIPOS_PROCESOS.BAJAS, revalidadas, "P1", "G05"))
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA,1003:SOLICITA_BAJA", Resumen(l))
        ' 1009 no está inscrita y 2008 no se está cursando: ambas se agregan.
        Assert.True(f.Inserta_materia_lMaterias_Inscritas("2007", l, vacia, ForAll.TIPOS_PROCESOS.ALTAS, revalidadas, "P1", "G07"))
        Assert.True(f.Inserta_materia_lMaterias_Inscritas("2008", l, vacia, ForAll.TIPOS_PROCESOS.ALTAS, revalidadas, "P1", "G08"))
        ' The three entries plus 2007 and 2008.
        Assert.Equal(5, l.Count)

        ' Each removal starts from a fresh list, and 2005 removes its paired 1003.
        l = f.Elimina_materias_lMaterias_Inscritas("2005", TresInscritas(), revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA", Resumen(l))
        ' 2007's pair points to 1009, which is not in the list, so nothing is removed.
        l = f.Elimina_materias_lMaterias_Inscritas("2007", TresInscritas(), revalidadas)
        Assert.Equal(3, l.Count)

        ' Changing 2005 updates the paired 1003 entry, not the first entry in the list.
        l = f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas(TresInscritas(), "2005", ForAll.EDO_INSCRIPCION.DESCONOCIDO, "", revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA,1003:DESCONOCIDO", Resumen(l))

        Dim indice As Short = -1
        ' Also reports 2, the position of the changed entry, through indice.
        l = f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas2(TresInscritas(), "2005", ForAll.EDO_INSCRIPCION.DESCONOCIDO, "", indice, revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA,1003:DESCONOCIDO", Resumen(l))
        Assert.Equal(2S, indice)
        ' revalidadas is shared by every call in this test, so this reads the pair after all of
        ' them.
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, CType(revalidadas(0), ForAll.MAT_REV_USADAA).Estado)

        ' Una inscrita sin clave del plan (no venía preinscrita) tampoco se toma por la pareada.
        Dim l2 = TresInscritas()
        ' This entry with a Nothing plan key now sits ahead of 1003.
        l2.Insert(0, Ins(Nothing, "2009", ForAll.EDO_INSCRIPCION.DESCONOCIDO, "G09"))
        Dim edo As ForAll.EDO_INSCRIPCION = ForAll.EDO_INSCRIPCION.DESCONOCIDO
        ' 1003 is found through the pair and is expected as REV_CUR, although its entry has NORMAL
        ' modality.
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, f.Esta_materia_Inscrita(l2, "2005", edo, revalidadas))
        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, edo)
        ' 2007's paired key 1009 is not inscribed, so the result is NOC.
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.Esta_materia_Inscrita(TresInscritas(), "2007", edo, revalidadas))

        edo = ForAll.EDO_INSCRIPCION.DESCONOCIDO
        Dim estado As ForAll.EDOMATERIAS
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, f.EstaMateriaInscrita(l2, "2005", revalidadas, edo, estado))
        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, edo)
        ' Same lookup in the other method, with the same results.
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.EstaMateriaInscrita(TresInscritas(), "2007", revalidadas, edo, estado))
    End Sub

    <Fact>
    Public Sub CambiarEstado_Indice_y_RevalidadasDeLaMateria()
        ' Por clave del plan: el par cuya Clave o CLaveRevalidada es 1003 pasa a CUR.
        Dim revalidadas As New ArrayList From {Par("2005", "1003", ForAll.EDOMATERIAS.NOC), Par("2006", "1002", ForAll.EDOMATERIAS.NOC)}
        Dim indice As Short = 7
        ' Looked up by plan key 1003. The pair whose second key is 1003 becomes CUR, while the
        ' 1002 pair stays NOC even though 1002 is in the list.
        Dim l = f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas2(TresInscritas(), "1003", ForAll.EDO_INSCRIPCION.INSCRITA, "", indice, revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA,1003:INSCRITA", Resumen(l))
        Assert.Equal(2S, indice)
        Assert.Equal(ForAll.EDOMATERIAS.CUR, CType(revalidadas(0), ForAll.MAT_REV_USADAA).Estado)
        Assert.Equal(ForAll.EDOMATERIAS.NOC, CType(revalidadas(1), ForAll.MAT_REV_USADAA).Estado)

        ' Sin coincidencia: lista igual e índice sin tocar; vacía o Nothing vuelven como llegaron.
        indice = 7
        l = f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas2(TresInscritas(), "9999", ForAll.EDO_INSCRIPCION.INSCRITA, "", indice, revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA,1003:SOLICITA_ALTA", Resumen(l))
        Assert.Equal(7S, indice)
        Assert.Null(f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas2(Nothing, "1001", ForAll.EDO_INSCRIPCION.INSCRITA, "", indice, revalidadas))
        l = f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas(TresInscritas(), "9999", ForAll.EDO_INSCRIPCION.INSCRITA, "", revalidadas)
        Assert.Equal("1001:INSCRITA,1002:SOLICITA_BAJA,1003:SOLICITA_ALTA", Resumen(l))
        Assert.Null(f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas(Nothing, "1001", ForAll.EDO_INSCRIPCION.INSCRITA, "", revalidadas))
        Assert.Empty(f.Cambiar_Edo_Inscripcion_List_Mat_Inscritas(New ArrayList, "1001", ForAll.EDO_INSCRIPCION.INSCRITA, "", revalidadas))
    End Sub

    <Fact>
    Public Sub Elimina_PorClaveDelPlanORevalidada_SoloLaPrimera()
        Dim l = TresInscritas()
        ' Appends a second 1002 entry, with group G22, at the end.
        l.Add(Ins("1002", "1002", ForAll.EDO_INSCRIPCION.INSCRITA, "G22"))
        ' Only the first 1002 is removed, and revalidadas may be Nothing.
        l = f.Elimina_materias_lMaterias_Inscritas("1002", l, Nothing)
        Assert.Equal("1001:INSCRITA,1003:SOLICITA_ALTA,1002:INSCRITA", Resumen(l))
        ' An unknown key leaves the list unchanged.
        l = f.Elimina_materias_lMaterias_Inscritas("9999", l, Nothing)
        Assert.Equal(3, l.Count)
        Assert.Null(f.Elimina_materias_lMaterias_Inscritas("1001", Nothing, Nothing))
        Assert.Null(f.Elimina_lMaterias_Inscritas(Nothing))
    End Sub

    <Fact>
    Public Sub EstadoDeLaMateriaInscrita_ModalidadYNoEncontrada()
        ' 1004 is stored with revalidated key 2010 and REV_TEMPORAL modality.
        Dim l As New ArrayList From {Ins("1001", "1001", ForAll.EDO_INSCRIPCION.INSCRITA, "G01"),
                                     Ins("1004", "2010", ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, "G04", ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL)}
        Dim edo As ForAll.EDO_INSCRIPCION = ForAll.EDO_INSCRIPCION.DESCONOCIDO
        Dim estado As ForAll.EDOMATERIAS = ForAll.EDOMATERIAS.AP1
        ' REV_TEMPORAL also gives REV_CUR, and 1001 with NORMAL gives CUR.
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, f.Esta_materia_Inscrita(l, "1004", edo, Nothing))
        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, edo)
        Assert.Equal(ForAll.EDOMATERIAS.CUR, f.Esta_materia_Inscrita(l, "1001", edo, Nothing))
        Assert.Equal(ForAll.EDO_INSCRIPCION.INSCRITA, edo)
        ' Not found gives NOC, and edo keeps the INSCRITA set by the previous call.
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.Esta_materia_Inscrita(l, "9999", edo, Nothing))
        Assert.Equal(ForAll.EDO_INSCRIPCION.INSCRITA, edo)
        ' A Nothing list gives NOC.
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.Esta_materia_Inscrita(Nothing, "1001", edo, Nothing))

        ' This variant also writes its result into estado.
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, f.EstaMateriaInscrita(l, "1004", Nothing, edo, estado))
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, estado)
        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, edo)
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.EstaMateriaInscrita(l, "9999", Nothing, edo, estado))
        Assert.Equal(ForAll.EDOMATERIAS.NOC, estado)
        ' Reset so the next call can be seen writing NOC.
        estado = ForAll.EDOMATERIAS.AP1
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.EstaMateriaInscrita(Nothing, "1001", Nothing, edo, estado))
        Assert.Equal(ForAll.EDOMATERIAS.NOC, estado)
    End Sub

    ' La materia encontrada queda marcada como usada en la lista (no sólo en una copia).
    <Fact>
    Public Sub EstadoDeLaMateriaInscrita_MarcaUsadaLaDeLaLista()
        For Each conIndice In {True, False}
            ' Uses a fresh list on each pass, checking both lookup methods the same way.
            Dim l = TresInscritas()
            Dim antes = Item(l, 1)
            Dim edo As ForAll.EDO_INSCRIPCION
            If conIndice Then
                f.Esta_materia_Inscrita(l, "1002", edo, Nothing)
            Else
                f.EstaMateriaInscrita(l, "1002", Nothing, edo, Nothing)
            End If
            ' The found entry no longer equals its value from before the call, while the untouched
            ' first entry still equals a freshly built one, so only the found entry was rewritten
            ' inside the list.
            Assert.NotEqual(Of Object)(antes, l(1))
            Assert.Equal(Of Object)(TresInscritas()(0), l(0))
            Assert.Equal(3, l.Count)
        Next
    End Sub

    <Fact>
    Public Sub ActualizaCampos_DesdeLasPreinscritas()
        ' Como llegan de la base: modalidad 5 deja vacía la clave del plan.
        Dim inscritas As New ArrayList From {
            New ForAll.MAT_INSCRITAA("", 1, "2005", ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, 0, ForAll.TIPOMATERIAS.NO_VALIDO, ForAll.EDO_INSCRIPCION.INSCRITA, "P1", "G05", 1),
            New ForAll.MAT_INSCRITAA("1001", 1, "1001", ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, 0, ForAll.TIPOMATERIAS.NO_VALIDO, ForAll.EDO_INSCRIPCION.INSCRITA, "P1", "G01", 1),
            New ForAll.MAT_INSCRITAA("1004", 1, "2006", ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, 0, ForAll.TIPOMATERIAS.NO_VALIDO, ForAll.EDO_INSCRIPCION.INSCRITA, "P1", "G06", 1),
            New ForAll.MAT_INSCRITAA("1007", 1, "1007", ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, 0, ForAll.TIPOMATERIAS.NO_VALIDO, ForAll.EDO_INSCRIPCION.INSCRITA, "P1", "G07", 1)}
        ' 2005 is preinscribed as plan 1003 (REV_NORMAL, level 5), 1001 as itself (level 2) and
        ' 2006 as plan 1005 (REV_TEMPORAL, level 6); 1007 has no preinscription.
        Dim preinscritas As New ArrayList From {
            Pre("2005", "1003", ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, 5, ForAll.TIPOMATERIAS.OPTA_COM),
            Pre("1001", "1001", ForAll.TIPO_MODALIDAD_PRE.NORMAL, 2, ForAll.TIPOMATERIAS.OBLI_COM),
            Pre("2006", "1005", ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, 6, ForAll.TIPOMATERIAS.OBLI_NCO)}
        Dim electivas As ArrayList = Nothing
        ' Matches each inscribed entry to a preinscription by its revalidated key and copies
        ' level, type and modality from it.
        Dim l = f.Actualiza_Campos_list_matinscritas(preinscritas, inscritas, electivas)

        ' The list is updated in place, and the same object comes back.
        Assert.Same(inscritas, l)
        ' The first entry's empty plan key becomes 1003, but 1004 keeps its own key rather than
        ' taking 1005.
        Assert.Equal("1003,1001,1004,1007", String.Join(",", l.Cast(Of ForAll.MAT_INSCRITAA)().Select(Function(m) m.RegresaMateriaPlanEstudio)))
        ' 1007 has no preinscription, so it keeps level 0 and NO_ESPECIFICADO.
        Assert.Equal({5S, 2S, 6S, 0S}, l.Cast(Of ForAll.MAT_INSCRITAA)().Select(Function(m) m.Regresa_Nivel).ToArray())
        Assert.Equal(ForAll.TIPOMATERIAS.OPTA_COM, Item(l, 0).Regresa_TipoMateria_PreInscrita)
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, Item(l, 0).RegresaTipoModalidad)
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, Item(l, 2).RegresaTipoModalidad)
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, Item(l, 3).RegresaTipoModalidad)
        ' The group is left as it was.
        Assert.Equal("G05", Item(l, 0).Regresa_Clave_Grupo)
        Assert.Null(electivas)
        ' With no preinscriptions, the empty list comes back unchanged.
        Assert.Empty(f.Actualiza_Campos_list_matinscritas(Nothing, New ArrayList, electivas))
    End Sub

    <Fact>
    Public Sub BuscaInscrita_y_RegresaEdo_SegunRevalidadas()
        ' Holds a single row whose clave_materia is the key being looked up.
        Dim t As New DataTable
        t.Columns.Add("clave_materia", GetType(String))
        Dim fila = t.Rows.Add("1003")
        Dim l = TresInscritas()
        ' Pairs 1001 with 1002 and 2005 with 1003, both starting at NOC.
        Dim revalidadas As New ArrayList From {Par("1001", "1002", ForAll.EDOMATERIAS.NOC), Par("2005", "1003", ForAll.EDOMATERIAS.NOC)}
        ' Every call below is expected to leave both of these values unchanged.
        Dim autorizada As Short = 9, electiva As ForAll.ELECTIVA_LIBRE = ForAll.ELECTIVA_LIBRE.TERCER_IDIOMA

        ' Un estado fuera de AP1..REV_CUR convierte el par y la materia en REV_CUR.
        Dim edo As ForAll.EDOMATERIAS = ForAll.EDOMATERIAS.PCU
        ' 1003 is inscribed and pairs with 2005 at index 1; the pair at index 0 is left as it was.
        Assert.True(f.Busca_Esta_Inscrita_y_Regresa_Edo_Materia(l, fila, False, edo, autorizada, electiva, revalidadas))
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, edo)
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, CType(revalidadas(1), ForAll.MAT_REV_USADAA).Estado)
        Assert.Equal(ForAll.EDOMATERIAS.NOC, CType(revalidadas(0), ForAll.MAT_REV_USADAA).Estado)
        Assert.Equal(9S, autorizada)
        Assert.Equal(ForAll.ELECTIVA_LIBRE.TERCER_IDIOMA, electiva)

        ' Uno de AP1..REV_CUR pasa al par y se regresa igual.
        edo = ForAll.EDOMATERIAS.AP2
        Assert.True(f.Busca_Esta_Inscrita_y_Regresa_Edo_Materia(l, fila, False, edo, autorizada, electiva, revalidadas))
        Assert.Equal(ForAll.EDOMATERIAS.AP2, edo)
        Assert.Equal(ForAll.EDOMATERIAS.AP2, CType(revalidadas(1), ForAll.MAT_REV_USADAA).Estado)

        ' Inscrita sin revalidada: CUR. No inscrita: regresa lo recibido y no toca edo.
        fila("clave_materia") = "1001"
        edo = ForAll.EDOMATERIAS.PCU
        Assert.True(f.Busca_Esta_Inscrita_y_Regresa_Edo_Materia(l, fila, False, edo, autorizada, electiva, revalidadas))
        ' 1001 appears in pair 0 only as its first key, and the result is CUR, not REV_CUR.
        Assert.Equal(ForAll.EDOMATERIAS.CUR, edo)
        fila("clave_materia") = "9999"
        edo = ForAll.EDOMATERIAS.PCU
        ' For a key that is not inscribed, the result is the third argument: False here and True
        ' in the next call, and edo stays PCU.
        Assert.False(f.Busca_Esta_Inscrita_y_Regresa_Edo_Materia(l, fila, False, edo, autorizada, electiva, revalidadas))
        Assert.True(f.Busca_Esta_Inscrita_y_Regresa_Edo_Materia(l, fila, True, edo, autorizada, electiva, revalidadas))
        Assert.Equal(ForAll.EDOMATERIAS.PCU, edo)
        ' These lookups never add to the list.
        Assert.Equal(3, l.Count)
    End Sub
End Class
