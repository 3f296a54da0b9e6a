' autorizaciones del personal para una materia (AutorizacionesMaterias, RevalidacionesTemporales, condiciones).
Public Class AutorizacionesPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    ''' <summary>
    ''' xUnit hands this one fixture to every test instance of the class, so rows inserted by the
    ''' constructor stay in the database for all the tests that follow.
    ''' </summary>
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    ''' <summary>
    ''' Built in the constructor as 2024-2025 S1, the same cycle and period written into every
    ''' seeded row, so the lookups that filter by cycle find those rows.
    ''' </summary>
    Private ReadOnly ciclo As Calcular_Ciclo_Periodo.CicloEscolar
    ''' <summary>
    ''' The subject list given to every lookup: 501, 512, 801 and 805, each built with the same
    ''' remaining arguments.
    ''' </summary>
    Private ReadOnly materias As New ArrayList(New Integer() {501, 512, 801, 805}.Select(Function(m) New ForAll.MATERIAS(m, "M" & m, "", 1, 8, 1, ForAll.AREAS.TEC, 1)).ToList())

    ''' <summary>
    ''' Runs before each test, but the insert is guarded by the ProfesoresAutorizan count, so the
    ''' rows are written only once per fixture database and later tests do not insert them again.
    ''' </summary>
    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ciclo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S1")
        ' Values shared by each seeded authorization row, ending in a comma. For example "(2001, "
        ' & A & "501, 2, 1234, '2024-05-02')" becomes (2001, '101', 2006, 2022, '2024-2025', 'S1',
        ' 501, 2, 1234, '2024-05-02').
        Const A = "'101', 2006, 2022, '2024-2025', 'S1', "
        ' 2001: 501 condicionada (pendiente 490), 502 adelantada, 503 cubierta por 801. 2003: 505 tercera vez y cubierta por 805.
        ' 2002 (pre-inscrito): 511 tercera vez, 512 cubierta por 812, electiva 830 en lugar de 514; condiciones de 513 y 514.
        If CInt(bd.Valor("select count(*) from ProfesoresAutorizan")) = 0 Then bd.Ejecuta(
            "insert into Materias (clave_materia, nombre) values (501, 'Algebra'), (503, 'Fisica');" &
            "insert into ProfesoresAutorizan values (1234, 'Ana Perez', '2030-12-31'), (5678, 'Luis Gomez', '2020-01-01'), (4321, 'Eva Ruiz', '2031-06-30');" &
            "insert into TiposAutorizacion values (1, 'TERCERA VEZ'), (2, 'CONDICIONADA'), (3, 'ADELANTADA'); insert into TiposElectivaLibre values (2, 'CULTURAL');" &
            "insert into AutorizacionesMaterias values (2001, " & A & "501, 2, 1234, '2024-05-02'), (2001, " & A & "502, 3, 5678, '2024-05-03'), (2003, " & A & "505, 1, 1234, '2024-05-04');" &
            "insert into RevalidacionesTemporales values (2001, " & A & "503, 801, 1234, 1, '2024-05-05'), (2003, " & A & "505, 805, 5678, 1, '2024-05-06'), (2002, " & A & "512, 812, 1234, 1, '2024-05-07');" &
            "insert into InscripcionxConsejoTecnicoPendientes values (77, 2001, '2024-2025', 'S1', 501, 490, 5), (88, 2002, '2024-2025', 'S1', 513, 512, 21), (89, 2002, '2024-2025', 'S1', 514, 511, 5);" &
            "insert into AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia, clave_materia_revalidacion_normal, id_tipo_modalidad, id_tipo_electiva)" &
            " values (2002, " & A & "511, 511, 1, 0), (2002, " & A & "830, 514, 4, 2)")
    End Sub

    ' Busca_Materia_Autorizada: "modalidad:encontró,tercera vez,autorización,revalidación:revalidadas".
    Private Function Busca(alumno As String, clave As String, tercera As Boolean, condiciones As ArrayList, Optional ByRef texto As String = "", Optional ByRef revalidadas As ArrayList = Nothing) As String
        ' modalidad starts as NORMAL and is passed by reference; when nothing is found for the
        ' subject it keeps that value, as the 504 case shows.
        Dim encontro, caso3, aut, rev As Boolean, mostrar = "", err = "", nivelGen As Short, modalidad = ForAll.TIPO_MODALIDAD_PRE.NORMAL
        ' Fixed plan data: plan table 2023, a closed connection from the fixture and the shared
        ' subject list. The returned list holds the revalidations used, and texto receives the
        ' authorization message.
        revalidadas = f.Busca_Materia_Autorizada(clave, texto, encontro, modalidad, tercera, caso3, ciclo, "101", 3, NivelesPruebas.Tabla({"clave_plan_estudios"}, {"2023"}), 2006, 2022, 2023,
                                                 aut, rev, mostrar, NivelesPruebas.Tabla({"clave_materia"}), alumno, err, New ArrayList, Nothing, materias, "001", 0, nivelGen, bd.Conexion(), condiciones, "S"c, 0)
        ' Example: "REV_TEMPORAL:True,False,False,True:1" reads as encontro True, caso3 False, aut
        ' False, rev True and one revalidation. Any error text is glued right after the flags, so
        ' a failing call changes the middle field.
        Return modalidad.ToString() & ":" & String.Join(",", encontro, caso3, aut, rev) & err & ":" & revalidadas.Count
    End Function

    ' Busca_Clave_Materia_Inscribir con último plan 0 (se toma como 2006).
    Private Function Clave(lista As ForAll.LMATERIAS, cve As String, m As ForAll.TIPO_MODALIDAD_PRE, alumno As String, ByRef tipo As Short, ByRef err As String,
                           Optional catalogo As ArrayList = Nothing, Optional encontradas As ArrayList = Nothing, Optional cn As SqlClient.SqlConnection = Nothing) As String
        ' err is cleared first so that it shows only what this call reported, not a message left
        ' by an earlier call.
        err = ""
        ' Omitted arguments get a fresh list, or a new closed connection, so each call starts
        ' independent unless the caller passes its own list or an already open connection.
        Return f.Busca_Clave_Materia_Inscribir(lista, cve, m, 0, "101", ForAll.EDOMATERIAS.PRE, tipo, Nothing, 2006, 2022, Nothing, If(encontradas, New ArrayList), err, alumno, ciclo,
                                               If(catalogo, New ArrayList), If(cn, bd.Conexion()), Nothing, ForAll.TIPOS_MATERIAS.OBLIGATORIA)
    End Function

    <Fact>
    Public Sub AutorizacionesDelPersonal_DeVariasMaterias()
        ' condiciones is shared by all four lookups, so it gathers every condition added. Only 501
        ' adds one, which the count of 1 confirms.
        Dim condiciones As New ArrayList, textos As New List(Of String), revalidadas As ArrayList = Nothing
        Dim resumen As New List(Of String)
        For Each m In {"501", "502", "503", "504"}
            ' t and rv are new on each pass because Busca fills them by reference.
            Dim t = "", rv As ArrayList = Nothing
            resumen.Add(m & ":" & Busca("2001", m, False, condiciones, t, rv))
            textos.Add(t)
            ' Keeps the last non-empty revalidation list; only 503 produces one.
            If rv.Count > 0 Then revalidadas = rv
        Next
        ' 501 and 502 are found through an authorization (aut True) and report its type. 503 is
        ' found through the revalidation by 801. 504 has no row and stays NORMAL with every flag
        ' False.
        Assert.Equal({"501:CONDICIONADA:False,False,True,False:0", "502:ADELANTADA:False,False,True,False:0", "503:REV_TEMPORAL:True,False,False,True:1", "504:NORMAL:False,False,False,False:0"}, resumen)
        ' Contains is used because the message ends with a date. The double spaces here and in "la
        ' Materia" below are part of the expected text.
        Assert.Contains("Ana Perez autorizó PRE-INSCRIBIR la Materia: Algebra de clave 501  CONDICIONADA en el ciclo escolar 2024-2025 y periodo S1 con fecha ", textos(0))
        Assert.Contains("Ana Perez autorizó PRE-INSCRIBIR la  Materia: Fisica de clave 503 por REVALIDACION  en el ciclo escolar 2024-2025 y periodo S1", textos(2))
        Assert.Equal("", textos(3))
        ' For 503, Clave is the covering subject 801, CLaveRevalidada is 503, and Plan is 2023,
        ' the value from the plan table passed in Busca.
        Dim r0 = DirectCast(revalidadas(0), ForAll.MAT_REV_USADAA)
        Assert.Equal({"801", "503", "2023"}, {r0.Clave, r0.CLaveRevalidada, CStr(r0.Plan)})
        ' La condición de 501 queda en la lista del consejo con su materia pendiente.
        Dim c = DirectCast(condiciones.Item(0), ForAll.INSCRIPCIONXCONSEJO)
        Assert.Equal({"1", "501", "77", "REQUISITOS_MATERIAS", "490"}, {CStr(condiciones.Count), c.RegresaClaveMateria(), CStr(c.Regresa_id_inscripcionxConsejoTecnico()), c.RegresaTipoCondicion().ToString(), CStr(c.Regresa_lMateriasCondicionales()(0))})
        ' Ya pre-inscrito: 503 tiene su revalidación temporal (501 solo su condición) y la clave del plan que se inscribe.
        Dim err = "", rpe = "", tipo As Short
        ' rpe and err are by-reference outputs; only the boolean results are checked here.
        Assert.Equal({False, True}, {"501", "503"}.Select(Function(m) f.Existe_Autorizacion(ciclo, "101", 2006, 2022, "2001", m, err, bd.Conexion(), New ArrayList, materias, rpe)))
        ' In the pre-inscribed list, 801 under REV_TEMPORAL maps back to 503, the subject it
        ' covers. 501 under CONDICIONADA returns itself.
        Assert.Equal({"503", "501"}, {Clave(ForAll.LMATERIAS.PRE_INSCRITAS, "801", ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, "2001", tipo, err), Clave(ForAll.LMATERIAS.PRE_INSCRITAS, "501", ForAll.TIPO_MODALIDAD_PRE.CONDICIONADA, "2001", tipo, err)})
        ' tipo is shared by both calls, so this is the value after the 501 call.
        Assert.Equal(1S, tipo)
    End Sub

    <Fact>
    Public Sub TerceraVezConRevalidacion_YClaveAInscribirPorModalidad()
        ' 505, tercera vez y revalidación temporal: en el caso de tercera vez queda REV_TEMPORAL; si no, el tipo autorizado.
        Dim condiciones As New ArrayList
        ' Same student and subject, only the tercera flag differs. With True, caso3 is True and
        ' the result is REV_TEMPORAL; with False, caso3 is False and the result is _3RA_VEZ. Both
        ' use the one 805 revalidation.
        Assert.Equal({"REV_TEMPORAL:True,True,True,True:1", "_3RA_VEZ:True,False,True,True:1"}, {Busca("2003", "505", True, condiciones), Busca("2003", "505", False, condiciones)})
        ' Student 2003 has no consejo rows, so no condition is added.
        Assert.Empty(condiciones)

        ' Clave a inscribir: por revalidación (no en otra lista), por autorización, por el catálogo del último plan, la misma
        ' en NORMAL y en modalidades sin búsqueda; -1 sin autorización o con error.
        Dim err = "", tipo As Short = 0, encontradas As New ArrayList, cat As New ArrayList From {New ForAll.MAT_REVALIDADAA(601, 850, "2006", 1, False)}
        Dim I = ForAll.LMATERIAS.INSCRITAS
        ' Traced in order: 805 as REV_TEMPORAL gives 505, but -1 in the REQUISITO list; 505 as
        ' _3RA_VEZ gives 505; 850 as ADELANTADA gives 601 through the catalog entry; 504 with no
        ' authorization gives -1; 850 under NORMAL and REV_NIVEL_CARRERA comes back unchanged;
        ' student 2009, with no rows, gives -1.
        Assert.Equal({"505", "-1", "505", "601", "-1", "850", "850", "-1"},
                     {Clave(I, "805", ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, "2003", tipo, err), Clave(ForAll.LMATERIAS.REQUISITO, "805", ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, "2003", tipo, err),
                      Clave(I, "505", ForAll.TIPO_MODALIDAD_PRE._3RA_VEZ, "2003", tipo, err), Clave(I, "850", ForAll.TIPO_MODALIDAD_PRE.ADELANTADA, "2003", tipo, err, cat, encontradas),
                      Clave(I, "504", ForAll.TIPO_MODALIDAD_PRE.ADELANTADA, "2003", tipo, err, cat), Clave(I, "850", ForAll.TIPO_MODALIDAD_PRE.NORMAL, "2003", tipo, err),
                      Clave(I, "850", ForAll.TIPO_MODALIDAD_PRE.REV_NIVEL_CARRERA, "2003", tipo, err), Clave(I, "801", ForAll.TIPO_MODALIDAD_PRE.ADELANTADA, "2009", tipo, err, cat)})
        ' tipo is shared by reference across all eight calls; this is its value after the last
        ' one.
        Assert.Equal(1S, tipo)
        ' Only the catalog call that was given encontradas fills it, with the entry that maps 850
        ' to 601.
        Assert.Equal("601", DirectCast(encontradas(0), ForAll.MAT_REV_USADAA).CLaveRevalidada)
        Using abierta = bd.Conexion()
            abierta.Open()
            ' Handing the member an already open connection makes the lookup fail: it returns -1
            ' and sets the message checked next.
            Assert.Equal("-1", Clave(I, "805", ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, "2003", tipo, err, cn:=abierta))
        End Using
        Assert.Equal("Ocurrió un error al buscar la autorización de materias", err)
        err = ""
        ' With no authorization rows the result is Nothing and err stays empty, which separates
        ' "nothing found" from a failed query.
        Assert.Null(f.Consulta_Autorizaciones_Materias_BD("2009", ciclo, bd.Conexion(), 2006, "101", 2022, err))
        Assert.Equal("", err)
    End Sub

    <Fact>
    Public Sub AutorizacionesDeLoPreInscrito_YRevalidacionTemporal()
        Dim err = "", rpe = "", condiciones As New ArrayList
        ' The lambda captures err, condiciones and rpe, so each call updates the same variables
        ' the asserts read.
        Dim existe = Function(clave As String) f.Existe_Autorizacion_Revalidacion(bd.Conexion(), ciclo, "101", 2006, 2022, "2002", clave, ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, err, condiciones, materias, rpe)
        ' Revalidación temporal: la autorizó su RPE; pre-inscrita en tercera vez: el profesor vigente con la fecha más lejana.
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, existe("512"))
        Assert.Equal("1234", rpe)
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE._3RA_VEZ, existe("511"))
        ' 511 has no AutorizacionesMaterias row. Of the seeded teachers, 5678 expired on
        ' 2020-01-01, and between 1234 (2030-12-31) and 4321 (2031-06-30) the later date wins.
        Assert.Equal("4321", rpe)
        Assert.Empty(condiciones)
        ' Sin autorización: las condiciones del alumno (513 pendiente 512; 514, electiva libre, pendiente 511) pasan a la lista.
        rpe = ""
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, existe("513"))
        ' 514 enters through the pre-inscribed elective 830, whose revalidation column holds 514;
        ' its condition comes from row 89, and 513's comes from row 88.
        Assert.Equal({"513:FALTAN_MAT_PENDIENTES:512", "514:REQUISITOS_MATERIAS:511"}, condiciones.Cast(Of ForAll.INSCRIPCIONXCONSEJO)().Select(
                     Function(c) c.RegresaClaveMateria() & ":" & c.RegresaTipoCondicion().ToString() & ":" & CStr(c.Regresa_lMateriasCondicionales()(0))))
        Assert.Equal("4321", rpe)
        ' 2002 has its pre-inscribed 511; 2009 has no rows.
        Assert.Equal({True, False}, {f.Existe_Autorizacion(ciclo, "101", 2006, 2022, "2002", "511", err, bd.Conexion(), New ArrayList, materias, rpe),
                                     f.Existe_Autorizacion(ciclo, "101", 2006, 2022, "2009", "511", err, bd.Conexion(), New ArrayList, materias, rpe)})
        Assert.Equal("", err)
        Using abierta = bd.Conexion()
            abierta.Open()
            ' With an open connection the query fails: the result is Nothing and err gets a
            ' message whose exact text is not checked.
            Assert.Null(f.Consulta_Autorizaciones_PreInscritas_BD(abierta, ciclo, "101", 2006, 2022, "2002", err))
        End Using
        Assert.NotEqual("", err)

        ' Revalidación temporal: código 1 solo autorización, 2 solo revalidación (con esa materia o cualquiera), 0 nada, 3 las dos.
        Dim rev = Function(alumno As String, clave As String, revalidada As String)
                      ' tipo starts at -1, and the cases with nothing found still read -1
                      ' afterwards.
                      Dim soloA, soloR, ambas As Boolean, tipo As Short = -1, aut = ""
                      Dim r = f.Existe_Autorizacion_RevTemporal_BD(alumno, clave, ciclo, bd.Conexion(), revalidada, 2006, "101", 2022, soloA, soloR, ambas, tipo, aut)
                      ' Also reports whether the by-reference aut text equals the returned string;
                      ' they differ only when both kinds exist.
                      Return String.Join(",", soloA, soloR, ambas, tipo) & ":" & (aut = r) & ":" & r
                  End Function
        Const R503 = "Revalidación temporal de la materia 503 con la materia 801 (RPE 1234)"
        ' 501 has only an authorization (tipo 0). 503 with "801" or "0" has only the revalidation,
        ' while "802" matches nothing. 504 has nothing. 505 has both (tipo 1), and the returned
        ' text lists them separated by blank lines.
        Assert.Equal({"True,False,False,0:True:Autorización CONDICIONADA de la materia 501 (RPE 1234)", "False,True,False,0:True:" & R503, "False,True,False,0:True:" & R503,
                      "False,False,False,-1:True:", "False,False,False,-1:True:", "False,False,True,1:False:Tiene las siguientes Autorizaciones: " & vbCrLf & vbCrLf &
                      "Autorización TERCERA VEZ de la materia 505 (RPE 1234)" & vbCrLf & vbCrLf & "Revalidación temporal de la materia 505 con la materia 805 (RPE 5678)"},
                     {rev("2001", "501", Nothing), rev("2001", "503", "801"), rev("2001", "503", "0"), rev("2001", "503", "802"), rev("2001", "504", Nothing), rev("2003", "505", Nothing)})
    End Sub
End Class
