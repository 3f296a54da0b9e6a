' armar las listas del alumno desde la base (Regresa_lMaterias* y sus consultas) y el paso de revalidaciones.
Public Class ListasAlumnoPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    ''' <summary>
    ''' One cycle (2024-2025, S1) is built once from the fixture's connection string and passed as
    ''' both cycle arguments below. It matches the cycle and period written by the insert helpers.
    ''' </summary>
    Private ReadOnly ciclo As Calcular_Ciclo_Periodo.CicloEscolar

    ''' <summary>
    ''' xUnit builds this class for each test and injects one shared BaseDatosPrueba, so inserted
    ''' rows outlive a test. That is why each test uses its own clave_unica, from 250010 to 250013.
    ''' </summary>
    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ciclo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S1")
    End Sub

    ' Pre-inscripción en 2024-2025 S1 (revNormal: la materia del plan que cubre; "null" si no hay).
    Private Sub Preinscripcion(clave As Integer, materia As Integer, revNormal As String, modalidad As ForAll.TIPO_MODALIDAD_PRE, nivel As Integer, edo As Integer, minuto As Integer)
        ' revNormal is spliced into the SQL unquoted, so "null" writes a SQL NULL and "1005"
        ' writes a number. The modality is cast to Integer so the enum name is not formatted.
        ' minuto fills the minutes of fecha with two digits, so 5 gives 09:05:00.
        bd.Ejecuta(String.Format("insert into AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia," &
            " clave_materia_revalidacion_normal, id_tipo_modalidad, tipo_materia, fecha, autorizo, num_oportunidad, nivel_materia, id_edo_preinscripcion, incluyente, modular)" &
            " values ({0}, 'ECO', 2006, 2022, '2024-2025', 'S1', {1}, {2}, {3}, 11, '2024-07-01 09:{6:00}:00', '', 1, {4}, {5}, 0, 0)", clave, materia, revNormal, CInt(modalidad), nivel, edo, minuto))
    End Sub

    ' Inscripción en grupo en 2024-2025 S1.
    Private Sub Inscripcion(clave As Integer, materia As Integer, revNormal As Integer, modalidad As ForAll.TIPO_MODALIDAD_PRE, edo As ForAll.EDO_INSCRIPCION, grupo As String)
        ' Both enums are cast to Integer before formatting, because String.Format would otherwise
        ' write their names. grupo is the only quoted value.
        bd.Ejecuta(String.Format("insert into AlumnosInscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia," &
            " clave_materia_revalidacion_normal, clave_grupo, clave_paquete, id_tipo_modalidad, num_oportunidad, id_edo_inscripcion, clave_tipo)" &
            " values ({0}, 'ECO', 2006, 2022, '2024-2025', 'S1', {1}, {2}, '{5}', 'P1', {3}, 1, {4}, 1)", clave, materia, revNormal, CInt(modalidad), CInt(edo), grupo))
    End Sub

    ' Kardex y tabla de materias del plan (clave_materia, nivel) del alumno, como los carga el programa.
    Private Function Cargar(clave As Integer, ByRef kardex As DataSet) As DataTable
        Dim datos As DataSet = Nothing
        f.Carga_Datasets_Varios(clave.ToString(), "ECO", "2006", kardex, datos, 2022S, bd.Conexion())
        ' Carga_Datasets_Varios fills kardex through ByRef and creates the second DataSet. Only
        ' table 1 of that DataSet is kept, and the list builders below take it as their plan
        ' argument.
        Return datos.Tables(1)
    End Function

    Private Function Inscritas(clave As Integer, kardex As DataSet, plan As DataTable, revalidadas As ArrayList, proceso As ForAll.PROCESO_REALIZAR, web As Boolean,
                               anterior As ArrayList, ByRef solicitudes As ArrayList, ByRef [error] As String) As ArrayList
        ' Starts as Nothing and is passed by reference. Its value after the call is never read.
        Dim primeraPasada As ArrayList = Nothing
        Return f.Regresa_lMateriasINSCRITAS(bd.Conexion(), "ECO", 2006, ciclo, ciclo, 2022, clave.ToString(), 2016, kardex, Nothing, plan, New ArrayList, [error],
                                             revalidadas, proceso, primeraPasada, anterior, solicitudes, web)
    End Function

    Private Shared Function ResumenIns(l As ArrayList) As String
        ' Each inscribed subject prints as revalidated>plan:state, in list order.
        Return String.Join(",", l.Cast(Of ForAll.MAT_INSCRITAA)().Select(Function(m) m.RegresaMateriaRevalidada & ">" & m.RegresaMateriaPlanEstudio & ":" & m.Regresa_Edo_Inscripcion.ToString()))
    End Function

    Private Shared Function ResumenSolicitudes(l As ArrayList) As String
        ' "(nada)" keeps a Nothing list apart from an empty one, which would join to "".
        If l Is Nothing Then Return "(nada)"
        Return String.Join(",", l.Cast(Of ForAll.MAT_SOL_ALTAS)().Select(Function(m) m.clave_materia_revalidada1 & ">" & m.clave_materia))
    End Function

    <Fact>
    Public Sub ListasDelAlumno_ComoElPrograma()
        PlanEconomiaPrueba.Alumno(bd, 250010)
        Preinscripcion(250010, 1003, "1003", ForAll.TIPO_MODALIDAD_PRE.NORMAL, 2, 1, 0)
        Preinscripcion(250010, 3002, "1005", ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, 0, 0, 5)
        Inscripcion(250010, 1003, 1003, ForAll.TIPO_MODALIDAD_PRE.NORMAL, ForAll.EDO_INSCRIPCION.INSCRITA, "G01")
        Inscripcion(250010, 3002, 1005, ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, "G03")
        Dim cn = bd.Conexion()
        Dim kardex As DataSet = Nothing
        Dim plan = Cargar(250010, kardex)

        Dim materias = f.Regresa_lMateriasTODAS(cn, Nothing)
        ' All ten subjects come back ordered by clave. The closing assert of
        ' Listas_Vacias_y_ConsultasFallidas relies on this count of 10.
        Assert.Equal("1001,1002,1003,1004,1005,1006,3001,3002,3003,3004", String.Join(",", materias.Cast(Of ForAll.MATERIAS)().Select(Function(m) m.clave_materia)))
        Dim taller = materias.Cast(Of ForAll.MATERIAS)().Single(Function(m) m.clave_materia = 1004)
        Assert.Equal("TALLER DE REDACCION", taller.nombre)
        Assert.Equal(ForAll.AREAS.TAL, taller.area)

        Dim requisitos = f.Regresa_lMateriasREQUISITO("250010", cn, 2006, "ECO", Nothing, plan)
        ' Each requirement prints as required>toTake:level:type. 1003 needs both 1001 and 1004,
        ' and 1003 is itself needed for 1005 at level II.
        Assert.Equal("1001>1003:I:A,1004>1003:I:A,1003>1005:II:C", String.Join(",", requisitos.Cast(Of ForAll.MAT_REQUISITO)().Select(
            Function(r) r.mrequisito & ">" & r.mAcursar & ":" & r.nivel_requisito.ToString() & ":" & r.tipoRequisito)))

        Dim optaOblig As ArrayList = Nothing
        Dim siguientes = f.Regresa_lMateriasSIGUIENTES(cn, 2006, "ECO", Nothing, optaOblig, plan)
        Assert.Equal("1001>1003:II:OBLI>OBLI:True,1003>1005:III:OBLI>OPTA:False,1004>1003:II:OBLI>OBLI:True", String.Join(",", siguientes.Cast(Of ForAll.MAT_SIGUIENTE)().Select(
            Function(s) s.mllevada & ">" & s.msiguiente & ":" & s.nivel_siguiente.ToString() & ":" & s.mtipo_base & ">" & s.mtipo_siguiente & ":" & s.mcomun)))
        ' The ByRef optaOblig starts as Nothing and comes back as a list with no entries.
        Assert.Equal(0, optaOblig.Count)

        Dim revalidadas = f.Regresa_lMateriasREVALIDADAS(cn, "ECO", "2006", 0, Nothing)
        ' 3001 covers 1001 and is inclusive; 3002 covers 1005 and is not. Both belong to plan
        ' 2016.
        Assert.Equal("3001>1001@2016:True,3002>1005@2016:False", String.Join(",", revalidadas.Cast(Of ForAll.MAT_REVALIDADAA)().Select(
            Function(r) r.MateriaLlevada & ">" & r.MateriaRevalidada & "@" & r.Plan & ":" & r.Incluyente)))

        Dim electivas = f.Regresa_lMateriasELECTIVASXOPCION(cn, "ECO", 2006)
        Assert.Equal("1006>3003:4,1006>3004:4", String.Join(",", electivas.Cast(Of ForAll.MAT_ELECTIVASXOPCION)().Select(
            Function(e) e.RegresaMateriaPlanEstudio & ">" & e.Regresa_ClaveMateriaElectivaOpcion & ":" & e.Regresa_Nivel)))

        ' Pre-inscritas: la revalidación (3002) toma la materia del plan que cubre (1005) y su nivel.
        Dim encontradas As New ArrayList, [error] = "", autorizadas As Short = 0, dsPre As DataSet = Nothing
        ' encontradas starts empty and is filled by the call. autorizadas and dsPre are also
        ' passed by reference.
        Dim pre = f.Regresa_lMateriasPRE_INSCRITAS(cn, "ECO", 2006, ForAll.APLICACION.Win_Inscrip, ciclo, ciclo, 2022, "250010", 2016, kardex, electivas, plan, encontradas,
                                                   [error], revalidadas, ForAll.PROCESO_REALIZAR.INSCRIBIR, Nothing, autorizadas, materias, True, dsPre)
        Assert.Equal("", [error])
        ' 3002 was inserted with nivel_materia 0 but comes back with plan subject 1005 and level
        ' 3. 1003 keeps the level 2 it was inserted with.
        Assert.Equal("1003>1003:2:NORMAL,3002>1005:3:REV_NORMAL", String.Join(",", pre.Cast(Of ForAll.MAT_PRE_INSCRITAA)().Select(
            Function(p) p.ClaveMateria & ">" & p.ClaveMateriaPlan & ":" & p.Nivel & ":" & p.ModalidadPreinscripcion.ToString())))
        ' Of the two rows inserted, one has id_edo_preinscripcion 1 and the other 0, and the count
        ' comes back 1.
        Assert.Equal(1S, autorizadas)
        ' The revalidation used by the pre-inscription is recorded as the pair 3002>1005.
        Assert.Equal("3002>1005", String.Join(",", encontradas.Cast(Of ForAll.MAT_REV_USADAA)().Select(Function(r) r.Clave & ">" & r.CLaveRevalidada)))

        ' Inscritas (proceso de escritorio): la revalidación lleva la clave del plan y la solicitud de alta sale de ella.
        Dim solicitudes As ArrayList = Nothing
        Dim ins = Inscritas(250010, kardex, plan, revalidadas, ForAll.PROCESO_REALIZAR.INSCRIBIR, False, Nothing, solicitudes, [error])
        Assert.Equal("1003>1003:INSCRITA,3002>1005:SOLICITA_ALTA", ResumenIns(ins))
        Assert.Equal("G03", CType(ins(1), ForAll.MAT_INSCRITAA).Regresa_Clave_Grupo)
        ' Only the SOLICITA_ALTA revalidation becomes a request. The INSCRITA 1003 does not.
        Assert.Equal("3002>1005", ResumenSolicitudes(solicitudes))
    End Sub

    ' Paso de revalidaciones de las inscritas: en la web se quita la que ya está aprobada (3001 cubre 1001) sin saltarse la
    ' que le sigue; en escritorio (INSCRIBIR) se quedan todas. Las solicitudes de alta salen de la lista nueva, también al
    ' refrescar con la lista anterior, que se vacía en su lugar.
    <Fact>
    Public Sub Inscritas_PasoDeRevalidaciones_y_Solicitudes()
        PlanEconomiaPrueba.Alumno(bd, 250011)
        Inscripcion(250011, 1003, 1003, ForAll.TIPO_MODALIDAD_PRE.NORMAL, ForAll.EDO_INSCRIPCION.INSCRITA, "G01")
        Inscripcion(250011, 3001, 1001, ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, "G02")
        Inscripcion(250011, 3002, 1005, ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, ForAll.EDO_INSCRIPCION.SOLICITA_ALTA, "G03")
        Dim kardex As DataSet = Nothing
        Dim plan = Cargar(250011, kardex)
        Dim revalidadas = f.Regresa_lMateriasREVALIDADAS(bd.Conexion(), "ECO", "2006", 0, Nothing)
        Dim [error] = "", solicitudes As ArrayList = Nothing

        ' Three rows go in and two come out: 3001>1001 is dropped. 3002 comes right after 3001 in
        ' the input and is still present.
        Dim web = Inscritas(250011, kardex, plan, revalidadas, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, True, Nothing, solicitudes, [error])
        Assert.Equal("1003>1003:INSCRITA,3002>1005:SOLICITA_ALTA", ResumenIns(web))
        Assert.Equal("3002>1005", ResumenSolicitudes(solicitudes))

        Dim otra = Inscritas(250011, kardex, plan, revalidadas, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, True, web, solicitudes, [error])
        Assert.Equal("1003>1003:INSCRITA,3002>1005:SOLICITA_ALTA", ResumenIns(otra))
        Assert.Equal("3002>1005", ResumenSolicitudes(solicitudes))
        ' Passing the first web result as anterior gives the same list, and every slot of that
        ' earlier list is now Nothing. It is cleared in place and keeps its count.
        Assert.True(web.Cast(Of Object)().All(Function(x) x Is Nothing))

        Dim escritorio = Inscritas(250011, kardex, plan, revalidadas, ForAll.PROCESO_REALIZAR.INSCRIBIR, False, Nothing, solicitudes, [error])
        ' With INSCRIBIR and web False, no revalidation is dropped, so both SOLICITA_ALTA
        ' revalidations also appear in solicitudes.
        Assert.Equal("1003>1003:INSCRITA,3001>1001:SOLICITA_ALTA,3002>1005:SOLICITA_ALTA", ResumenIns(escritorio))
        Assert.Equal("3001>1001,3002>1005", ResumenSolicitudes(solicitudes))
        Assert.Equal("", [error])
    End Sub

    ' Una revalidación temporal toma la materia del plan de la autorización (Consulta_Autorizaciones_Materias3) y su nivel;
    ' si esa consulta falla, el error llega al que llama.
    <Fact>
    Public Sub Preinscritas_RevalidacionTemporal_y_ErrorDeAutorizaciones()
        PlanEconomiaPrueba.Alumno(bd, 250013)
        ' "null" leaves clave_materia_revalidacion_normal as NULL. The plan subject can then only
        ' come from the RevalidacionesTemporales row inserted next, which pairs 3001 with 1002.
        Preinscripcion(250013, 3001, "null", ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, 0, 0, 0)
        bd.Ejecuta("insert into RevalidacionesTemporales (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_mat_plan," &
                   " clave_mat_reval, rpe_autorizo, tipo_autoriza, fecha) values (250013, 'ECO', 2006, 2022, '2024-2025', 'S1', 1002, 3001, 1234, 1, '2024-06-30 12:00:00')")
        Dim kardex As DataSet = Nothing
        Dim plan = Cargar(250013, kardex)
        Dim [error] = "", autorizadas As Short = 0, dsPre As DataSet = Nothing
        Dim pre = f.Regresa_lMateriasPRE_INSCRITAS(bd.Conexion(), "ECO", 2006, ForAll.APLICACION.Dll_Todos, ciclo, ciclo, 2022, "250013", 2016, kardex, Nothing, plan, New ArrayList,
                                                   [error], Nothing, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, Nothing, autorizadas, Nothing, False, dsPre)
        Assert.Equal("", [error])
        Dim p = CType(pre(0), ForAll.MAT_PRE_INSCRITAA)
        ' The temporary revalidation takes plan subject 1002 and level 1, although it was inserted
        ' with level 0.
        Assert.Equal("3001>1002:1", p.ClaveMateria & ">" & p.ClaveMateriaPlan & ":" & p.Nivel)
        ' Un cliente de autenticación consulta también cuando sólo cambia el periodo.
        Dim otroPeriodo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S2")
        ' dsPre is ByRef, so it is reset to Nothing before the next call, which then starts
        ' without the DataSet left by the earlier one.
        dsPre = Nothing
        ' Here the first cycle argument is S2 and the second is S1, with a different application
        ' value. Only a non-Nothing result is checked.
        Assert.NotNull(f.Regresa_lMateriasPRE_INSCRITAS(bd.Conexion(), "ECO", 2006, ForAll.APLICACION.Dll_Autentica, otroPeriodo, ciclo, 2022, "250013", 2016, kardex, Nothing, plan,
                                                        New ArrayList, [error], Nothing, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, Nothing, autorizadas, Nothing, False, dsPre))

        ' Renaming the table makes the authorization query fail. The list still comes back, and
        ' only the error text reports the failure. Finally restores the name so other tests on the
        ' shared database still find the table.
        bd.Ejecuta("alter table RevalidacionesTemporales rename to t_fuera")
        Try
            Assert.NotNull(f.Regresa_lMateriasPRE_INSCRITAS(bd.Conexion(), "ECO", 2006, ForAll.APLICACION.Dll_Todos, ciclo, ciclo, 2022, "250013", 2016, kardex, Nothing, plan,
                                                            New ArrayList, [error], Nothing, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, Nothing, autorizadas, Nothing, False, dsPre))
            Assert.Equal("Ocurrió un error al buscar la autorización de materias", [error])
        Finally
            bd.Ejecuta("alter table t_fuera rename to RevalidacionesTemporales")
        End Try
    End Sub

    ' Sin renglones: sin pre-inscritas da Nothing, sin inscritas una lista vacía y sin solicitudes; una revalidación sin
    ' lista de revalidaciones queda con "-1"; bajas sólo con renglones. Una consulta que falla da Nothing y deja la
    ' conexión cerrada para la siguiente.
    <Fact>
    Public Sub Listas_Vacias_y_ConsultasFallidas()
        PlanEconomiaPrueba.Alumno(bd, 250012)
        Dim cn = bd.Conexion()
        Dim kardex As DataSet = Nothing
        Dim plan = Cargar(250012, kardex)
        Dim [error] = "", autorizadas As Short = 0, dsPre As DataSet = Nothing, solicitudes As ArrayList = New ArrayList
        ' With no pre-inscription rows the result is Nothing, and dsPre stays Nothing.
        Assert.Null(f.Regresa_lMateriasPRE_INSCRITAS(cn, "ECO", 2006, ForAll.APLICACION.Dll_Todos, ciclo, ciclo, 2022, "250012", 2016, kardex, Nothing, plan, New ArrayList,
                                                     [error], Nothing, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, Nothing, autorizadas, Nothing, False, dsPre))
        Assert.Null(dsPre)
        Assert.Empty(Inscritas(250012, kardex, plan, Nothing, ForAll.PROCESO_REALIZAR.INSCRIBIR, False, Nothing, solicitudes, [error]))
        ' solicitudes was passed in as an empty ArrayList and comes back as Nothing, not empty.
        Assert.Null(solicitudes)

        Preinscripcion(250012, 3002, "1005", ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, 0, 0, 0)
        Dim pre = f.Regresa_lMateriasPRE_INSCRITAS(cn, "ECO", 2006, ForAll.APLICACION.Dll_Todos, ciclo, ciclo, 2022, "250012", 2016, kardex, Nothing, plan, New ArrayList,
                                                   [error], Nothing, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, Nothing, autorizadas, Nothing, False, dsPre)
        ' Without a list of revalidations, a REV_NORMAL row cannot be mapped, so its plan subject
        ' is "-1". autorizadas is 0 for a row inserted with state 0.
        Assert.Equal("-1", CType(pre(0), ForAll.MAT_PRE_INSCRITAA).ClaveMateriaPlan)
        Assert.Equal(0S, autorizadas)

        Dim bajas As New DataTable
        bajas.Columns.Add("clave_materia", GetType(Integer))
        ' A table with no rows gives Nothing. Once it has rows, the clave_materia values come back
        ' as Integers in row order.
        Assert.Null(f.Regresa_lMateriasBAJAS(cn, bajas, [error]))
        bajas.Rows.Add(1002) : bajas.Rows.Add(1003)
        Assert.Equal(New Object() {1002, 1003}, f.Regresa_lMateriasBAJAS(cn, bajas, [error]).ToArray())

        ' Five tables are renamed in one batch, so every query in the Try fails.
        bd.Ejecuta("alter table Materias rename to m_fuera; alter table MateriasRevalidadas rename to r_fuera; alter table MateriasElectivasxOpcion rename to e_fuera;" &
                   "alter table AlumnosPre_Inscripciones rename to p_fuera; alter table AlumnosInscripciones rename to i_fuera")
        Try
            Assert.Null(f.Regresa_lMateriasTODAS(cn, Nothing))
            Assert.Null(f.Regresa_lMateriasREVALIDADAS(cn, "ECO", "2006", 0, Nothing))
            Assert.Null(f.Regresa_lMateriasELECTIVASXOPCION(cn, "ECO", 2006))
            Assert.Null(f.Regresa_lMateriasPRE_INSCRITAS(cn, "ECO", 2006, ForAll.APLICACION.Dll_Todos, ciclo, ciclo, 2022, "250012", 2016, kardex, Nothing, plan, New ArrayList,
                                                         [error], Nothing, ForAll.PROCESO_REALIZAR.PREINSCRIBIR, Nothing, autorizadas, Nothing, False, dsPre))
            Assert.Null(Inscritas(250012, kardex, plan, Nothing, ForAll.PROCESO_REALIZAR.INSCRIBIR, False, Nothing, solicitudes, [error]))
            ' After the failures the connection is left closed.
            Assert.Equal(ConnectionState.Closed, cn.State)
        Finally
            bd.Ejecuta("alter table m_fuera rename to Materias; alter table r_fuera rename to MateriasRevalidadas; alter table e_fuera rename to MateriasElectivasxOpcion;" &
                       "alter table p_fuera rename to AlumnosPre_Inscripciones; alter table i_fuera rename to AlumnosInscripciones")
        End Try
        ' MateriasRequisito is renamed on its own. Both the requirement list and the next-subject
        ' list come back as Nothing without it.
        bd.Ejecuta("alter table MateriasRequisito rename to s_fuera")
        Try
            Assert.Null(f.Regresa_lMateriasREQUISITO("250012", cn, 2006, "ECO", Nothing, plan))
            Dim optaOblig As ArrayList = Nothing
            Assert.Null(f.Regresa_lMateriasSIGUIENTES(cn, 2006, "ECO", Nothing, optaOblig, plan))
        Finally
            bd.Ejecuta("alter table s_fuera rename to MateriasRequisito")
        End Try
        ' After the names are restored, the same connection object gives all ten subjects again.
        Assert.Equal(10, f.Regresa_lMateriasTODAS(cn, Nothing).Count)
    End Sub
End Class
