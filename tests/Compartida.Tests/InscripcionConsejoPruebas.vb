Imports E = Compartida.ForAll.EDOMATERIAS
Imports TC = Compartida.ForAll.TIPOSCONDICION
Imports IXC = Compartida.ForAll.INSCRIPCIONXCONSEJO
Imports MR = Compartida.ForAll.MAT_REQUISITO

Public Class InscripcionConsejoPruebas

    ''' <summary>
    ''' xUnit builds a new class instance for each test, so every test gets its own ForAll.
    ''' </summary>
    Private ReadOnly fa As New ForAll()

    Private Shared Function Req(requisito As Integer, materia As Integer, edo As E, tipo As String) As MR
        Return New MR(requisito, materia, ForAll.NIVELES.I, edo, tipo, "")
    End Function

    ''' <summary>
    ''' Joins an entry's conditional keys with commas, in list order.
    ''' </summary>
    Private Shared Function Claves(obj As Object) As String
        Return String.Join(",", CType(obj, IXC).Regresa_lMateriasCondicionales().ToArray())
    End Function

    ''' <summary>
    ''' Creates the entry with an empty text and "0", then adds each given key in order through
    ''' InsertalMateriasCondicionales.
    ''' </summary>
    Private Shared Function Consejo(clave As String, id As Long, tipo As TC, ParamArray condicionales As String()) As IXC
        Dim obj As New IXC(clave, id, tipo, "", "0")
        For Each c As String In condicionales
            obj.InsertalMateriasCondicionales(c)
        Next
        Return obj
    End Function

    <Fact>
    Public Sub CondicionesDeVariasMaterias_PasanALaListaGlobal()
        Dim materias As New ArrayList From {
            New ForAll.MATERIAS(101, "ALGEBRA", "", 1, 8, 10, 0, 1),
            New ForAll.MATERIAS(103, "FISICA", "", 1, 8, 10, 0, 1)}
        ' For 201, 101 (CUR, A) is expected to be missing and 102 (AP1, A) is not. For 202, both
        ' 103 (REP, A) and 104 (NOB, C) are missing. 203's only requisite, 105 (REP, C), is not.
        Dim requisitos As New ArrayList From {
            Req(101, 201, E.CUR, "A"), Req(102, 201, E.AP1, "A"),
            Req(103, 202, E.REP, "A"), Req(104, 202, E.NOB, "C"),
            Req(105, 203, E.REP, "C")}
        Dim local As ArrayList = Nothing
        Dim faltantes As ArrayList = Nothing
        Dim necesitaConsejo As New List(Of Boolean)
        For Each materia As String In {"201", "202", "203"}
            ' Passes the same faltantes and local variables on every call. local gains one entry
            ' per subject that needs consejo, while faltantes holds only the current subject's
            ' missing requisites.
            necesitaConsejo.Add(fa.Regresa_LMaterias_Requisito_Faltantes(requisitos, materia, faltantes, local, materias))
            If materia = "201" Then
                ' The name ALGEBRA comes from materias, matched by the requisite key 101.
                Assert.Equal("porque esta CURSANDO la materia requisito:    ALGEBRA", CType(faltantes(0), MR).Regresa_Cadena_Edo())
            End If
        Next
        Assert.Equal({True, True, False}, necesitaConsejo.ToArray())
        ' Empty because the last call, for 203, found nothing missing.
        Assert.Empty(faltantes)

        Dim lGlobal As ArrayList = Nothing
        ' With Nothing as the target, the merge creates the global list and keeps local's order.
        fa.Insertar_lInscripcionxConsejoLocal_Insertar_lInscripcionxConsejo(lGlobal, local)
        Assert.Equal({"201 REQUISITOS_MATERIAS 101", "202 REQUISITOS_MATERIAS 103,104"},
                     lGlobal.Cast(Of IXC)().Select(Function(c) c.RegresaClaveMateria() & " " & c.RegresaTipoCondicion().ToString() & " " & Claves(c)).ToArray())
    End Sub

    <Fact>
    Public Sub RequisitosFaltantes_SegunEstadoYTipoConMensaje()
        Dim materias As New ArrayList From {New ForAll.MATERIAS(110, "QUIMICA", "", 1, 8, 10, 0, 1)}
        ' For 300, PRE, NOB and NOC count with type C, and SDE and REP count with type A. SDE and
        ' RC2 with C, and AP2 and AP3 with A, do not count, and 119 belongs to 301.
        Dim requisitos As New ArrayList From {
            Req(110, 300, E.PRE, "C"), Req(111, 300, E.SDE, "A"),
            Req(112, 300, E.REP, "A"), Req(113, 300, E.NOB, "C"),
            Req(114, 300, E.NOC, "C"), Req(115, 300, E.SDE, "C"),
            Req(116, 300, E.RC2, "C"), Req(117, 300, E.AP2, "A"),
            Req(118, 300, E.AP3, "A"), Req(119, 301, E.NOB, "A")}
        Dim faltantes As ArrayList = Nothing
        Dim local As ArrayList = Nothing
        Assert.True(fa.Regresa_LMaterias_Requisito_Faltantes(requisitos, "300", faltantes, local, materias))
        ' A text carries the requisite's name only when its key is in materias, which here holds
        ' just 110.
        Dim mensajes = faltantes.Cast(Of MR)().Select(Function(m) m.mrequisito & ":" & m.mAcursar & ":" & m.Regresa_Cadena_Edo()).ToArray()
        Assert.Equal({"110:300:porque esta PRE-INSCRITA la materia requisito:    QUIMICA",
                      "111:300:porque esta tiene REPROBADA 2 VECES la materia requisito:    ",
                      "112:300:porque esta tiene REPROBADA la materia requisito:    ",
                      "113:300:porque NO HA CURSADO la materia requisito:    ",
                      "114:300:porque FALTA la materia requisito:    "}, mensajes)
        ' Expects a single local entry for 300, with the keys in the order of the requisites.
        Assert.Equal("110,111,112,113,114", Claves(local.Cast(Of IXC)().Single()))

        ' Otra vez la misma materia: la entrada existente se completa sin repetir claves.
        requisitos.Add(Req(120, 300, E.CUR, "C"))
        Assert.True(fa.Regresa_LMaterias_Requisito_Faltantes(requisitos, "300", faltantes, local, materias))
        Assert.Equal("110,111,112,113,114,120", Claves(local.Cast(Of IXC)().Single()))

        ' Sin faltantes: False, y la lista local Nothing no se crea.
        Dim localVacia As ArrayList = Nothing
        Assert.False(fa.Regresa_LMaterias_Requisito_Faltantes(requisitos, "999", faltantes, localVacia, materias))
        ' faltantes still held 300's six requisites before this call, and the call leaves it
        ' empty.
        Assert.Empty(faltantes)
        Assert.Null(localVacia)
    End Sub

    <Fact>
    Public Sub InsertaActualiza_FusionaIgualesYAgregaLasNuevas()
        Dim lista As ArrayList = Nothing
        Dim primera = Consejo("201", 0, TC.REQUISITOS_MATERIAS)
        ' A Nothing list receives the entry object itself, not a copy.
        primera.Inserta_Actualiza_lInscripcionxConsejo(lista, primera.Regresa_lMateriasCondicionales())
        Assert.Same(primera, lista(0))
        Assert.Equal("0", Claves(lista(0)))

        ' Misma materia y tipo: se fusionan las claves (sin "0") y toma el id si la entrada no tenía.
        Dim misma = Consejo("201", 55, TC.REQUISITOS_MATERIAS, "101", "0", "102")
        misma.Inserta_Actualiza_lInscripcionxConsejo(lista, misma.Regresa_lMateriasCondicionales())
        Assert.Equal("0,101,102 55", Claves(lista.Cast(Of IXC)().Single()) & " " & primera.Regresa_id_inscripcionxConsejoTecnico())
        Dim otroId = Consejo("201", 77, TC.REQUISITOS_MATERIAS, "103")
        ' A second id, 77, does not replace the 55 already set; only 103 is added.
        otroId.Inserta_Actualiza_lInscripcionxConsejo(lista, otroId.Regresa_lMateriasCondicionales())
        Assert.Equal("0,101,102,103 55", Claves(lista(0)) & " " & primera.Regresa_id_inscripcionxConsejoTecnico())

        ' Otra materia, u otro tipo de condición, en una lista que ya tiene entradas: se agrega.
        Dim otra = Consejo("202", 0, TC.REQUISITOS_MATERIAS, "104")
        otra.Inserta_Actualiza_lInscripcionxConsejo(lista, otra.Regresa_lMateriasCondicionales())
        ' Same key 201 but a different condition type, so this becomes a separate entry rather
        ' than a merge.
        Dim otroTipo = Consejo("201", 0, TC.FALTAN_MAT_PENDIENTES, "105")
        otroTipo.Inserta_Actualiza_lInscripcionxConsejo(lista, otroTipo.Regresa_lMateriasCondicionales())
        ' The added entries are the very objects passed in, in call order.
        Assert.Equal({primera, otra, otroTipo}, lista.Cast(Of IXC)().ToArray())
        Assert.Equal("0,101,102,103", Claves(lista(0)))
        ' Un objeto hecho sin argumentos aún no tiene lista: la recibe con las claves que se le dan.
        Dim sinLista As New IXC()
        sinLista.Inserta_Actualiza_lInscripcionxConsejo(lista, New ArrayList From {"106"})
        Assert.Equal("106", Claves(lista(3)))
    End Sub

    <Fact>
    Public Sub InsertaCondicional_SoloEnLaEntradaDeLaMateriaSinRepetir()
        Dim lista As New ArrayList From {
            Consejo("201", 1, TC.REQUISITOS_MATERIAS, "101"),
            Consejo("202", 2, TC.REQUISITOS_MATERIAS, "102")}
        ' Finds the entry for 202 even though that entry is REQUISITOS_MATERIAS and the finder is
        ' CORTE, so the lookup goes by subject key alone.
        Dim buscador As New IXC("202", 0, TC.CORTE, "", "0")
        Assert.True(buscador.Inserta_lInscripcionxConsejo(lista, "103"))
        ' A repeated key still returns True but is not stored twice.
        Assert.True(buscador.Inserta_lInscripcionxConsejo(lista, "103"))
        Assert.Equal("101|102,103", Claves(lista(0)) & "|" & Claves(lista(1)))
        Dim ajeno As New IXC("999", 0, TC.CORTE, "", "0")
        ' No matching key, an empty list and Nothing all give False.
        Assert.False(ajeno.Inserta_lInscripcionxConsejo(lista, "104"))
        Assert.False(ajeno.Inserta_lInscripcionxConsejo(New ArrayList(), "104"))
        Assert.False(ajeno.Inserta_lInscripcionxConsejo(Nothing, "104"))
    End Sub

    <Fact>
    Public Sub ListaLocalAGlobal_CopiaNuevasYActualizaExistentes()
        Dim local As New ArrayList From {
            Consejo("201", 9, TC.REQUISITOS_MATERIAS, "0", "101", "102"),
            Consejo("202", 8, TC.FALTA_SS, "103")}
        Dim vacia As ArrayList = Nothing
        ' With a Nothing target, the local entries are copied into a new list, so later changes to
        ' local don't reach it.
        fa.Insertar_lInscripcionxConsejoLocal_Insertar_lInscripcionxConsejo(vacia, local)
        Dim copia = CType(vacia(1), IXC)
        Assert.NotSame(local(1), copia)
        Assert.Equal("202 8 FALTA_SS 103", copia.RegresaClaveMateria() & " " & copia.Regresa_id_inscripcionxConsejoTecnico() & " " & copia.RegresaTipoCondicion().ToString() & " " & Claves(copia))

        Dim lGlobal As New ArrayList From {
            Consejo("201", 0, TC.CORTE, "102", "100"),
            Consejo("300", 3, TC.CORTE, "107")}
        ' Merges by key alone. Local 201 joins the CORTE entry, taking id 9 because that entry had
        ' 0 and appending 101 after 102 and 100, without repeating 102 or adding "0". 202 has no
        ' match and is appended, and 300 is left untouched.
        fa.Insertar_lInscripcionxConsejoLocal_Insertar_lInscripcionxConsejo(lGlobal, local)
        Assert.Equal(3, lGlobal.Count)
        Assert.Equal(9L, CType(lGlobal(0), IXC).Regresa_id_inscripcionxConsejoTecnico())
        Assert.Equal("102,100,101|107|103", Claves(lGlobal(0)) & "|" & Claves(lGlobal(1)) & "|" & Claves(lGlobal(2)))
    End Sub

End Class
