Imports E = Compartida.ForAll.EDOMATERIAS
Imports N = Compartida.ForAll.NIVELES
Imports MR = Compartida.ForAll.MAT_REQUISITO
Imports MF = Compartida.ForAll.MAT_FALTANTES
Imports MatSig = Compartida.ForAll.MAT_SIGUIENTE

Public Class ListasRequisitosPruebas

    Private ReadOnly fa As New ForAll()

    ' Tabla con columnas del tipo del primer renglón, como las llena SqlDataAdapter.
    Private Shared Function Tabla(columnas As String, ParamArray filas As Object()()) As DataTable
        Dim dt As New DataTable
        Dim nombres = columnas.Split(","c)
        For c As Integer = 0 To nombres.Length - 1
            dt.Columns.Add(nombres(c), filas(0)(c).GetType())
        Next
        For Each fila In filas
            dt.Rows.Add(fila)
        Next
        Return dt
    End Function

    Private Shared Function Tabla1() As DataTable
        ' Plan table in which 101 and 102 are level 1 and 103 is level 2.
        Return Tabla("clave_materia,nivel", {101, 1}, {102, 1}, {103, 2})
    End Function

    Private Shared Function Siguiente(llevada As Integer, sig As Integer, tipoBase As String, tipoSig As String) As MatSig
        ' Every next-subject entry built here has level III, which is the level later given to
        ' added optional entries.
        Return New MatSig(llevada, sig, N.III, 0, tipoBase, tipoSig, N.II, E.NOC)
    End Function

    Private Shared Function Faltantes(lista As ArrayList) As String
        Return String.Join(" ", lista.Cast(Of MF)().Select(Function(m) m.mfaltante & "/" & m.nivel.ToString() & "/" & m.edo_materia.ToString()))
    End Function

    <Fact>
    Public Sub KardexDelAlumno_ActualizaRequisitosSiguientesYFaltantes()
        ' 101 and 102 each appear as the requirement of two subjects.
        Dim dtReq = Tabla("clave_materia_r,clave_materia,Cursada_o_Aprobada", {101, 201, "A"}, {102, 202, "C"}, {103, 203, "A"}, {101, 204, "A"}, {102, 205, "C"})
        Dim ds As New DataSet
        ' Table 0 links each subject to its next subjects. Table 1 gives the type of each next
        ' subject, so 203 is OPTA there even though table 0 says OBLI.
        ds.Tables.Add(Tabla("clave_materia,clave_materia_siguiente,nivel,materia_comun,tipo_materia", {101, 201, 2, 0, "OBLI"}, {102, 202, 2, 1, "OBLI"}, {103, 203, 3, 0, "OBLI"}, {103, 206, 3, 0, "OBLI"}))
        ds.Tables.Add(Tabla("clave_materia_siguiente,tipo_materia", {201, "OBLI"}, {202, "OBLI"}, {203, "OPTA"}, {206, "OBLI"}))
        Dim requisitos = fa.Genera_lista_mat_requisito(dtReq, Nothing, Tabla1())
        Dim optaOblig As ArrayList = Nothing
        Dim siguientes = fa.Genera_lista_mat_siguientes(ds, Nothing, optaOblig, Tabla1())
        Dim falta As ArrayList = Nothing

        ' Each tuple is a kardex entry: clave, state and level. The four updates run in this order
        ' for each entry, all working on the same lists.
        For Each k In {Tuple.Create("101", E.AP1, N.I), Tuple.Create("102", E.REP, N.I), Tuple.Create("103", E.CUR, N.II)}
            requisitos = fa.Cambiar_EDO_lMaterias_Requisito(k.Item1, k.Item2, requisitos)
            siguientes = fa.Cambiar_EDO_lMaterias_Siguientes(k.Item1, k.Item2, siguientes)
            falta = fa.Regresa_Lista_Materias_FaltantesxNivel(k.Item1, k.Item2, k.Item3, falta, 1)
            optaOblig = fa.Regresa_Lista_Materias_Optativas_Obligatorias(k.Item1, k.Item2, optaOblig, requisitos, siguientes)
        Next

        ' Once 101 is AP1, both of its requirements, 201 and 204, are removed. The others keep
        ' their rows and take the state of their required subject.
        Assert.Equal({"102>202 REP C", "103>203 CUR A", "102>205 REP C"},
                     requisitos.Cast(Of MR)().Select(Function(r) r.mrequisito & ">" & r.mAcursar & " " & r.edo_requisito.ToString() & " " & r.tipoRequisito).ToArray())
        ' 103 appears twice because it has two next subjects. Only 101, the approved one, is
        ' marked pasada.
        Assert.Equal({"101:AP1:True:OBLI", "102:REP:False:OBLI", "103:CUR:False:OPTA", "103:CUR:False:OBLI"},
                     siguientes.Cast(Of MatSig)().Select(Function(s) s.mllevada & ":" & s.edo_mllevada.ToString() & ":" & s.pasada & ":" & s.mtipo_siguiente).ToArray())
        ' AP1 of 101 adds no missing subject. The REP and CUR entries are added with the level
        ' from their tuple.
        Assert.Equal("102/I/REP 103/II/CUR", Faltantes(falta))
        ' 101's only next subject is OBLI to OBLI, so no optional entry is added.
        Assert.Empty(optaOblig)
    End Sub

    <Fact>
    Public Sub GeneraListas_ConviertenRenglonesYVacianLaListaAnterior()
        Dim anterior As New ArrayList From {"vieja", "otra"}
        Dim req = fa.Genera_lista_mat_requisito(Tabla("clave_materia_r,clave_materia,Cursada_o_Aprobada", {103, 201, "A"}, {999, 202, "C"}, {101, 203, "C"}), anterior, Tabla1())
        ' The previous list keeps its count of 2, but each item is set to Nothing in place.
        Assert.Equal({Nothing, Nothing}, anterior.ToArray())
        ' Levels come from the plan table: 103 gives II, 101 gives I, and 999, which is not in the
        ' plan, gives ENC. Every new requirement starts as NOC.
        Assert.Equal({N.II, N.ENC, N.I}, req.Cast(Of MR)().Select(Function(r) r.nivel_requisito).ToArray())
        Assert.True(req.Cast(Of MR)().All(Function(r) r.edo_requisito = E.NOC))

        Dim r1 = CType(fa.Genera_lista_mat_revalidadas(Tabla("clave_materia_revalidada,clave_materia,clave_plan_estudios,clave_tipo,incluyente", {501, 601, "2015", CShort(2), True}, {502, 602, "2019", CShort(1), False}), New ArrayList From {"x"})(1), ForAll.MAT_REVALIDADAA)
        Assert.Equal("502 602 2019 1 False", r1.MateriaRevalidada() & " " & r1.MateriaLlevada() & " " & r1.Plan() & " " & r1.TipoMateria() & " " & r1.Incluyente())
        ' The area enum of the second subject converts to 2, its clave_area.
        Dim m1 = CType(fa.Genera_lista_materias(Tabla("clave_materia,nombre,clave_habitat,numero_examenes,creditos,clave_tipo,clave_area,nivel", {101, "ALGEBRA", "015", 2, 8, 10, 1, 1}, {102, "DIBUJO", "015", 1, 6, 20, 2, 3}), Nothing)(1), ForAll.MATERIAS)
        Assert.Equal("102 DIBUJO 6 20 2 3", m1.clave_materia & " " & m1.nombre & " " & m1.creditos & " " & m1.tipo_materia & " " & CInt(m1.area) & " " & m1.nivel)

        Dim dtElec = Tabla("clave_materia,materia,clave_materia_opcion,materia_opcion,nivel,clave_tipo", {"700", "ELECTIVA", "701", "OPCION A", 5, 1}, {"700", "ELECTIVA", "702", "OPCION B", 6, 2})
        Dim elec = fa.Genera_Lista_Materias_ElectivasxOpcion(dtElec, Nothing)
        Dim e1 = CType(elec(1), ForAll.MAT_ELECTIVASXOPCION)
        ' The DataTable argument is ByRef and is released to Nothing after conversion.
        Assert.Null(dtElec)
        Assert.Equal("700 702 6 2", e1.RegresaMateriaPlanEstudio() & " " & e1.Regresa_ClaveMateriaElectivaOpcion() & " " & e1.Regresa_Nivel() & " " & CInt(e1.RegresaTipoModalidad()))
        ' A Nothing table gives Nothing, even when a previous list is passed.
        Assert.Null(fa.Genera_Lista_Materias_ElectivasxOpcion(Nothing, elec))

        ' Siguientes: se descartan los renglones sin tipo y la llevada sin calificación queda en ENC; la lista ByRef de
        ' optativas se rehace vacía.
        Dim ds As New DataSet
        ds.Tables.Add(Tabla("clave_materia,clave_materia_siguiente,nivel,materia_comun,tipo_materia", {103, 299, 4, 0, "OBLI"}, {101, 201, 2, 3, "OPTA"}, {102, 202, 3, 0, "OBLI"}, {104, 203, 3, 0, "OBLI"}))
        ds.Tables.Add(Tabla("clave_materia_siguiente,tipo_materia", {202, "OBLI"}, {201, "OPTA"}, {203, "OBLI"}))
        Dim viejaOpta As New ArrayList From {New MF(1, N.I, E.NOC)}
        Dim opta = viejaOpta
        Dim sig = fa.Genera_lista_mat_siguientes(ds, New ArrayList From {"x"}, opta, Tabla1())
        ' opta now refers to a new empty list, while the old list keeps one slot set to Nothing.
        ' 103>299 is dropped because 299 has no type in table 1. 104 is not in the plan, so its
        ' level is ENC. materia_comun 3 gives True and 0 gives False.
        Assert.Empty(opta)
        Assert.Null(viejaOpta(0))
        Assert.Equal({"101>201 II/I True OPTA/OPTA", "102>202 III/I False OBLI/OBLI", "104>203 III/" & N.ENC.ToString() & " False OBLI/OBLI"},
                     sig.Cast(Of MatSig)().Select(Function(s) s.mllevada & ">" & s.msiguiente & " " & s.nivel_siguiente.ToString() & "/" & s.nivel_llevada.ToString() & " " & s.mcomun & " " & s.mtipo_base & "/" & s.mtipo_siguiente).ToArray())
    End Sub

    <Fact>
    Public Sub Faltantes_SoloEstadosNoAprobadosYConModificarLista()
        Dim lista As ArrayList = Nothing
        ' Every state of the enum is fed in order. Only the seven listed in the assert are added,
        ' and each keeps the given clave and level.
        For Each edo In [Enum].GetValues(GetType(E))
            lista = fa.Regresa_Lista_Materias_FaltantesxNivel("300", edo, N.IV, lista, 1)
        Next
        Assert.Equal("300/IV/REP 300/IV/SDE 300/IV/CUR 300/IV/NOP 300/IV/NOB 300/IV/RC2 300/IV/REV_CUR", Faltantes(lista))
        ' With the last argument 0 the list is not changed, and the count stays 7.
        fa.Regresa_Lista_Materias_FaltantesxNivel("301", E.REP, N.IV, lista, 0)
        Assert.Equal(7, lista.Count)
        ' An approved state on a Nothing list gives Nothing. With 0 and a Nothing list the result
        ' is an empty list.
        Assert.Null(fa.Regresa_Lista_Materias_FaltantesxNivel("301", E.AP1, N.IV, Nothing, 1))
        Assert.Empty(fa.Regresa_Lista_Materias_FaltantesxNivel("301", E.REP, N.IV, Nothing, 0))
    End Sub

    <Fact>
    Public Sub MateriaAprobada_QuitaRequisitosYMueveOptativas()
        Dim req As New ArrayList From {
            New MR(301, 501, N.I, E.NOC, "A", ""),
            New MR(301, 502, N.I, E.NOC, "A", ""),
            New MR(302, 503, N.I, E.NOC, "A", "")}
        Dim sig As New ArrayList From {
            Siguiente(301, 401, "OPTA", "OPTA"), Siguiente(302, 402, "OPTA", "OBLI"),
            Siguiente(303, 403, "OBLI", "OPTA"), Siguiente(304, 404, "OPTA", "OBLI")}

        ' Un estado no aprobado no toca ninguna lista.
        Dim opta As ArrayList = Nothing
        ' A failing state returns the passed list, here Nothing, and leaves the three requirements
        ' alone.
        Assert.Null(fa.Regresa_Lista_Materias_Optativas_Obligatorias("301", E.REP, opta, req, sig))
        Assert.Equal(3, req.Count)

        ' AP2 of 301 removes both of its requirements, so only 302 remains. It adds next subject
        ' 401 at level III as NOC and marks the 301 entry pasada with AP2.
        opta = fa.Regresa_Lista_Materias_Optativas_Obligatorias("301", E.AP2, Nothing, req, sig)
        Assert.Equal(302, req.Cast(Of MR)().Single().mrequisito)
        Assert.Equal("401/III/NOC", Faltantes(opta))
        Assert.True(CType(sig(0), MatSig).pasada AndAlso CType(sig(0), MatSig).edo_mllevada = E.AP2)
        ' Ya pasada: no se vuelve a procesar.
        opta = fa.Regresa_Lista_Materias_Optativas_Obligatorias("301", E.AP3, opta, req, sig)
        Assert.Equal(E.AP2, CType(sig(0), MatSig).edo_mllevada)

        ' Two identical entries for 304 are added before 304 is processed.
        opta.Add(New MF(304, N.II, E.NOC))
        opta.Add(New MF(304, N.II, E.NOC))
        For Each clave In {"302", "303", "304"}
            opta = fa.Regresa_Lista_Materias_Optativas_Obligatorias(clave, E.AP1, opta, req, sig)
        Next
        ' 302 and 303 add nothing. After 304 both duplicate entries are gone and 404 is added.
        ' Every requirement is removed, and every next-subject entry is marked pasada.
        Assert.Equal("401/III/NOC 404/III/NOC", Faltantes(opta))
        Assert.Empty(req)
        Assert.True(sig.Cast(Of MatSig)().All(Function(s) s.pasada))
    End Sub

End Class
