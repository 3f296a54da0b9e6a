''' <summary>
''' Checks the subject-catalog and classification helpers against in-memory lists and DataTables,
''' with no database involved. Each test creates its own instance and builds its inputs by hand:
''' MATERIAS and MAT_ELECTIVASXOPCION lists, plus tables from NivelesPruebas.Tabla. The first test
''' chains the lookups: the key found by name feeds the name, type and level lookups. The type
''' string is then converted to Short for the obligatory and elective checks. Later tests cover type
''' codes, inscription-state mapping, English and workshop labels on schedule rows, and group
''' capacity lookup, each with known, unknown and Nothing inputs.
''' </summary>
Public Class CatalogoPruebas
    <Fact>
    Public Sub Catalogo_DaNombreClaveTipoYNivelDeVariasMaterias()
        Dim f As New ForAll()
        Dim materias As New ArrayList From {New ForAll.MATERIAS(1205, "Cálculo I", "", 1, 8, 1, ForAll.AREAS.TEC, 1),
                                            New ForAll.MATERIAS(1310, "Optativa de Humanidades", "", 1, 6, 2, ForAll.AREAS.HUM, 3),
                                            New ForAll.MATERIAS(1400, "Taller de Tesis", "", 1, 4, 30, ForAll.AREAS.TAL, 9)}
        Dim plan = NivelesPruebas.Tabla({"clave_materia", "nivel"}, {"1205", 1}, {"1310", 3}, {"1400", 9})
        Dim nombres = {"Cálculo I", "Optativa de Humanidades", "Taller de Tesis"}
        Dim tipos = {"1", "2", "30"}, niveles As Short() = {1, 3, 9}
        Dim obligatoria = {True, False, True}, optativa = {False, True, False}
        For i = 0 To 2
            ' The name is upper-cased and padded with spaces, so the lookup must ignore case and
            ' surrounding whitespace. The key it returns feeds every lookup that follows.
            Dim clave = f.Regresa_CLave_Materia(materias, "  " & nombres(i).ToUpper() & " ")
            Assert.Equal(nombres(i), f.Busca_Nombre_Materia2(clave, materias))
            Assert.Equal(tipos(i), f.Busca_ClaveTipoMateria(clave, materias))
            ' A key with a trailing space still matches its plan row.
            Assert.Equal(niveles(i), f.Busca_Nivel_Materia(clave & " ", plan))
            Assert.Equal(CType(niveles(i), ForAll.NIVELES), f.Regresa_Nivel_Materia(clave, plan))
            ' Converting the type string to Short gives codes 1, 2 and 30. Among these, only 2 is
            ' not obligatory when the flag is False.
            Assert.Equal(obligatoria(i), f.Es_Obligatoria(CShort(tipos(i)), False))
            Assert.Equal(optativa(i), f.Es_Optativa(CShort(tipos(i))))
        Next
        ' Lo que no está en el catálogo.
        Assert.Equal("0", f.Regresa_CLave_Materia(materias, "Física"))
        Assert.Equal("", f.Busca_Nombre_Materia2("9999", materias))
        Assert.Equal("", f.Busca_ClaveTipoMateria("9999", materias))
        ' An unknown key gives level 20 from Busca_Nivel_Materia and NIVELES.CB from
        ' Regresa_Nivel_Materia.
        Assert.Equal(20, f.Busca_Nivel_Materia("9999", plan))
        Assert.Equal(ForAll.NIVELES.CB, f.Regresa_Nivel_Materia("9999", plan))
        ' DataTable.Clone copies only the schema, so this table has no rows, and the same unknown
        ' key now gives NIVELES.I.
        Assert.Equal(ForAll.NIVELES.I, f.Regresa_Nivel_Materia("9999", plan.Clone()))
    End Sub

    <Fact>
    Public Sub TiposDeMateria_ObligatoriaOptativaYTipoParaInscribir()
        Dim f As New ForAll()
        ' These codes are obligatory whatever the flag.
        For Each t As Short In {1, 3, 4, 6, 7, 9, 10}
            Assert.True(f.Es_Obligatoria(t, True) AndAlso f.Es_Obligatoria(t, False), t.ToString())
        Next
        ' These codes are obligatory only when the flag is False.
        For Each t As Short In {11, 30, 40, 60, 70}
            Assert.True(f.Es_Obligatoria(t, False) AndAlso Not f.Es_Obligatoria(t, True), t.ToString())
        Next
        Assert.False(f.Es_Obligatoria(2, False))
        Assert.True(f.Es_Optativa(20) AndAlso f.Es_Optativa(21))

        ' The workshop table lists 800 under clave_materia_r. Whether the key is in it, together
        ' with the type code and flag, picks each TIPOMATERIAS value below.
        Dim taller = NivelesPruebas.Tabla({"clave_materia_r"}, {"800"})
        Assert.Equal(ForAll.TIPOMATERIAS.OBLI_TAL, f.Regresa_Tipo_Materia(2, True, taller, "800"))
        Assert.Equal(ForAll.TIPOMATERIAS.OBLI_COM_TAL, f.Regresa_Tipo_Materia(1, True, taller, "801"))
        Assert.Equal(ForAll.TIPOMATERIAS.OBLI_IND_TAL, f.Regresa_Tipo_Materia(9, False, Nothing, "801"))
        Assert.Equal(ForAll.TIPOMATERIAS.OPTA_IND_TAL, f.Regresa_Tipo_Materia(2, False, taller, "801"))
        Assert.Equal(ForAll.TIPOMATERIAS.NO_VALIDO, f.Regresa_Tipo_Materia(5, False, taller, "801"))
        Assert.Equal(ForAll.TIPOMATERIAS.OBLI_TAL, f.Regresa_Tipo_Materia(8, False, taller, "801"))

        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_BAJA, f.Regresa_Edo_Inscripcion(ForAll.PROCESO_FINAL_REALIZAR.E_INSCRIPCION))
        Assert.Equal(ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, f.Regresa_Edo_Inscripcion(ForAll.PROCESO_FINAL_REALIZAR.I_INSCRIPCION))
        Assert.Equal(ForAll.EDO_INSCRIPCION.INSCRITA, f.Regresa_Edo_Inscripcion(ForAll.PROCESO_FINAL_REALIZAR.TODO))
        Assert.Equal(ForAll.EDO_INSCRIPCION.DESCONOCIDO, f.Regresa_Edo_Inscripcion(ForAll.PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION))

        Dim opciones As New ArrayList From {New ForAll.MAT_ELECTIVASXOPCION("700", "A", "710", "O", 5, False, False, 1),
                                            New ForAll.MAT_ELECTIVASXOPCION("701", "B", "711", "O", 6, False, False, 1)}
        ' A match counts on the first key of an option (701), not its third (711), and a Nothing
        ' list returns False.
        Assert.True(f.Esta_Materia_Electiva_Complementaria(opciones, "701"))
        Assert.False(f.Esta_Materia_Electiva_Complementaria(opciones, "711"))
        Assert.False(f.Esta_Materia_Electiva_Complementaria(Nothing, "701"))
    End Sub

    <Fact>
    Public Sub InglesTallerYCupos_DeLosGruposDeHorarios()
        Dim f As New ForAll()
        Dim ingles = NivelesPruebas.Tabla({"clave_materia"}, {"3001"}, {"3002"})
        Assert.True(f.Valida_Clave_Ingles("3002", ingles))
        Assert.False(f.Valida_Clave_Ingles("3003", ingles))

        Dim horarios = NivelesPruebas.Tabla({"id_idioma_materia", "clave_materia", "clave_grupo"},
                             {2, "3001", "01"}, {3, "3001", "01"}, {3, "4000", "02"}, {0, "5000", "01"}, {7, "6000", "01"}, {2, "3001", "03"})
        ' The six schedule rows produce four entries. Group 01 of 3001 has rows with ids 2 and 3
        ' and still reads as English, while 6000 gets no label.
        Dim lista = f.Regresa_Materias_Ingles(horarios, New ArrayList)
        Assert.Equal(4, lista.Count)
        Assert.Equal("   (.. Idioma inglés ..)", f.Regresa_Texto_Materia_Aceptar("3001", "01", lista))
        Assert.Equal("   (.. TALLER Interdisciplinario ..)", f.Regresa_Texto_Materia_Aceptar("4000", "02", lista))
        Assert.Equal("", f.Regresa_Texto_Materia_Aceptar("6000", "01", lista))
        Assert.Equal("   (.. Idioma inglés ..)", f.Regresa_Texto_Materia_Aceptar("3001", "03", lista))

        Dim cupos = NivelesPruebas.Tabla({"clave_materia", "clave_grupo", "cupo"}, {"3001", "01", 30}, {"3001", "02", 0}, {"4000", "01", 25})
        Dim grupo = NivelesPruebas.Tabla({"clave_materia", "clave_grupo"}, {"3001", "02"}, {"4000", "01"}, {"4000", "03"})
        Dim encontro As Boolean
        ' Group 02 of 3001 has capacity 0, yet encontro is True, so a zero capacity is told apart
        ' from a missing group.
        Assert.Equal(0S, f.RegresaCupoxMateria(cupos, grupo.Rows(0), encontro))
        Assert.True(encontro)
        Assert.Equal(25S, f.RegresaCupoxMateria(cupos, grupo.Rows(1), encontro))
        ' Group 03 of 4000 has no cupo row, so the result is 0 and encontro turns False.
        Assert.Equal(0S, f.RegresaCupoxMateria(cupos, grupo.Rows(2), encontro))
        Assert.False(encontro)
    End Sub
End Class
