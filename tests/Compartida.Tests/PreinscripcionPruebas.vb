' pre-inscribir, revalidar temporalmente y borrar una pre-inscripción contra el sustituto de SQL Server.
Public Class PreinscripcionPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    ''' <summary>
    ''' The fixture is shared by all tests in this class, so each test uses its own student key
    ''' (200001, 200002, 200003).
    ''' </summary>
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    Private ReadOnly ciclo As Calcular_Ciclo_Periodo.CicloEscolar

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ciclo = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2024-2025", "S1")
    End Sub

    ''' <summary>
    ''' Friend so the servicio social tests can build this class with their own fixture. It
    ''' pre-inscribes for 2024-2025 S1, plan 2013, carrera 001, generation 2022, consejo id 7. When
    ''' no pendientes table is given, it falls back to RegresaTablaParam(Nothing).
    ''' </summary>
    Friend Function PreInscribe(clave As String, materia As String, ByRef err As String, Optional pendientes As DataTable = Nothing) As Boolean
        Return f.Inserta_Datos_AlumnosPreInscripciones_BD(clave, materia, ciclo, "RPE", bd.Conexion(), #8/1/2024#, ForAll.TIPO_MODALIDAD_PRE.NORMAL, 3, 1, 0, 1, "X"c, 2022, 2013, "001", "alumno", 1, 1, 1,
                                                          ForAll.PROCESO_CALENDARIO.NADA, 0, "", If(pendientes, f.RegresaTablaParam(Nothing)), 7, err, False)
    End Function

    Private Function Borra(clave As String, materia As String, revalidada As String, todo As Boolean, ByRef err As String) As Boolean
        Return f.Elimina_Datos_AlumnosPreInscripciones_BD(clave, materia, ciclo, bd.CadenaConexion, revalidada, False, ForAll.GRUPO_ALUMNOS, "alumno", 2013, "001", 2022,
                                                         ForAll.LOGAPLICACION.WEB, ForAll.LOGTRAMITE.Normal, ForAll.LOGPROCESO.PreInscripcion, ForAll.PROCESO_CALENDARIO.NADA, todo, err)
    End Function

    ''' <summary>
    ''' Returns the stored modality of a pre-inscribed subject, or 0 when there is none. The
    ''' electiva type comes back through the ByRef argument.
    ''' </summary>
    Private Function Modalidad(clave As String, materia As String, ByRef electiva As Short) As Short
        Return f.Consulta_Modalidad_MateriaPreInscrita_BD(bd.Conexion(), materia, clave, ciclo.Ciclo, ciclo.Periodo, 2013, 2022, "001", electiva)
    End Function

    <Fact>
    Public Sub PreInscribeDosMaterias_LasConsultaYBorraUna()
        Dim err As String = "", electiva As Short = -1
        ' Of the three values passed, the test expects two pending-condition rows for subject 101
        ' under consejo id 7.
        Dim pendientes = f.RegresaTablaParam(New ArrayList From {"0", "301", "302"})
        Assert.True(PreInscribe("200001", "101", err, pendientes), err)
        Assert.True(PreInscribe("200001", "102", err), err)
        Dim lista = Function() String.Join(",", f.Consulta_Materias_Pre_Inscritas_BD("200001", ciclo, bd.Conexion(), 2013, "001", 2022).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("clave_materia")))
        Assert.Equal("101,102", lista())
        Assert.Equal(CShort(ForAll.TIPO_MODALIDAD_PRE.NORMAL), Modalidad("200001", "101", electiva))
        Assert.Equal(2L, CLng(bd.Valor("select count(*) from InscripcionxConsejoTecnicoPendientes where clave_unica = 200001 and clave_materia = 101 and id_InscripcionxConsejoTecnico = 7")))

        ' La misma materia otra vez: ya registrada.
        Assert.False(PreInscribe("200001", "101", err))
        ' A second pre-inscription of the same subject fails, and err is overwritten with this
        ' message.
        Assert.Equal("Ya tiene registrada la PRE-INSCRIPCION de la materia", err)

        Assert.True(Borra("200001", "101", "0", True, err), err)
        Assert.Equal(0S, Modalidad("200001", "101", electiva))
        Assert.Equal("102", lista())
        ' The full delete also clears every pending-condition row of the student, not just those
        ' of subject 101.
        Assert.Equal(0L, CLng(bd.Valor("select count(*) from InscripcionxConsejoTecnicoPendientes where clave_unica = 200001")))
        Assert.False(Borra("200001", "101", "0", True, err))
        ' Deleting a subject that is no longer pre-inscribed fails with this message instead of
        ' succeeding quietly.
        Assert.Equal("No existe un registro de PRE-INSCRIPCIÓN para la materia.", err)
    End Sub

    <Fact>
    Public Sub RevalidacionTemporal_CodigosYBorradoParcialOTotal()
        Dim err As String = "", electiva As Short
        ' Student 200002 revalidates plan subject 103 with 500, modality REV_TEMPORAL, consejo id
        ' 9, and one pending value, 304.
        Dim revalida = Function() f.Inserta_RevalidacionT_Preinscripcion_BD("200002", ciclo.Ciclo, ciclo.Periodo, "RPE", bd.Conexion(), #8/1/2024#, ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL, 3, 1, 0, 1, Nothing, 2022, 2013, "001", "alumno", 1, 1, 1,
                                                                               ForAll.PROCESO_CALENDARIO.NADA, 0, f.RegresaTablaParam(New ArrayList From {"304"}), 9, err, "", "103", "500")
        Assert.True(revalida(), err)
        Assert.Equal(CShort(ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL), Modalidad("200002", "103", electiva))
        ' The new revalidation row is expected to store rpe_autorizo as 0.
        Assert.Equal(0L, CLng(bd.Valor("select rpe_autorizo from RevalidacionesTemporales where clave_unica = 200002 and clave_mat_plan = 103 and clave_mat_reval = 500")))
        ' La materia del plan ya está pre-inscrita (-4).
        Assert.False(revalida())
        Assert.Equal("Ya tiene registrada la PRE-INSCRIPCION de la materia" & vbNewLine & "no es posible registrarla nuevamente", err)

        ' Elimina6 borra solo la pre-inscripción; Elimina5 también la revalidación y las condiciones.
        Assert.True(Borra("200002", "103", "500", False, err), err)
        Assert.Equal(0S, Modalidad("200002", "103", electiva))
        ' The revalidation row left behind by the partial delete does not block the next
        ' revalidation, which is expected to succeed again.
        Assert.Equal(1L, CLng(bd.Valor("select count(*) from RevalidacionesTemporales where clave_unica = 200002")))
        Assert.True(revalida(), err)
        Assert.True(Borra("200002", "103", "500", True, err), err)
        Assert.Equal(0L, CLng(bd.Valor("select count(*) from RevalidacionesTemporales where clave_unica = 200002")))
        Assert.Equal(0L, CLng(bd.Valor("select count(*) from InscripcionxConsejoTecnicoPendientes where clave_unica = 200002")))
        ' Una clave revalidada que no es número acaba en el mensaje de error.
        Assert.False(Borra("200002", "103", "x", True, err))
        ' A non-numeric revalidated key makes the delete fail, and the error text starts with this
        ' prefix.
        Assert.StartsWith("Ocurrió un error al eliminar la PRE-INSCRIPCIÓN.", err)
    End Sub

    <Fact>
    Public Sub OptativaYElectiva_CondicionesPendientesYCodigos()
        ' Subject 702 is already approved, which the optativa and electiva inserts below are
        ' expected to reject.
        bd.Ejecuta("insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, estado_materia) values (200003, '001', 2013, 2022, 702, 'A')")
        ' Las condiciones de la materia del plan (sin ella misma) van como @param con su id.
        Dim consejo As New ForAll.INSCRIPCIONXCONSEJO("601", 55, ForAll.TIPOSCONDICION.REQUISITOS_MATERIAS, "301", "0")
        consejo.InsertalMateriasCondicionales("601")
        Dim lista As New ArrayList From {New ForAll.INSCRIPCIONXCONSEJO("600", 44, ForAll.TIPOSCONDICION.REQUISITOS_MATERIAS, "300", "0"), consejo}
        Dim pendientes As New DataTable(), id As Long = 0
        ' Only the entry whose plan subject is 601 is used. Its id, 55, replaces id, and its
        ' pending keys go into the table without 601 itself.
        f.RegresaDatosPendientes(lista, "601", pendientes, id)
        Assert.Equal(55L, id)
        Assert.Equal({"301"}, pendientes.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Dim sinCondiciones As New DataTable(), id2 As Long = 3
        ' When no entry matches, id2 keeps its previous value of 3 and the table stays empty.
        f.RegresaDatosPendientes(lista, "999", sinCondiciones, id2)
        Assert.Equal(3L, id2)
        Assert.Equal(0, sinCondiciones.Rows.Count)

        Dim err As String = ""
        ' The lambda captures id, so every call passes the 55 set above rather than 0.
        Dim optativa = Function(materia As String, plan As String, dt As DataTable, normal As Short) f.Inserta_Materia_Optativa_BD("200003", materia, ciclo.Ciclo, ciclo.Periodo, "2024-08-01", "1234", plan, 3, ForAll.TIPO_MODALIDAD_PRE.NORMAL, "1", 1, 2022, 2013, "001", "alumno", 1, 1, 1,
                                                                                   ForAll.PROCESO_CALENDARIO.NADA, normal, dt, id, bd.Conexion(), ForAll.TIPO_AUTORIZA.OPTATIVA_LIBRE, err)
        Assert.True(optativa("701", "601", pendientes, 501), err)
        Assert.Equal("Insertó correctamente la PRE-INSCRIPCION", err)
        ' La materia normal que cubre es la que se pasa, no la revalidada.
        Assert.Equal(501L, CLng(bd.Valor("select clave_materia_revalidacion_normal from AlumnosPre_Inscripciones where clave_unica = 200003 and clave_materia = 701")))
        Assert.Equal(1L, CLng(bd.Valor("select count(*) from InscripcionxConsejoTecnicoPendientes where clave_unica = 200003 and clave_materia = 601 and clave_materia_pendiente = 301 and id_InscripcionxConsejoTecnico = 55")))
        ' A repeat fails with a message that ends in a trailing space, so the exact text matters
        ' to the assertion.
        Assert.False(optativa("701", "601", sinCondiciones, 0))
        Assert.Equal("Ya existe PRE-INSCRIPCION de la Materia ", err)
        Assert.False(optativa("702", "602", sinCondiciones, 0))
        Assert.Equal("Ocurrió un ERROR, al insertar la PREINSCRIPCION" & vbNewLine & vbNewLine & "Ya tiene ACREDITADA la Materia", err)

        ' The plan subject is passed twice. Each call uses the empty pending table and
        ' MAT_JALVIVIO as the electiva type.
        Dim electiva = Function(materia As String, plan As String) f.Inserta_Materia_Optativa_Electiva_BD("200003", materia, ciclo, "2024-08-01", "1234", ForAll.TIPO_AUTORIZA.ELECTIVA_LIBRE, plan, 3, ForAll.TIPO_MODALIDAD_PRE.NORMAL, "1", 1, 2022, 2013, "001", "alumno", 1, 1, 1,
                                                                                        ForAll.PROCESO_CALENDARIO.NADA, ForAll.ELECTIVA_LIBRE.MAT_JALVIVIO, "", plan, bd.Conexion(), err, sinCondiciones, 0)
        Assert.True(electiva("703", "603"), err)
        Dim tipoElectiva As Short
        Assert.Equal(CShort(ForAll.TIPO_MODALIDAD_PRE.NORMAL), Modalidad("200003", "603", tipoElectiva))
        ' The electiva type passed in is read back from the pre-inscription.
        Assert.Equal(CShort(ForAll.ELECTIVA_LIBRE.MAT_JALVIVIO), tipoElectiva)
        Assert.False(electiva("703", "603"))
        Assert.Equal("Ya existe PRE-INSCRIPCION de la Materia...", err)
        Assert.False(electiva("702", "604"))
        ' An approved subject gives a different message here than it does for the optativa insert.
        Assert.Equal("Ocurrió un ERROR, no se logró PREINSCRIBIR la Materia", err)
    End Sub

    <Fact>
    Public Sub ParaBorrarDirecto_OptativaAutorizacionesYElectivaRevalidada()
        bd.Ejecuta("insert into Materias (clave_materia, nombre) values (801, 'OPTATIVA LIBRE I'); insert into Materias (clave_materia, nombre) values (802, 'CALCULO')")
        Dim viene As Boolean = False
        ' The carrera, plan and plan subject 601 stay fixed. The lambda varies the
        ' revalidation-only flag, the revalidated key, the authorization text and the two lists.
        Dim borrar = Function(soloRev As Boolean, rev As String, autorizaciones As String, lrev As ArrayList, lmat As ArrayList) f.ParaBorrarDirecto(soloRev, False, "601", "2013", "001", lrev, 2013, lmat, viene, autorizaciones, rev, bd.Conexion())
        ' With no lists: false when not revalidation-only, false for 801, true for 802, and false
        ' once authorization text is present. In none of these cases is viene set.
        Assert.False(borrar(False, "802", "", Nothing, Nothing))
        Assert.False(borrar(True, "801", "", Nothing, Nothing))
        Assert.True(borrar(True, "802", "", Nothing, Nothing))
        Assert.False(borrar(True, "802", "Tiene autorizaciones", Nothing, Nothing))
        Assert.False(viene)
        ' Una electiva revalidada en el último plan se borra directo y lo avisa.
        Dim revalidadas As New ArrayList From {New ForAll.MAT_REVALIDADAA(601, 801, "2013", 6, False)}
        Dim materias As New ArrayList From {New ForAll.MATERIAS(801, "OPTATIVA LIBRE I", "", 1, 8, 6, 0, 5)}
        ' Given these lists, 801 is deleted even with authorization text, and viene is set to
        ' True.
        Assert.True(borrar(True, "801", "Tiene autorizaciones", revalidadas, materias))
        Assert.True(viene)
    End Sub

    <Fact>
    Public Sub ValidaMateriasPreInscritas_ServicioSocialEnNivel9Y8()
        Dim consejo As New ArrayList, taller = NivelesPruebas.Tabla({"clave_materia"}, {"880"})
        ' Nothing passes no table at all. Otherwise each key becomes one row. The aprobado value
        ' is wrapped in a one-row table.
        Dim v = Function(claves As String(), aprobado As Integer, nivel9 As Boolean) f.Valida_Materias_PreInscritas(If(claves Is Nothing, Nothing, NivelesPruebas.Tabla({"clave_materia"}, claves.Select(Function(c) New Object() {c}).ToArray())),
                                                                                                      taller, NivelesPruebas.Tabla({"aprobado"}, {aprobado}), nivel9, True, consejo, "900", Nothing)
        ' With aprobado 1 and level 9, no other subjects gives D and two subjects give C, and
        ' neither adds a consejo entry.
        Assert.Equal("D", v({}, 1, True))
        Assert.Equal("C", v({"101", "102"}, 1, True))
        Assert.Equal(0, consejo.Count)
        Assert.StartsWith("Para Poder PreInscribir el Servicio Social, es necesario haber APROBADO", v({}, 0, True))
        Assert.StartsWith("Para poder PreInscribir el Servicio Social, solamente puedes", v({"101", "102", "103"}, 1, True))
        Assert.StartsWith("En tu semestre actual, solo puedes PreInscribir el Servicio Social, teniendo APROBADO", v({"880"}, 1, True))
        Assert.StartsWith("Debe PreInscribir otras materias", v(Nothing, 1, False))
        Assert.StartsWith("No puedes PreInscribir mas de 3", v({"1", "2", "3", "4"}, 1, False))
        ' Each of the five rejected calls above added exactly one entry.
        Assert.Equal(5, consejo.Count)
    End Sub
End Class
