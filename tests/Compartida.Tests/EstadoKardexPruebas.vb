''' <summary>
''' Checks how ForAll derives an EDOMATERIAS state for a subject key from kardex rows, the inscribed
''' and revalidation lists, the current cycle and a per-key type code. Kardex builds the in-memory
''' DataSet that most tests use: a single table whose rows keep the order they are given, so each
''' key's rows stay together. One test instead inserts rows through the shared BaseDatosPrueba
''' fixture and reads them back with Consulta_MateriasxKardex_BD. Besides each returned state, the
''' tests check the ByRef outputs the methods fill, such as ciclo, periodo, tipo and the inscription
''' state.
''' </summary>
Public Class EstadoKardexPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    ''' <summary>
    ''' xUnit shares this fixture across the class's tests; only the database-backed test uses it.
    ''' </summary>
    Private ReadOnly bd As BaseDatosPrueba

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
    End Sub

    ' Renglones {clave, estado, oportunidad, tipo de examen[, ciclo, periodo]}, agrupados por clave; sin ciclo, 2021-2022 S1.
    Friend Shared Function Kardex(ParamArray filas As Object()()) As DataSet
        Dim dt As New DataTable()
        ' Indexed by the column count at the moment each column is added, so every name gets the
        ' type at its own position: clave_materia is Integer, numero_oportunidad and
        ' clave_tipo_examen are Decimal, and the other three are String.
        Dim tipos = {GetType(Integer), GetType(String), GetType(Decimal), GetType(Decimal), GetType(String), GetType(String)}
        For Each c In {"clave_materia", "estado_materia", "numero_oportunidad", "clave_tipo_examen", "clave_ciclo_escolar", "periodo"}
            dt.Columns.Add(c, tipos(dt.Columns.Count))
        Next
        For Each f In filas
            ' A four-value row gets "2021-2022" and "S1" appended, and any other row is added as
            ' given. DataTable converts each value to its column's type, so {101, "A", 1, 1}
            ' stores oportunidad and tipo as Decimal 1.
            dt.Rows.Add(If(f.Length = 4, f.Concat({"2021-2022", "S1"}).ToArray(), f))
        Next
        Dim ds As New DataSet()
        ds.Tables.Add(dt)
        Return ds
    End Function

    ''' <summary>
    ''' Builds an INSCRITA entry with clave as both the plan key and the revalidated key, modality
    ''' NORMAL unless another is given, and group "001".
    ''' </summary>
    Private Shared Function Inscrita(clave As String, Optional modalidad As ForAll.TIPO_MODALIDAD_PRE = ForAll.TIPO_MODALIDAD_PRE.NORMAL) As ForAll.MAT_INSCRITAA
        Return New ForAll.MAT_INSCRITAA(clave, 1, clave, modalidad, 3, ForAll.TIPOMATERIAS.OBLI_NCO, ForAll.EDO_INSCRIPCION.INSCRITA, "", "001", 1)
    End Function

    <Fact>
    Public Sub RegresaEdoMateria_DaElEstadoDeCadaMateriaDelMapa()
        Dim f As New ForAll()
        Dim ds = Kardex({101, "A", 1, 1}, {102, "R", 1, 1, "2022-2023", "S2"}, {103, "R", 1, 1}, {103, "R", 2, 2}, {104, "R", 1, 1})
        Dim inscritas As New ArrayList From {Inscrita("104"), Inscrita("105"), Inscrita("901", ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL)}
        ' Links kardex key 109 to 901, the key under which the last inscrita is entered with
        ' REV_NORMAL, so 109 is expected to come back REV_CUR.
        Dim catalogo As New ArrayList From {New ForAll.MAT_REVALIDADAA(109, 901, "2013", 1, False)}
        ' Holds the type code passed for each key. Only 107 (2) and 108 (5) differ, and with no
        ' kardex row and no inscription they are expected to give NOP and PCU, while 106 with 1
        ' gives NOB.
        Dim tipos As Short() = {1, 1, 1, 1, 1, 1, 2, 5, 1}
        Dim esperados = {ForAll.EDOMATERIAS.AP1, ForAll.EDOMATERIAS.REP, ForAll.EDOMATERIAS.SDE, ForAll.EDOMATERIAS.RC2, ForAll.EDOMATERIAS.CUR,
                         ForAll.EDOMATERIAS.NOB, ForAll.EDOMATERIAS.NOP, ForAll.EDOMATERIAS.PCU, ForAll.EDOMATERIAS.REV_CUR}
        ' Checks key 101+i. Keys 101 to 103 have only kardex rows; 104 has one R row and is also
        ' inscribed, so RC2 is expected; 105 is only inscribed; 106 to 108 appear nowhere; and 109
        ' is reached through the catalog.
        For i = 0 To 8
            Dim clave = CStr(101 + i), ciclo = "", periodo = ""
            Dim edoIns = ForAll.EDO_INSCRIPCION.DESCONOCIDO
            ' Creates fresh lists for each key, so the outputs of one call can't carry into the
            ' next.
            Dim pre As New ArrayList, ini As New ArrayList, sesion As New ArrayList, encontradas As ArrayList = Nothing
            Dim r = f.Regresa_Edo_Materia(clave, ds, inscritas, tipos(i), catalogo, pre, edoIns, ForAll.PROCESO_REALIZAR.INSCRIBIR,
                                          ciclo, periodo, encontradas, "2023-2024", "S2", "2023-2024", "S2", "001", ini, sesion)
            ' Uses Assert.True with a message, so a failure names the key and the state that came
            ' back.
            Assert.True(esperados(i) = r, clave & ": " & r.ToString())
            ' Only 102 has a row outside the default cycle, and its ciclo and periodo are read
            ' back from that row.
            If i = 1 Then Assert.Equal({"2022-2023", "S2"}, {ciclo, periodo})
            If i = 4 Then Assert.Equal(ForAll.EDO_INSCRIPCION.INSCRITA, edoIns)
        Next
    End Sub

    ' El kardex que carga Consulta_MateriasxKardex_BD: 6102 reprobada en S1 y aprobada en S2, con 6103 entre las dos.
    <Fact>
    Public Sub KardexDeLaBase_DaElEstadoDeCadaMateria()
        Dim f As New ForAll()
        bd.Ejecuta("insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, estado_materia, numero_oportunidad, clave_tipo_examen) values " &
                   "(260001, '001', 2013, 2022, 6101, '2021-2022', 'S1', 'A', 1, 1), (260001, '001', 2013, 2022, 6102, '2021-2022', 'S1', 'R', 1, 1), " &
                   "(260001, '001', 2013, 2022, 6103, '2021-2022', 'S1', 'A', 1, 1), (260001, '001', 2013, 2022, 6102, '2021-2022', 'S2', 'A', 2, 2)")
        ' Loads the kardex of student 260001 for career 001, plan 2013 and generation 2022, the
        ' same values inserted above.
        Dim ds = f.Consulta_MateriasxKardex_BD("260001", bd.Conexion(), "001", "2013", 2022)
        Dim ciclo = "", periodo = "", edoIns = ForAll.EDO_INSCRIPCION.DESCONOCIDO, encontradas As ArrayList = Nothing
        ' 6101 has a single A row at oportunidad 1 and is expected as AP1 under PREINSCRIBIR for
        ' 2023-2024 S1. edoIns and encontradas are then reused by the next call.
        Assert.Equal(ForAll.EDOMATERIAS.AP1, f.Regresa_Edo_Materia("6101", ds, New ArrayList, 1, New ArrayList, New ArrayList, edoIns, ForAll.PROCESO_REALIZAR.PREINSCRIBIR,
                     ciclo, periodo, encontradas, "2023-2024", "S1", "2023-2024", "S1", "001", New ArrayList, New ArrayList))
        Assert.Equal(ForAll.EDOMATERIAS.AP2, f.Regresa_Edo_Materia_no_existia_preinscrita("6102", ds, New ArrayList, ForAll.TIPOS_MATERIAS.OBLIGATORIA, New ArrayList, New ArrayList, edoIns,
                     "2023-2024", "2023-2024", "S1", "S1", ForAll.PROCESO_REALIZAR.PREINSCRIBIR, encontradas, New ArrayList, New ArrayList))
    End Sub

    <Fact>
    Public Sub AprobadaYReprobada_SiguenOportunidadYTipoDeExamen()
        Dim f As New ForAll()
        ' Each key's rows are contiguous: key 1 is at row 0, key 2 at rows 1 and 2, key 3 at row 3
        ' and key 4 at row 4. Keys 5 to 8 take one row each from row 5, and key 9 takes rows 9 and
        ' 10.
        Dim ds = Kardex({1, "A", 1, 12}, {2, "R", 1, 1}, {2, "A", 2, 2}, {3, "A", 2, 12}, {4, "A", 1, 4}, {5, "R", 1, 1},
                        {6, "R", 4, 2, "2021-2022", "S2"}, {7, "R", 1, 12}, {8, "R", 1, 4}, {9, "R", 1, 1}, {9, "R", 2, 4, "2021-2022", "S2"})
        Dim esperados = {ForAll.EDOMATERIAS.AP1, ForAll.EDOMATERIAS.AP2, ForAll.EDOMATERIAS.AP3, ForAll.EDOMATERIAS.AP3}
        Dim ciclo = "", periodo = "", tipo As ForAll.TIPOEXAMEN
        ' Holds the row index of the first row of keys 1 to 4, the position the index overload
        ' starts walking from.
        Dim inicios As Short() = {0, 1, 3, 4}
        For i = 0 To 3
            Assert.Equal(esperados(i), f.Esta_materia_Aprobada(inicios(i), ds, CStr(i + 1), ciclo, periodo))
            Dim edo As ForAll.EDOMATERIAS, esta As Boolean
            ' This overload locates the key itself and reports the state through edo and esta.
            Assert.True(f.Esta_materia_Aprobada(ds, CStr(i + 1), edo, esta))
            Assert.Equal(esperados(i), edo)
            ' Selects the same key's rows by filter rather than by position; for example, key 2
            ' yields two rows.
            f.ObtenerEstadoMateriaCursada(ds.Tables(0).Select("clave_materia = " & (i + 1)), "", "", tipo, edo)
            Assert.Equal(esperados(i), edo)
        Next
        ' Every row read for keys 1 to 4 uses the default cycle, so these are the last values
        ' written.
        Assert.Equal({"2021-2022", "S1"}, {ciclo, periodo})
        ' El recorrido se detiene en la siguiente clave.
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.Esta_materia_Aprobada(5, ds, "5", ciclo, periodo))
        Dim e As ForAll.EDOMATERIAS, estaMat As Boolean
        ' Key 5 is present but its only row is R, so the result is False with estaMat True and e
        ' NOC.
        Assert.False(f.Esta_materia_Aprobada(ds, "5", e, estaMat))
        Assert.True(estaMat)
        Assert.Equal(ForAll.EDOMATERIAS.NOC, e)

        Assert.Equal(ForAll.EDOMATERIAS.REP, f.Esta_materia_Reprobada(5, ds, "5", ciclo, periodo, tipo))
        ' Key 6 has one R row with oportunidad 4 and clave_tipo_examen 2 in S2, and its cycle,
        ' period and type come out as 2021-2022, S2 and EXTRA.
        Assert.Equal(ForAll.EDOMATERIAS.SDE, f.Esta_materia_Reprobada(6, ds, "6", ciclo, periodo, tipo))
        Assert.Equal({"2021-2022", "S2"}, {ciclo, periodo})
        Assert.Equal(ForAll.TIPOEXAMEN.EXTRA, tipo)
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.Esta_materia_Reprobada(7, ds, "7", ciclo, periodo, tipo)) ' acreditación no cuenta
        Assert.Equal(ForAll.EDOMATERIAS.NOC, f.Esta_materia_Reprobada(8, ds, "8", ciclo, periodo, tipo)) ' sólo regularización
        ' Ordinario y luego regularización reprobados: REP con los datos del último renglón contado.
        Assert.Equal(ForAll.EDOMATERIAS.REP, f.Esta_materia_Reprobada(9, ds, "9", ciclo, periodo, tipo))
        ' REGU comes from key 9's second row, the one with clave_tipo_examen 4 in S2.
        Assert.Equal(ForAll.TIPOEXAMEN.REGU, tipo)
    End Sub

    <Fact>
    Public Sub MateriaNoPreinscrita_ReprobadaCuentaSoloSiEsDeUnCicloNoPosterior()
        Dim f As New ForAll()
        ' Measured against 2023-2024 S1, key 4's only R row is in the later 2024-2025 cycle and is
        ' expected as NOC. Key 5 has no row at all and gives PCU.
        Dim ds = Kardex({1, "A", 1, 1}, {2, "R", 1, 1}, {3, "R", 1, 1}, {3, "R", 2, 2}, {4, "R", 1, 1, "2024-2025", "S1"})
        Dim esperado = {ForAll.EDOMATERIAS.AP1, ForAll.EDOMATERIAS.REP, ForAll.EDOMATERIAS.SDE, ForAll.EDOMATERIAS.NOC, ForAll.EDOMATERIAS.PCU}
        For i = 0 To 4
            Dim edoIns = ForAll.EDO_INSCRIPCION.DESCONOCIDO
            ' l3 starts as Nothing; the other lists are fresh for every key.
            Dim l1 As New ArrayList, l2 As New ArrayList, l3 As ArrayList = Nothing, l4 As New ArrayList, l5 As New ArrayList
            Assert.Equal(esperado(i), f.Regresa_Edo_Materia_no_existia_preinscrita(CStr(i + 1), ds, l1, ForAll.TIPOS_MATERIAS.OBLIGATORIA, New ArrayList, l2, edoIns,
                         "2023-2024", "2023-2024", "S1", "S1", ForAll.PROCESO_REALIZAR.PREINSCRIBIR, l3, l4, l5))
        Next
    End Sub

    <Fact>
    Public Sub CiclosSinDerechoYMateriasDe2SD()
        Dim f As New ForAll()
        ' Returns True when cycle and period are equal, so equality counts; an earlier cycle, even
        ' its VE, also gives True.
        Assert.True(f.CicloEscolar_Menor("2023-2024", "S2", "2023-2024", "S2"))
        Assert.True(f.CicloEscolar_Menor("2023-2024", "S2", "2022-2023", "VE"))
        Assert.True(f.CicloEscolar_Menor("2023-2024", "S1", "2023-2024", "VE")) ' verano del mismo ciclo
        ' S2 of the same cycle and any later cycle give False.
        Assert.False(f.CicloEscolar_Menor("2023-2024", "S1", "2023-2024", "S2"))
        Assert.False(f.CicloEscolar_Menor("2023-2024", "S2", "2024-2025", "IV"))
        ' Returns True only when both the cycles and the periods match.
        Assert.True(f.Edo_Regresado_Esta_CicloActual("2023-2024", "2023-2024", "S1", "S1"))
        Assert.False(f.Edo_Regresado_Esta_CicloActual("2023-2024", "2023-2024", "S1", "S2"))

        Dim mostrar = True, errore = ""
        ' An SDE state with the third argument False returns False, sets mostrar to False and
        ' writes the message into errore.
        Assert.False(f.Esta_Materia_SDE2(ForAll.EDOMATERIAS.SDE, mostrar, False, errore))
        Assert.False(mostrar)
        Assert.Contains("agotó las oportunidades", errore)
        ' Set beforehand so the next assertion shows that errore is left untouched when the third
        ' argument is True.
        errore = "antes"
        Assert.False(f.Esta_Materia_SDE2(ForAll.EDOMATERIAS.SDE, mostrar, True, errore))
        Assert.Equal("antes", errore)
        Assert.True(f.Esta_Materia_SDE2(ForAll.EDOMATERIAS.REP, mostrar, False, errore))

        Dim ds = Kardex({10, "R", 1, 1}, {10, "A", 2, 2}, {11, "R", 1, 1})
        Dim sd = NivelesPruebas.Tabla({"clave_materia", "materia"}, {10, "Ética"}, {11, "Redacción"}, {12, "Cómputo"})
        ' Expects the sd names joined by ", " for 11, whose only row is R, and 12, which is absent
        ' from ds. Key 10 is left out because it has an A row after its R row.
        Assert.Equal("Redacción, Cómputo", f.ExistenMaterias_2SD(ds, sd))
        sd.Rows.RemoveAt(2)
        sd.Rows.RemoveAt(1)
        ' With only key 10 left in sd, the expected result is the empty string.
        Assert.Equal("", f.ExistenMaterias_2SD(ds, sd))
    End Sub
End Class
