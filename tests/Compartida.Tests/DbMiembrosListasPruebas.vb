' Miembros de las listas de inscritas y de revalidaciones encontradas, de la búsqueda de revalidaciones y del
' catálogo de materias que llegan a la base (sustituto de SQL Server).
Public Class DbMiembrosListasPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
    End Sub

    <Fact>
    Public Sub InglesInscritoConLaClaveDeSuPlan()
        ' 3501 cubre la 3601 del plan 2016 de la carrera 005; 3502 se cubre a sí misma; 3599 no es del plan.
        bd.Ejecuta("insert into MateriasInglesxPlan values ('005', 2016, 3501, 3601, 1), ('005', 2016, 3502, 3502, 2)")
        ' The list starts with one inscrita, 101 with grupo 001, so the test can show that new
        ' entries are appended after it.
        Dim lista As New ArrayList From {New ForAll.MAT_INSCRITAA("101", 1, "101", 4, 1, ForAll.TIPOMATERIAS.OBLI_NCO, ForAll.EDO_INSCRIPCION.INSCRITA, "", "001", 1)}
        Dim err = ""
        ' The call returns the same ArrayList it was given, with one entry appended per call; the
        ' number before the clave (77, 78, 79) becomes the entry's grupo.
        Assert.Same(lista, f.InsertaIngles_list_matinscritas(lista, 77, 3501, Nothing, "005", 2016, bd.Conexion(), err, 1))
        f.InsertaIngles_list_matinscritas(lista, 78, 3502, Nothing, "005", 2016, bd.Conexion(), err, 1)
        f.InsertaIngles_list_matinscritas(lista, 79, 3599, Nothing, "005", 2016, bd.Conexion(), err, 1)
        Dim resumen = lista.Cast(Of ForAll.MAT_INSCRITAA).Select(Function(m) $"{m.RegresaMateriaPlanEstudio()}/{m.RegresaMateriaRevalidada()}/{CInt(m.RegresaTipoModalidad())}/{m.Regresa_Clave_Grupo()}")
        ' Traced: 3501 is stored under plan clave 3601, with 3501 as revalidada and modalidad 5.
        ' 3502, mapped to itself, keeps modalidad 4, and 3599 is stored as given with modalidad 4.
        Assert.Equal({"101/101/4/001", "3601/3501/5/77", "3502/3502/4/78", "3599/3599/4/79"}, resumen)
        ' The appended entry gets paquete XXX and state INSCRITA.
        Assert.Equal("XXX", CType(lista(1), ForAll.MAT_INSCRITAA).Regresa_Paquete())
        Assert.Equal(ForAll.EDO_INSCRIPCION.INSCRITA, CType(lista(1), ForAll.MAT_INSCRITAA).Regresa_Edo_Inscripcion())
    End Sub

    <Fact>
    Public Sub DosMateriasInscritasPorUnaRevalidada()
        ' La 700 del plan aparece dos veces como revalidada: se cuenta en AlumnosInscripciones (modalidad 6, temporal).
        Dim lista As New ArrayList({"710", "720", "711"}.Select(Function(c) New ForAll.MAT_REV_USADAA(c, If(c = "720", c, "700"), 0, 1, False)).ToArray())
        Dim err = ""
        ' Every row is for alumno 4001 in 2024-2025 S1 with revalidación 700; only the materia and
        ' modalidad vary.
        Dim ins = Sub(materia As Integer, modalidad As Integer) bd.Ejecuta("insert into AlumnosInscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal, id_tipo_modalidad)" &
                                                                         $" values (4001, '005', 2016, 2020, '2024-2025', 'S1', {materia}, 700, {modalidad})")
        Dim dos = Function(clave As String, periodo As String, cn As Data.SqlClient.SqlConnection) f.Verifica_Dos_Materias_InscritasxUna(lista, clave, "4001", "2024-2025", periodo, 2016, 2020, "005", cn, err)
        ' One row with modalidad 6 and one with 5 is not enough for 700 to count.
        ins(710, 6) : ins(711, 5)
        Assert.False(dos("700", "S1", bd.Conexion()))
        ' A second modalidad 6 row makes two and the check turns True; periodo S2 has no rows.
        ins(711, 6)
        Assert.True(dos("700", "S1", bd.Conexion()))
        Assert.False(dos("700", "S2", bd.Conexion()))
        ' Una sola vez en la lista: no consulta la base (la conexión ni se toca).
        Assert.False(dos("720", "S1", Nothing)) : Assert.Equal("", err)
        Using abierta = bd.Conexion()
            ' A connection that is already open makes the query fail: the call returns False and
            ' puts the generic error text in err.
            abierta.Open()
            Assert.False(dos("700", "S1", abierta)) : Assert.Equal("Ocurrió un error al realizar la consulta de datos.", err)
        End Using
    End Sub

    <Fact>
    Public Sub ElectivaLibreConElProfesorQueAutoriza()
        ' temp names 111 as rpe_autorizo. 41 has electiva type 2, which is in tipos, while 40 has
        ' type 3, which is missing from tipos.
        Dim temp = NivelesPruebas.Tabla({"clave_mat_plan", "clave_mat_reval", "rpe_autorizo"}, {"20", "30", "111"})
        Dim elec = NivelesPruebas.Tabla({"clave_mat_plan", "id_tipo_electiva"}, {"40", 3}, {"41", 2})
        Dim tipos = NivelesPruebas.Tabla({"id_tipo_electiva", "nombre"}, {1, "Materias de la Facultad"}, {2, "Materias JALVIVIO"})
        Dim esClave = True, rpe = "x"
        ' Sin profesores que autoricen, el RPE fijo.
        Assert.Equal("Materias JALVIVIO", f.RegresaMateriaRev_DataTables(temp, elec, "41", tipos, esClave, rpe, bd.Conexion()))
        ' Besides the fixed RPE, esClave is turned False.
        Assert.False(esClave) : Assert.Equal("6339", rpe)
        ' Formats today plus d days, so the dates stay relative to when the test runs.
        Dim dia = Function(d As Integer) Date.Today.AddDays(d).ToString("yyyy-MM-dd HH:mm:ss")
        ' 111 and 222 are still in date, and 333 expired yesterday.
        bd.Ejecuta($"insert into ProfesoresAutorizan values (111, 'A', '{dia(30)}'), (222, 'B', '{dia(60)}'), (333, 'C', '{dia(-1)}')")
        esClave = True
        Assert.Equal("Materias JALVIVIO", f.RegresaMateriaRev_DataTables(temp, elec, "41", tipos, esClave, rpe, bd.Conexion()))
        ' The result is 222, the row with the latest date, and not the 111 named in temp.
        Assert.Equal("222", rpe)
        ' Un tipo de electiva que no está en la tabla de tipos no cuenta.
        rpe = "x"
        ' The result is "0", and rpe is left as it was.
        Assert.Equal("0", f.RegresaMateriaRev_DataTables(temp, elec, "40", tipos, esClave, rpe, bd.Conexion()))
        Assert.Equal("x", rpe)
    End Sub

    <Fact>
    Public Sub TalleresYLaboratoriosDeLaMateria()
        ' 1400 has clave_area 0, 1401 has clave_departamento 0, and 1402 has neither. 1402 has
        ' labs 1510 and 1511 in carrera 005, while 1400 has a lab only in carrera 006.
        bd.Ejecuta("insert into Materias (clave_materia, nombre, clave_area, clave_departamento) values (1400, 'Taller I', 0, 5), (1401, 'Taller II', 2, 0), (1402, 'Química', 2, 3)," &
                   " (1510, 'Lab. Química', 2, 3), (1511, 'Lab. Análisis', 2, 3);" &
                   "insert into MateriasLaboratorio values ('005', 2016, 1402, 1510), ('005', 2016, 1402, 1511), ('006', 2016, 1400, 1510)")
        ' A materia is a taller when its area or departamento is 0; an unknown clave (9999) and a
        ' non-numeric one (x) both give False.
        Assert.Equal({True, True, False, False, False}, {"1400", "1401", "1402", "9999", "x"}.Select(Function(m) f.Es_Materia_Taller_TE(m, bd.Conexion())))
        Dim err = ""
        Dim labs = f.RetornaDetalleLaboratorio("1402", "005", "2016", err, bd.Conexion())
        Assert.Equal({"1510 Lab. Química", "1511 Lab. Análisis"}, labs.Rows.Cast(Of DataRow).Select(Function(r) r("clave_materia_laboratorio").ToString() & " " & r("nombre").ToString()))
        ' Having no labs is not an error: the call gives Nothing with err empty, whereas a
        ' non-numeric clave gives Nothing and sets err.
        Assert.Null(f.RetornaDetalleLaboratorio("1400", "005", "2016", err, bd.Conexion()))
        Assert.Equal("", err)
        Assert.Null(f.RetornaDetalleLaboratorio("x", "005", "2016", err, bd.Conexion()))
        Assert.NotEqual("", err)
    End Sub
End Class
