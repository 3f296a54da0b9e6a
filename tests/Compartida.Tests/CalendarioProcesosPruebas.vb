' J12: calendario de procesos, tipo de proceso y ciclos (CalendarioProcesos, ModalidadInscripcion).
Public Class CalendarioProcesosPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()

    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        If CInt(bd.Valor("select count(*) from CalendarioProcesos")) = 0 Then bd.Ejecuta(
            "insert into CalendarioProcesos values ('02', 7, '2024-2025', 'S1', '2024-05-01 00:00:00', '2024-05-31 00:00:00')," &
            " ('18', 37, '2024-2025', 'S1', '2024-05-01 00:00:00', '2024-05-31 00:00:00'), ('01', 1, '2023-2024', 'S2', '2024-01-10 00:00:00', '2024-01-20 00:00:00')," &
            " ('01', 10, '2023-2024', 'S2', '2024-01-22 00:00:00', '2024-01-25 00:00:00'), ('16', 8, '2024-2025', 'S2', '2024-11-01 00:00:00', '2024-11-15 00:00:00')," &
            " ('02', 9, '2025-2026', 'S1', '2025-05-01 00:00:00', '2025-05-05 00:00:00');" &
            "insert into ModalidadInscripcion values ('2024-2025', 'S1', 4), ('2023-2024', 'S2', 1)")
    End Sub

    ' Renglón de calendario como lo lee el programa: id_proceso, id_tipo_proceso, ciclo y periodo.
    Private Shared Function Renglon(proceso As String, tipo As Integer, Optional ciclo As String = "2024-2025", Optional periodo As String = "S1") As DataRow
        Dim dt = NivelesPruebas.Tabla({"id_proceso", "id_tipo_proceso", "clave_ciclo_escolar", "periodo"}, {proceso, tipo, ciclo, periodo})
        Return dt.Rows(0)
    End Function

    <Fact>
    Public Sub ProcesosDelDia_ElijenPreInscripcionSolicitudesYCiclos()
        Dim cn = bd.Conexion(), err = ""
        Dim ds = f.Regresa_CalendarioProcesos_BD(#5/10/2024#, cn, err)
        Assert.Equal({"02", "18"}, ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("id_proceso"))))
        Dim realizar = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR, tipo As ForAll.TIPOS_PROCESOS, bandera = ForAll.TIPO_PERIODO_PREINSCRIPCION.NINGUNO
        Dim cicloPre As Calcular_Ciclo_Periodo.CicloEscolar = Nothing, cicloSol As Calcular_Ciclo_Periodo.CicloEscolar = Nothing, solicitar = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR
        Dim elegidos As New List(Of String)
        For Each r As DataRow In ds.Tables(0).Rows
            If f.Prioridad_Autorizacion_PreInscribir(r, realizar, tipo, cicloPre, bd.CadenaConexion, bandera) Then elegidos.Add("pre:" & tipo.ToString())
            If f.Prioridad_Solicitudes(r, solicitar, tipo, cicloSol, bandera, bd.CadenaConexion) Then elegidos.Add("sol:" & tipo.ToString())
        Next
        Assert.Equal({"pre:AUTORIZACION", "sol:SOLICITUD_AUTORIZACION"}, elegidos)
        Assert.Equal(ForAll.PROCESO_REALIZAR.PREINSCRIBIR, realizar)
        Assert.Equal(ForAll.TIPO_PERIODO_PREINSCRIPCION.AUTORIZAR, bandera)
        Assert.Equal({"2024-2025", "S1", "2024"}, {cicloPre.Ciclo, cicloPre.Periodo, CStr(cicloPre.AnioInicio)})
        Assert.Equal("2024-2025", cicloSol.Ciclo)
        Assert.Equal(ForAll.MODALIDAD.PAQUETES, f.Regresa_ModalidadInscripcion_BD(cicloPre, cn, err))
        ' Proceso de hoy para la bitácora y últimos ciclos de pre-inscripción e inscripción del calendario.
        Dim hoy As ForAll.PROCESO_CALENDARIO = f.RetornaProcesoCalendarioActual(cn, #1/15/2024 10:30:00 AM#)
        Assert.Equal(ForAll.PROCESO_CALENDARIO.ALTAS, hoy)
        Assert.Equal(ForAll.LOGTRAMITE.Normal, f.RetornaLogTramite(hoy))
        Dim pre As Calcular_Ciclo_Periodo.CicloEscolar = Nothing, ins As Calcular_Ciclo_Periodo.CicloEscolar = Nothing
        Assert.True(f.Regresa_Ciclo_Inscripciones_Final_BD("1001", 2006, "101", 2022, pre, ins, cn, err))
        Assert.Equal({"2025-2026", "S1", "2023-2024", "S2"}, {pre.Ciclo, pre.Periodo, ins.Ciclo, ins.Periodo})
        Assert.Equal("", err)
        Assert.Equal(ConnectionState.Closed, cn.State)
    End Sub

    <Fact>
    Public Sub Calendario_FechasLimiteSinDatosYErrores()
        Dim cn = bd.Conexion(), err = ""
        Assert.Equal(2, f.Regresa_CalendarioProcesos_BD(#5/31/2024#, cn, err).Tables(0).Rows.Count)
        Assert.Null(f.Regresa_CalendarioProcesos_BD(#6/1/2024#, cn, err))
        Assert.Equal("", err)
        ' Tipo 10 (extemporáneas) lleva su trámite; el 9 no es un proceso que cuente; sin proceso, 0.
        Dim actual = Function(d As Date) CType(f.RetornaProcesoCalendarioActual(cn, d), ForAll.PROCESO_CALENDARIO)
        Assert.Equal(ForAll.LOGTRAMITE.Extemporaneo, f.RetornaLogTramite(actual(#1/25/2024#)))
        Assert.Equal({ForAll.PROCESO_CALENDARIO.NADA, ForAll.PROCESO_CALENDARIO.NADA}, {actual(#5/2/2025#), actual(#1/1/2030#)})
        Assert.Equal(ForAll.LOGTRAMITE.Extraordinario, f.RetornaLogTramite(ForAll.PROCESO_CALENDARIO.SOLICITUD_EXTRAORDINARIAS))
        ' Modalidad: ciclo sin renglón y consulta que falla.
        Dim c = New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(bd.CadenaConexion).Crear("2023-2024", "S2")
        Assert.Equal(ForAll.MODALIDAD.NIVELES, f.Regresa_ModalidadInscripcion_BD(c, cn, err))
        c.Periodo = "S1"
        Assert.Equal(ForAll.MODALIDAD.NO_HAY, f.Regresa_ModalidadInscripcion_BD(c, cn, err))
        Assert.Equal("", err)
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.Equal(ForAll.MODALIDAD.NO_HAY, f.Regresa_ModalidadInscripcion_BD(c, abierta, err))
            Assert.Equal("Ocurrió un error al buscar la modalidad", err)
            abierta.Open()
            Assert.Null(f.Regresa_CalendarioProcesos_BD(#5/10/2024#, abierta, err))
            Assert.Equal("Ocurrió un error al buscar el Calendario", err)
        End Using
    End Sub

    <Fact>
    Public Sub TipoYProcesoDeUnRenglon_YTextosDelProcesoFinal()
        Dim codigos = {1, 2, 5, 7, 8, 10, 11, 35, 36, 37, 39, 9, 99}
        Assert.Equal("ALTAS BAJAS ALTAS_BAJAS AUTORIZACION VISUALIZAR SOLICITUD_EXTEM SOLICITUD_EXTRA ALTAS_DUI BAJAS_DUI SOLICITUD_AUTORIZACION ALTAS_BAJAS_DUI OTRO OTRO",
                     String.Join(" ", codigos.Select(Function(n) f.Regresa_Tipo_Proceso(Renglon("02", n)).ToString())))
        Assert.Equal("PRE_INSCRIPCIONES PRE_INSCRIPCIONES_POSGRADO NO_ESPECIFICADO", String.Join(" ", {"02", "16", "01"}.Select(Function(p) f.Valida_Proceso_PreInscripcion(Renglon(p, 7)).ToString())))
        Assert.Equal("SOLCITUDES_AUTORIZACION NO_ESPECIFICADO", String.Join(" ", {"18", "02"}.Select(Function(p) f.Valida_Proceso_SOLICTUDES(Renglon(p, 37)).ToString())))

        ' Autorización de posgrado: gana el primero; luego ya no. Visualizar solo lo toma Regresa_Proceso_Valido_PreInscribir.
        Dim realizar = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR, tipo As ForAll.TIPOS_PROCESOS, bandera As ForAll.TIPO_PERIODO_PREINSCRIPCION, c As Calcular_Ciclo_Periodo.CicloEscolar = Nothing
        Assert.False(f.Prioridad_Autorizacion_PreInscribir(Renglon("16", 8), realizar, tipo, c, bd.CadenaConexion, bandera))
        Assert.Equal(ForAll.TIPOS_PROCESOS.VISUALIZAR, tipo)
        Assert.True(f.Prioridad_Autorizacion_PreInscribir(Renglon("16", 7, "2025-2026", "S2"), realizar, tipo, c, bd.CadenaConexion, bandera))
        Assert.Equal(ForAll.PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO, realizar)
        Assert.False(f.Prioridad_Autorizacion_PreInscribir(Renglon("02", 7), realizar, tipo, c, bd.CadenaConexion, bandera))
        Assert.Equal("S2", c.Periodo)
        realizar = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR
        Assert.True(f.Regresa_Proceso_Valido_PreInscribir(Renglon("02", 8), realizar, ForAll.TIPOS_PROCESOS.AUTORIZACION, c, bandera, bd.CadenaConexion))
        Assert.Equal({ForAll.PROCESO_REALIZAR.PREINSCRIBIR, ForAll.TIPO_PERIODO_PREINSCRIPCION.VISUALIZAR, "S1"}, {realizar, bandera, c.Periodo})
        realizar = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR
        Assert.True(f.Regresa_Proceso_Valido_PreInscribir(Renglon("16", 7), realizar, ForAll.TIPOS_PROCESOS.OTRO, c, bandera, bd.CadenaConexion))
        Assert.Equal({ForAll.PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO, ForAll.TIPO_PERIODO_PREINSCRIPCION.AUTORIZAR}, {realizar, bandera})
        realizar = ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR
        Assert.False(f.Regresa_Proceso_Valido_PreInscribir(Renglon("02", 9), realizar, ForAll.TIPOS_PROCESOS.AUTORIZACION, c, bandera, bd.CadenaConexion))
        Assert.False(f.Regresa_Proceso_Valido_PreInscribir(Renglon("02", 1), realizar, ForAll.TIPOS_PROCESOS.AUTORIZACION, c, bandera, bd.CadenaConexion))
        Assert.False(f.Regresa_Proceso_Valido_PreInscribir(Renglon("01", 7), realizar, ForAll.TIPOS_PROCESOS.AUTORIZACION, c, bandera, bd.CadenaConexion))
        Assert.Equal(ForAll.PROCESO_REALIZAR.SIN_ESPECIFICAR, realizar)
        ' Solicitudes: solo el tipo 37 del proceso 18, y no aparta el proceso.
        Assert.False(f.Prioridad_Solicitudes(Renglon("18", 7), realizar, tipo, c, bandera, bd.CadenaConexion))
        Assert.True(f.Prioridad_Solicitudes(Renglon("18", 37, "2026-2027"), realizar, tipo, c, bandera, bd.CadenaConexion))
        Assert.Equal({"2026-2027", "SIN_ESPECIFICAR"}, {c.Ciclo, realizar.ToString()})

        Assert.Equal({"Pre-Inscripción", "Inscripción", "", "Pre-Inscribir", "Inscribir"},
                     {f.Regresa_Texto_Obj_Proceso_Final(ForAll.PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION, 1), f.Regresa_Texto_Obj_Proceso_Final(ForAll.PROCESO_FINAL_REALIZAR.I_INSCRIPCION, 1),
                      f.Regresa_Texto_Obj_Proceso_Final(ForAll.PROCESO_FINAL_REALIZAR.TODO, 1), f.Regresa_Texto_Obj_Proceso_Final(ForAll.PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION, 0),
                      f.Regresa_Texto_Obj_Proceso_Final(ForAll.PROCESO_FINAL_REALIZAR.I_INSCRIPCION, 2)})
        Assert.Equal({1S, 1S, 0S, 0S}, {ForAll.PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION, ForAll.PROCESO_FINAL_REALIZAR.E_INSCRIPCION, ForAll.PROCESO_FINAL_REALIZAR.I_INSCRIPCION,
                                       ForAll.PROCESO_FINAL_REALIZAR.APLICAR_SOLICITUD}.Select(Function(p) f.Regresa_Tipo_Proceso_Final(p)))
        Assert.Equal({True, True, True, False}, {"x," & ForAll.GPO_COMP, ForAll.GPO_SUP_ESC_VIS, ForAll.GPO_COORD_POSG & ",y", ForAll.GRUPO_ALUMNOS}.Select(Function(g) f.Es_Grupo_Valido_Autorizacion(g)))
    End Sub
End Class
