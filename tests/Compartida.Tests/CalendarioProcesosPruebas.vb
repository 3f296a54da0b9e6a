' calendario de procesos, tipo de proceso y ciclos (CalendarioProcesos, ModalidadInscripcion).
Public Class CalendarioProcesosPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    ''' <summary>
    ''' One fixture for the whole class; the calendar rows are seeded once, guarded by the count in
    ''' the constructor.
    ''' </summary>
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        ' Each CalendarioProcesos row holds process, type, cycle, period, start and end. Two
        ' 2024-2025 S1 rows cover all of May 2024, and the 2023-2024 S2 rows cover two January
        ' windows.
        If CInt(bd.Valor("select count(*) from CalendarioProcesos")) = 0 Then bd.Ejecuta(
            "insert into CalendarioProcesos values ('02', 7, '2024-2025', 'S1', '2024-05-01 00:00:00', '2024-05-31 00:00:00')," &
            " ('18', 37, '2024-2025', 'S1', '2024-05-01 00:00:00', '2024-05-31 00:00:00'), ('01', 1, '2023-2024', 'S2', '2024-01-10 00:00:00', '2024-01-20 00:00:00')," &
            " ('01', 10, '2023-2024', 'S2', '2024-01-22 00:00:00', '2024-01-25 00:00:00'), ('16', 8, '2024-2025', 'S2', '2024-11-01 00:00:00', '2024-11-15 00:00:00')," &
            " ('02', 9, '2025-2026', 'S1', '2025-05-01 00:00:00', '2025-05-05 00:00:00');" &
            "insert into ModalidadInscripcion values ('2024-2025', 'S1', 4), ('2023-2024', 'S2', 1)")
    End Sub

    Private Shared Function Renglon(proceso As String, tipo As Integer) As DataRow
        ' Builds a one-row table with the cycle fixed at 2024-2025 S1, shaped like a calendar row,
        ' so the row-based members can be tested without a query.
        Return NivelesPruebas.Tabla({"id_proceso", "id_tipo_proceso", "clave_ciclo_escolar", "periodo"}, {proceso, tipo, "2024-2025", "S1"}).Rows(0)
    End Function

    <Fact>
    Public Sub ProcesosDelDia_ElijenPreInscripcionSolicitudesYCiclos()
        ' cn is never opened here; the last assert checks that it is still Closed after every
        ' call.
        Dim cn = bd.Conexion(), err = ""
        ' 10 May 2024 lies only inside the two May 2024 ranges, so rows 02 and 18 are returned.
        Dim ds = f.Regresa_CalendarioProcesos_BD(#5/10/2024#, cn, err)
        Assert.Equal({"02", "18"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("id_proceso"))))
        ' realizar and solicitar are kept apart because each chooser writes its own; tipo and
        ' bandera are shared.
        Dim realizar = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR, solicitar = realizar, tipo As ForAll.TIPOS_PROCESOS, bandera As ForAll.TIPO_PERIODO_PREINSCRIPCION
        Dim cicloPre As Calcular_Ciclo_Periodo.CicloEscolar = Nothing, cicloSol As Calcular_Ciclo_Periodo.CicloEscolar = Nothing
        Dim elegidos As New List(Of String)
        For Each r As DataRow In ds.Tables(0).Rows
            ' Each row goes to both choosers: only 02 with type 7 passes the pre-inscription one,
            ' and only 18 with type 37 passes the request one.
            If f.Prioridad_Autorizacion_PreInscribir(r, realizar, tipo, cicloPre, bd.CadenaConexion, bandera) Then elegidos.Add("pre:" & tipo.ToString())
            If f.Prioridad_Solicitudes(r, solicitar, tipo, cicloSol, bandera, bd.CadenaConexion) Then elegidos.Add("sol:" & tipo.ToString())
        Next
        Assert.Equal({"pre:AUTORIZACION", "sol:SOLICITUD_AUTORIZACION"}, elegidos)
        Assert.Equal({"PREINSCRIBIR", "AUTORIZAR", "2024-2025", "S1", "2024", "2024-2025"}, {realizar.ToString(), bandera.ToString(), cicloPre.Ciclo, cicloPre.Periodo, CStr(cicloPre.AnioInicio), cicloSol.Ciclo})
        ' The seeded value 4 for 2024-2025 S1 comes back as PAQUETES; the 2023-2024 S2 row with 1
        ' gives NIVELES in the next test.
        Assert.Equal(ForAll.MODALIDAD.PAQUETES, f.Regresa_ModalidadInscripcion_BD(cicloPre, cn, err))
        ' Proceso de hoy para la bitácora y últimos ciclos de pre-inscripción e inscripción del calendario.
        Dim hoy As ForAll.PROCESO_CALENDARIO = f.RetornaProcesoCalendarioActual(cn, #1/15/2024 10:30:00 AM#)
        Assert.Equal(ForAll.PROCESO_CALENDARIO.ALTAS, hoy)
        Assert.Equal(ForAll.LOGTRAMITE.Normal, f.RetornaLogTramite(hoy))
        Dim pre As Calcular_Ciclo_Periodo.CicloEscolar = Nothing, ins As Calcular_Ciclo_Periodo.CicloEscolar = Nothing
        ' Student 1001 has no rows of its own. Pre-inscription resolves to 2025-2026 S1 and
        ' inscription to the 2023-2024 S2 process 01 rows.
        Assert.True(f.Regresa_Ciclo_Inscripciones_Final_BD("1001", 2006, "101", 2022, pre, ins, cn, err))
        Assert.Equal({"2025-2026", "S1", "2023-2024", "S2", "", "Closed"}, {pre.Ciclo, pre.Periodo, ins.Ciclo, ins.Periodo, err, cn.State.ToString()})
    End Sub

    <Fact>
    Public Sub Calendario_FechasLimiteSinDatosYErrores()
        Dim cn = bd.Conexion(), err = ""
        ' 31 May at midnight equals the stored end, and both rows are still returned, so the end
        ' date counts.
        Assert.Equal(2, f.Regresa_CalendarioProcesos_BD(#5/31/2024#, cn, err).Tables(0).Rows.Count)
        ' A day with no process returns Nothing with empty err, unlike a failed query.
        Assert.Null(f.Regresa_CalendarioProcesos_BD(#6/1/2024#, cn, err))
        Assert.Equal("", err)
        ' Tipo 10 (extemporáneas) lleva su trámite; el 9 no es un proceso que cuente; sin proceso, 0.
        Dim actual = Function(d As Date) CType(f.RetornaProcesoCalendarioActual(cn, d), ForAll.PROCESO_CALENDARIO)
        ' 25 January is the last day of the type 10 range (22 to 25 January).
        Assert.Equal(ForAll.LOGTRAMITE.Extemporaneo, f.RetornaLogTramite(actual(#1/25/2024#)))
        ' 2 May 2025 is inside the range of type 9, yet gives NADA, as does a date with no rows.
        Assert.Equal({ForAll.PROCESO_CALENDARIO.NADA, ForAll.PROCESO_CALENDARIO.NADA}, {actual(#5/2/2025#), actual(#1/1/2030#)})
        Assert.Equal(ForAll.LOGTRAMITE.Extraordinario, f.RetornaLogTramite(ForAll.PROCESO_CALENDARIO.SOLICITUD_EXTRAORDINARIAS))
        ' Modalidad: ciclo sin renglón y consulta que falla.
        Dim c = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2023-2024", "S2")
        Assert.Equal(ForAll.MODALIDAD.NIVELES, f.Regresa_ModalidadInscripcion_BD(c, cn, err))
        c.Periodo = "S1"
        ' Changing the period to S1 leaves no ModalidadInscripcion row for 2023-2024, which gives
        ' NO_HAY without an error message.
        Assert.Equal(ForAll.MODALIDAD.NO_HAY, f.Regresa_ModalidadInscripcion_BD(c, cn, err))
        Assert.Equal("", err)
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.Equal(ForAll.MODALIDAD.NO_HAY, f.Regresa_ModalidadInscripcion_BD(c, abierta, err))
            Assert.Equal("Ocurrió un error al buscar la modalidad", err)
            ' The failed call leaves the connection closed, since Open on an already open
            ' SqlConnection would throw; it is reopened so the calendar query also meets an open
            ' connection.
            abierta.Open()
            Assert.Null(f.Regresa_CalendarioProcesos_BD(#5/10/2024#, abierta, err))
            Assert.Equal("Ocurrió un error al buscar el Calendario", err)
        End Using
    End Sub

    ' Un elector (0 Prioridad_Autorizacion_PreInscribir, 1 Regresa_Proceso_Valido_PreInscribir, 2 Prioridad_Solicitudes) sobre un renglón.
    Private Function Elige(cual As Integer, proceso As String, tipo As Integer, Optional ByRef realizar As ForAll.PROCESO_REALIZAR = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR) As String
        ' c starts as Nothing, so the cycle field is empty whenever the chooser does not set it.
        Dim t As ForAll.TIPOS_PROCESOS, b As ForAll.TIPO_PERIODO_PREINSCRIPCION, c As Calcular_Ciclo_Periodo.CicloEscolar = Nothing
        Dim r = Renglon(proceso, tipo), cs = bd.CadenaConexion
        ' The middle chooser always receives TIPOS_PROCESOS.OTRO as the type.
        Dim ok = If(cual = 0, f.Prioridad_Autorizacion_PreInscribir(r, realizar, t, c, cs, b),
                 If(cual = 1, f.Regresa_Proceso_Valido_PreInscribir(r, realizar, ForAll.TIPOS_PROCESOS.OTRO, c, b, cs), f.Prioridad_Solicitudes(r, realizar, t, c, b, cs)))
        Return ok & ":" & realizar.ToString() & ":" & b.ToString() & ":" & If(c Is Nothing, "", c.Ciclo)
    End Function

    <Fact>
    Public Sub TipoYProcesoDeUnRenglon_YTextosDelProcesoFinal()
        ' Both 9 and the unlisted 99 map to OTRO.
        Assert.Equal("ALTAS BAJAS ALTAS_BAJAS AUTORIZACION VISUALIZAR SOLICITUD_EXTEM SOLICITUD_EXTRA ALTAS_DUI BAJAS_DUI SOLICITUD_AUTORIZACION ALTAS_BAJAS_DUI OTRO OTRO",
                     String.Join(" ", {1, 2, 5, 7, 8, 10, 11, 35, 36, 37, 39, 9, 99}.Select(Function(n) f.Regresa_Tipo_Proceso(Renglon("02", n)).ToString())))
        ' Autorización (de posgrado aquí): solo el tipo 7, y el primero que aparta el proceso gana.
        Dim x = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR
        ' x carries over: type 8 fails and leaves SIN_ESPECIFICAR; process 16 with type 7 sets
        ' PREINSCRIBIR_POSGRADO; process 02 with type 7 then fails because x is already set.
        Assert.Equal({"False:SIN_ESPECIFICAR:NINGUNO:", "True:PREINSCRIBIR_POSGRADO:AUTORIZAR:2024-2025", "False:PREINSCRIBIR_POSGRADO:NINGUNO:"},
                     {Elige(0, "16", 8, x), Elige(0, "16", 7, x), Elige(0, "02", 7, x)})
        ' Válido para pre-inscribir: autorizar o visualizar (el tipo que se pasa no cuenta); otro tipo o proceso, no.
        Assert.Equal({"True:PREINSCRIBIR:VISUALIZAR:2024-2025", "True:PREINSCRIBIR_POSGRADO:AUTORIZAR:2024-2025", "False:SIN_ESPECIFICAR:NINGUNO:", "False:SIN_ESPECIFICAR:NINGUNO:", "False:SIN_ESPECIFICAR:NINGUNO:"},
                     {("02", 8), ("16", 7), ("02", 9), ("02", 1), ("01", 7)}.Select(Function(p) Elige(1, p.Item1, p.Item2)))
        ' Solicitudes: solo el tipo 37 del proceso 18, y no aparta el proceso.
        Assert.Equal({"False:SIN_ESPECIFICAR:NINGUNO:", "True:SIN_ESPECIFICAR:AUTORIZAR:2024-2025"}, {Elige(2, "18", 7), Elige(2, "18", 37)})

        Dim texto = Function(p As ForAll.PROCESO_FINAL_REALIZAR, t As Short) f.Regresa_Texto_Obj_Proceso_Final(p, t)
        Assert.Equal({"Pre-Inscripción", "Inscripción", "", "Pre-Inscribir", "Inscribir"}, {texto(ForAll.PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION, 1),
                     texto(ForAll.PROCESO_FINAL_REALIZAR.I_INSCRIPCION, 1), texto(ForAll.PROCESO_FINAL_REALIZAR.TODO, 1), texto(ForAll.PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION, 0), texto(ForAll.PROCESO_FINAL_REALIZAR.I_INSCRIPCION, 2)})
        Assert.Equal({1S, 1S, 0S, 0S}, {ForAll.PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION, ForAll.PROCESO_FINAL_REALIZAR.E_INSCRIPCION, ForAll.PROCESO_FINAL_REALIZAR.I_INSCRIPCION,
                                       ForAll.PROCESO_FINAL_REALIZAR.APLICAR_SOLICITUD}.Select(Function(p) f.Regresa_Tipo_Proceso_Final(p)))
        ' A group is accepted even inside a comma-separated list, at either end; the student group
        ' is rejected.
        Assert.Equal({True, True, True, False}, {"x," & ForAll.GPO_COMP, ForAll.GPO_SUP_ESC_VIS, ForAll.GPO_COORD_POSG & ",y", ForAll.GRUPO_ALUMNOS}.Select(Function(g) f.Es_Grupo_Valido_Autorizacion(g)))
    End Sub
End Class
