' Fills in missing student enrollment data from a student DataSet, supplies fixed elective tables
' and a starting level, and runs two stored procedures: one reads capacities for a common subject
' and one inserts an enrollment. Regresa_Variables_Faltantes_Alumno is the entry point for the
' first part. It calls the private Regresa_* helpers in sequence, and each helper reads the first
' row of the DS_ALUMNO.CARRERA table, or of table index 7 for the faculty. The results go back to
' the caller through ByRef parameters. The two database methods report failure through ByRef
' strings instead of exceptions: Busca_Capacidades_Materia_comun_BD builds and disposes its own
' connection from a connection string, while Inserta_inscripcion_BD opens and closes a connection
' object the caller owns.
Imports System.Data.SqlClient
Imports Calcular_Ciclo_Periodo

Partial Public Class ForAll

    ''' <summary>
    ''' Every read here indexes Rows(0), so the DataSet must hold the CARRERA table with at least
    ''' one row and table index 7 with at least one row, or an exception propagates to the caller.
    ''' Order matters: the plan and the faculty are resolved before Ajusta_ANCHOxGrado receives
    ''' them.
    ''' </summary>
    Public Sub Regresa_Variables_Faltantes_Alumno(ByRef str_ciclo_inscripcion As String, ByRef str_periodo_inscripcion As String, ByRef str_plan As Int16, ByRef generacion As Int16, ByRef band_registro_portal As Boolean, ByRef tipo_ingreso As Integer, ByRef str_facultad As String, ByRef ANCHO_AJUSTE As Integer, ByVal DS_datosAlumno As System.Data.DataSet, ByVal str_clave_grado As String, ByVal str_carrera As String, ByRef area_especializacion As Int16, ByVal str_ciclo_actual As String, ByVal str_periodo_actual As String)

        ' Regresa_Plan_Estudios takes a String, so the Int16 plan is converted on the way in and
        ' on the way out. For example, plan 0 becomes "0" and is replaced by clave_plan_estudios,
        ' while plan 401 becomes "401" and comes back unchanged.
        str_plan = Regresa_Plan_Estudios(str_plan, DS_datosAlumno)
        ' The value 1900 is the marker for an unknown generation. Any other value is kept, and
        ' 1900 is replaced by the row's generacion.
        generacion = Regresa_Generacion(generacion, DS_datosAlumno)
        band_registro_portal = Regresa_Registro_Bandera_Portal_Alumno(DS_datosAlumno)
        tipo_ingreso = Regresa_Tipo_Ingreso(DS_datosAlumno)
        str_facultad = Regresa_Facultad(DS_datosAlumno)
        ' The width is computed from the grado as the caller passed it, before the empty-grado
        ' default below is applied.
        ANCHO_AJUSTE = Ajusta_ANCHOxGrado(str_clave_grado, str_carrera, str_facultad, str_plan)
        If str_clave_grado = "" Then
            str_clave_grado = DS_datosAlumno.Tables(DS_ALUMNO.CARRERA).Rows(0)("clave_grado")
        End If
        If str_carrera = "" Then
            str_carrera = DS_datosAlumno.Tables(DS_ALUMNO.CARRERA).Rows(0)("clave_carrera")
        End If
        ' The Int16 conversion throws if the column holds DBNull or a value outside the Int16
        ' range.
        area_especializacion = CType(DS_datosAlumno.Tables(DS_ALUMNO.CARRERA).Rows(0)("area_especializacion"), Int16)

        ' Both inscription values are replaced only when both are empty. If just one is empty,
        ' both keep what the caller passed.
        If str_ciclo_inscripcion = "" And str_periodo_inscripcion = "" Then
            str_ciclo_inscripcion = str_ciclo_actual
            str_periodo_inscripcion = str_periodo_actual
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 for grado "L" and 50 for any other value, including an empty string. The carrera,
    ''' faculty and plan arguments do not affect the result.
    ''' </summary>
    Private Function Ajusta_ANCHOxGrado(ByVal clave_grado As String, ByVal carrera As String, ByVal facultad As String, ByVal str_plan As Int16) As Integer
        If clave_grado = "L" Then
            Return 0
        End If
        Return 50

    End Function

    ''' <summary>
    ''' Reads the first column of the first row of the table at position 7, not through a DS_ALUMNO
    ''' name. The value is converted implicitly to String.
    ''' </summary>
    Public Function Regresa_Facultad(ByVal DS_datosAlumno As System.Data.DataSet) As String
        Return DS_datosAlumno.Tables(7).Rows(0)(0)
    End Function
    ''' <summary>
    ''' Implicit conversion to Integer. A DBNull in tipo_ingreso raises InvalidCastException.
    ''' </summary>
    Private Function Regresa_Tipo_Ingreso(ByVal DS_datosAlumno As System.Data.DataSet) As Integer
        Return DS_datosAlumno.Tables(DS_ALUMNO.CARRERA).Rows(0)("tipo_ingreso")

    End Function
    ''' <summary>
    ''' Implicit conversion to Boolean, so the column must hold a value convertible to Boolean and
    ''' not DBNull.
    ''' </summary>
    Private Function Regresa_Registro_Bandera_Portal_Alumno(ByVal DS_datosAlumno As System.Data.DataSet) As Boolean
        Return DS_datosAlumno.Tables(DS_ALUMNO.CARRERA).Rows(0)("RegistroPortalAlumos")
    End Function

    ''' <summary>
    ''' Example: generacion 1900 returns the row's generacion, for instance 2015, while generacion
    ''' 2018 returns 2018 without touching the DataSet.
    ''' </summary>
    Private Function Regresa_Generacion(ByVal generacion As Int32, ByVal DS_datosAlumno As System.Data.DataSet) As Int32

        If generacion = 1900 Then
            generacion = DS_datosAlumno.Tables(DS_ALUMNO.CARRERA).Rows(0)("generacion")
        End If
        Return generacion
    End Function

    ''' <summary>
    ''' Only "" or "0" trigger the lookup. Any other text, including spaces, is returned as is.
    ''' </summary>
    Private Function Regresa_Plan_Estudios(ByVal str_plan As String, ByVal DS_datosAlumno As System.Data.DataSet) As String
        If str_plan = "" OrElse str_plan = "0" Then
            str_plan = DS_datosAlumno.Tables(DS_ALUMNO.CARRERA).Rows(0)("clave_plan_estudios")
        End If
        Return str_plan
    End Function

    ''' <summary>
    ''' Only the first row is used. A Nothing table or an empty table both yield -1 with False, so
    ''' callers can branch on the Boolean and ignore the sentinel.
    ''' </summary>
    Public Function Regresa_NivelServicioSocial(ByVal DT_NivelServicio As System.Data.DataTable, ByRef nivel_servicio_social As Int16) As Boolean
        If Not DT_NivelServicio Is Nothing AndAlso DT_NivelServicio.Rows.Count > 0 Then
            nivel_servicio_social = CType(DT_NivelServicio.Rows(0)("nivel"), Int16)
            Return True
        End If
        nivel_servicio_social = -1
        Return False
    End Function

    ''' <summary>
    ''' Builds a new list, leaving the source list and its items untouched. Each copy keeps the
    ''' source fields except the ninth constructor argument, which is always TIPOMATERIAS.NO_VALIDO.
    ''' The same new list is both assigned to the ByRef parameter and returned. Every element must
    ''' be a MAT_PRE_INSCRITAA, or the loop throws InvalidCastException; a Nothing source list
    ''' throws NullReferenceException.
    ''' </summary>
    Public Function Genera_lMateria_PreInscrita_Inicial(ByVal lMatPreinscritas As ArrayList, ByRef lMatPreinscritasInicial As ArrayList) As ArrayList
        lMatPreinscritasInicial = New ArrayList

        For Each materiaPreinscrita As ForAll.MAT_PRE_INSCRITAA In lMatPreinscritas
            With materiaPreinscrita
                lMatPreinscritasInicial.Add(New ForAll.MAT_PRE_INSCRITAA(.ClaveMateria, .Fecha, .Autorizo, .Area, .ClaveMateriaPlan, .ModalidadPreinscripcion, .NumOportunidad, .Nivel, _
                                                                         TIPOMATERIAS.NO_VALIDO, .Autorizada, .ModalidadSS, .ElectivaLibre, .ClaveMateriaRevalidacionNormal, .TipoMateriaRevalidacionNormal, _
                                                                         .Incluyente, .Modular))
            End With
        Next
        Return lMatPreinscritasInicial
    End Function

    ''' <summary>
    ''' Returns a hard-coded table of ELECTIVASXDPTO entries, each holding a code, a level and a
    ''' department key. The same list is also what lmateriaselectivas receives as its 11 flat codes.
    ''' The incoming lelectviasxdpto is replaced by a new list, so its contents are never read, and
    ''' only the return value carries the table. One code can map to different levels per
    ''' department; for example, 1597 is XIV under "001" but XIII under "003".
    ''' </summary>
    Public Function Genera_Lelectivasxdpto(ByVal lelectviasxdpto As ArrayList, ByRef lmateriaselectivas As ArrayList) As ArrayList
        lmateriaselectivas = New ArrayList
        lelectviasxdpto = New ArrayList
        lmateriaselectivas.Add("1591")
        lmateriaselectivas.Add("1597")
        lmateriaselectivas.Add("1600")
        lmateriaselectivas.Add("1601")
        lmateriaselectivas.Add("1602")
        lmateriaselectivas.Add("1604")
        lmateriaselectivas.Add("1605")
        lmateriaselectivas.Add("1636")
        lmateriaselectivas.Add("1666")
        lmateriaselectivas.Add("1762")
        lmateriaselectivas.Add("1566")

        ' Each following block lists the entries for one department key. Changing an elective's
        ' level means editing every block that lists it.
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1591", NIVELES.XI, "001"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1597", NIVELES.XIV, "001"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1600", NIVELES.XII, "001"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1601", NIVELES.XIII, "001"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1602", NIVELES.XV, "001"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1604", NIVELES.XI, "001"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1605", NIVELES.XIV, "001"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1566", NIVELES.XIII, "001"))


        lelectviasxdpto.Add(New ELECTIVASXDPTO("1591", NIVELES.XI, "002"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1597", NIVELES.XIV, "002"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1636", NIVELES.XIII, "002"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1600", NIVELES.XII, "002"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1601", NIVELES.XIII, "002"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1602", NIVELES.XV, "002"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1604", NIVELES.XI, "002"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1605", NIVELES.XIV, "002"))

        lelectviasxdpto.Add(New ELECTIVASXDPTO("1591", NIVELES.XI, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1597", NIVELES.XIII, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1636", NIVELES.XII, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1666", NIVELES.XV, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1600", NIVELES.XII, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1601", NIVELES.XIII, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1602", NIVELES.XV, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1604", NIVELES.XI, "003"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1605", NIVELES.XIV, "003"))

        lelectviasxdpto.Add(New ELECTIVASXDPTO("1591", NIVELES.XIII, "004"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1597", NIVELES.XIII, "004"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1600", NIVELES.XII, "004"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1601", NIVELES.XIII, "004"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1602", NIVELES.XV, "004"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1604", NIVELES.XI, "004"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1605", NIVELES.XIV, "004"))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1566", NIVELES.XIV, "004"))

        'Derecho
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1591", NIVELES.XI, DERECHO))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1597", NIVELES.XIV, DERECHO))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1636", NIVELES.XV, DERECHO))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1600", NIVELES.XII, DERECHO))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1601", NIVELES.XIII, DERECHO))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1602", NIVELES.XV, DERECHO))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1604", NIVELES.XI, DERECHO))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1605", NIVELES.XIV, DERECHO))

        'Psicologia
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1591", NIVELES.XII, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1597", NIVELES.XIII, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1636", NIVELES.XV, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1666", NIVELES.XII, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1762", NIVELES.XII, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1763", NIVELES.XIII, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1764", NIVELES.XV, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1600", NIVELES.XII, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1601", NIVELES.XIII, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1602", NIVELES.XV, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1604", NIVELES.XI, PSICOLOGIA))
        lelectviasxdpto.Add(New ELECTIVASXDPTO("1605", NIVELES.XIV, PSICOLOGIA))

        Return lelectviasxdpto
    End Function

    ''' <summary>
    ''' For the HABITAT faculty, only grado "L" reads the plan; every other grado returns NIVELES.I.
    ''' All other faculties take the level from orden_niveles in the first row of DT_PlanEstudios.
    ''' </summary>
    Public Function Regresa_Nivel_Iniciar_Ciclo(ByVal facultad As String, ByVal clave_grado As String, ByVal DT_PlanEstudios As DataTable) As NIVELES
        If facultad = HABITAT Then
            If clave_grado = "L" Then
                Return CInt(CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).Substring(0, CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).IndexOf("-")))
            ElseIf clave_grado = "M" Then
                Return NIVELES.I
            End If
            Return NIVELES.I
        End If
        If CInt(CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).Substring(0, CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).IndexOf("-"))) = "0" Then
            Return CInt(CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).Substring(0, CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).IndexOf("-")))
        End If
        ' Parses the text before the first hyphen as an integer and returns it as NIVELES. For
        ' example, "2-9" gives Substring(0, 1) = "2", which becomes level 2. Text without a hyphen
        ' makes IndexOf return -1, and Substring then throws ArgumentOutOfRangeException.
        Return CInt(CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).Substring(0, CType(DT_PlanEstudios.Rows(0)("orden_niveles"), String).IndexOf("-")))


    End Function
    ''' <summary>
    ''' Returns the filled DataSet only when its first table has rows. An empty result and a failure
    ''' both return Nothing, so callers tell them apart with huboError. huboError is never reset to
    ''' False here, so callers must initialise it before the call.
    ''' </summary>
    Public Function Busca_Capacidades_Materia_comun_BD(ByVal claveMateria As String, ByVal cicloEscolar As CicloEscolar, ByRef huboError As Boolean, ByVal carrera As String, ByVal plan As Int16, ByVal sqlconexion As String, ByRef [error] As String) As DataSet
        Dim dsCapacidades As DataSet = Nothing
        Try
            Using conn As New SqlConnection(sqlconexion)
                Using comm As New SqlCommand("Busca_Capacidades_Materia_comun", conn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.Parameters.Add("@plan", SqlDbType.Int, 4)
                    comm.Parameters("@plan").Value = plan
                    comm.Parameters.Add("@ciclo", SqlDbType.Char, 9)
                    comm.Parameters("@ciclo").Value = cicloEscolar.Ciclo
                    comm.Parameters.Add("@periodo", SqlDbType.Char, 2)
                    comm.Parameters("@periodo").Value = cicloEscolar.Periodo
                    comm.Parameters.Add("@carrera", SqlDbType.Char, 3)
                    comm.Parameters("@carrera").Value = carrera
                    comm.Parameters.Add("@materia", SqlDbType.Int, 5)
                    ' CInt runs inside the Try, so a non-numeric subject key ends in the generic
                    ' error message rather than an exception.
                    comm.Parameters("@materia").Value = CInt(claveMateria)
                    Using adpt As New SqlDataAdapter(comm)
                        conn.Open()
                        dsCapacidades = New DataSet
                        adpt.Fill(dsCapacidades)
                    End Using
                End Using
            End Using
            ' An empty first table is treated like no result, so callers never receive a DataSet
            ' without rows.
            If dsCapacidades Is Nothing OrElse dsCapacidades.Tables.Count = 0 OrElse dsCapacidades.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If
            Return dsCapacidades
        Catch ex As Exception
            huboError = True
            [error] = "Ocurrió un error al consultar los datos."
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Inserts one enrollment through a stored procedure and returns True only for a positive
    ''' result code other than 10 or 11. Every other outcome returns False and sets errore. The
    ''' SqlConnection belongs to the caller and must be closed on entry: Open on an open connection
    ''' throws, and the catch turns that into the generic message. The connection is closed again
    ''' before returning.
    ''' </summary>
    Public Function Inserta_inscripcion_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal clave_grupo As String, ByVal cicloEscolar As CicloEscolar, ByVal clave_carrera As String, _
                                           ByVal cupo As Int64, ByVal oportunidad As Int16, ByVal tipo_modalidad As Integer, ByVal sqlconexion As SqlClient.SqlConnection, ByVal es_comun As Boolean, _
                                           ByVal inscribio As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal id_logaplicacion As LOGAPLICACION, ByVal id_logtramite As LOGTRAMITE, ByVal id_logproceso As LOGPROCESO, ByVal idTipoProceso As PROCESO_CALENDARIO, _
                                           ByVal clave_carrera_materia As String, ByVal clave_materia_revalidacion_normal As String, ByVal idTipoElectiva As Int16, ByVal clavePaquete As String, ByVal inscribioxpaquete As Boolean, ByRef errore As String, Optional ByVal insertoDirecto As Boolean = False) As Boolean

        Dim SDA_ As SqlDataAdapter

        If insertoDirecto = False Then
            ' insertoDirecto selects the variant 10 procedure, which alone also receives
            ' @insertoDirecto below.
            SDA_ = New SqlDataAdapter("Inserta_inscripcion9", sqlconexion)
        Else
            SDA_ = New SqlDataAdapter("Inserta_inscripcion10", sqlconexion)
        End If

        Dim dt As DataTable = Nothing

        SDA_.SelectCommand.CommandType = CommandType.StoredProcedure

        SDA_.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        ' The String is assigned to an Int parameter and converted when the command runs, inside
        ' the Try below. A non-numeric key therefore ends in the generic error message.
        SDA_.SelectCommand.Parameters("@clave_unica").Value = clave_unica


        SDA_.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        SDA_.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        SDA_.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        SDA_.SelectCommand.Parameters("@clave_grupo").Value = clave_grupo

        SDA_.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        SDA_.SelectCommand.Parameters("@ciclo").Value = cicloEscolar.Ciclo

        SDA_.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        SDA_.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo

        SDA_.SelectCommand.Parameters.Add("@clave_carrera", SqlDbType.Char, 3)
        ' @clave_carrera receives clave_carrera_materia, and @carrera further down receives
        ' clave_carrera, so the two arguments must not be swapped.
        SDA_.SelectCommand.Parameters("@clave_carrera").Value = clave_carrera_materia

        SDA_.SelectCommand.Parameters.Add("@cupo", SqlDbType.Int, 3)
        SDA_.SelectCommand.Parameters("@cupo").Value = cupo

        SDA_.SelectCommand.Parameters.Add("@oportunidad", SqlDbType.Int, 1)
        SDA_.SelectCommand.Parameters("@oportunidad").Value = oportunidad

        SDA_.SelectCommand.Parameters.Add("@tipo_modalidad", SqlDbType.Int, 2)
        SDA_.SelectCommand.Parameters("@tipo_modalidad").Value = tipo_modalidad

        SDA_.SelectCommand.Parameters.Add("@es_comun", SqlDbType.Int, 2)
        SDA_.SelectCommand.Parameters("@es_comun").Value = IIf(es_comun, 1, 0)

        SDA_.SelectCommand.Parameters.Add("@inscribiooo", SqlDbType.VarChar, 50)
        ' Trim is called outside the Try, so a Nothing inscribio throws NullReferenceException to
        ' the caller.
        SDA_.SelectCommand.Parameters("@inscribiooo").Value = inscribio.Trim
        SDA_.SelectCommand.Parameters.Add("@errror", SqlDbType.VarChar, 200)
        ' Added with the default Input direction, so any text the procedure writes to it is not
        ' read back; errore is built from the result code instead.
        SDA_.SelectCommand.Parameters("@errror").Value = ""


        SDA_.SelectCommand.Parameters.Add("@id_logaplicacion", SqlDbType.Int, 02)
        SDA_.SelectCommand.Parameters("@id_logaplicacion").Value = id_logaplicacion
        SDA_.SelectCommand.Parameters.Add("@id_logtramite", SqlDbType.Int, 02)
        SDA_.SelectCommand.Parameters("@id_logtramite").Value = id_logtramite
        SDA_.SelectCommand.Parameters.Add("@id_logproceso", SqlDbType.Int, 2)
        SDA_.SelectCommand.Parameters("@id_logproceso").Value = id_logproceso

        SDA_.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        SDA_.SelectCommand.Parameters("@carrera").Value = clave_carrera

        SDA_.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        SDA_.SelectCommand.Parameters("@plan").Value = plan
        SDA_.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        SDA_.SelectCommand.Parameters("@generacion").Value = generacion
        SDA_.SelectCommand.Parameters.Add("@paquete", SqlDbType.Char, 2)
        ' An empty package key is sent as "XX" instead of an empty char value.
        SDA_.SelectCommand.Parameters("@paquete").Value = IIf(clavePaquete = "", "XX", clavePaquete)


        SDA_.SelectCommand.Parameters.Add("@clave_materia_revalidacion_normal", SqlDbType.Int, 5)
        SDA_.SelectCommand.Parameters("@clave_materia_revalidacion_normal").Value = clave_materia_revalidacion_normal

        SDA_.SelectCommand.Parameters.Add("@idTipoElectiva", SqlDbType.Int, 02)
        SDA_.SelectCommand.Parameters("@idTipoElectiva").Value = idTipoElectiva

        SDA_.SelectCommand.Parameters.Add("@inscribioxpaquete", SqlDbType.Bit)
        SDA_.SelectCommand.Parameters("@inscribioxpaquete").Value = inscribioxpaquete

        SDA_.SelectCommand.Parameters.Add("@id_logtipo_proceso", SqlDbType.Int, 02)
        ' Process type 0 is sent as NULL. CObj gives both branches of If the Object type so
        ' DBNull.Value can be one of them.
        SDA_.SelectCommand.Parameters("@id_logtipo_proceso").Value = If(idTipoProceso = 0, DBNull.Value, CObj(idTipoProceso))
        If insertoDirecto = True Then
            ' Only Inserta_inscripcion10 gets this parameter, and here it is always 1.
            SDA_.SelectCommand.Parameters.Add("@insertoDirecto", SqlDbType.Bit)
            SDA_.SelectCommand.Parameters("@insertoDirecto").Value = IIf(insertoDirecto, 1, 0)
        End If

        Try
            sqlconexion.Open()
            dt = New DataTable
            ' The connection was opened explicitly, so Fill leaves it open, and it is closed right
            ' after.
            SDA_.Fill(dt)
            SDA_.Dispose()
            sqlconexion.Close()
            If Not dt Is Nothing Then
                If dt.Rows.Count > 0 Then
                    ' The first column of the first row is a result code compared late-bound.
                    ' Codes -1, 0, 10 and 11 map to the messages below. For example, 10 returns
                    ' False with "Materia Saturada", and 3 returns True. Any other negative value,
                    ' such as -5, returns False without changing errore.
                    If dt.Rows(0)(0) > 0 AndAlso dt.Rows(0)(0) <> 10 AndAlso dt.Rows(0)(0) <> 11 Then
                        If Not dt Is Nothing Then
                            dt.Dispose()
                            dt = Nothing
                        End If

                        Return True

                    ElseIf dt.Rows(0)(0) = -1 Then
                        errore = "ocurrió una excepción al inscribir, favor de volver a intentarlo"
                    ElseIf dt.Rows(0)(0) = 0 Then
                        errore = "NO se logró la inscripción, favor de volver a intentarlo"
                    ElseIf dt.Rows(0)(0) = 10 Then
                        errore = "Materia Saturada, favor de seleccionar otro GRUPO"
                    ElseIf dt.Rows(0)(0) = 11 Then

                        errore = "Ya tienes la Materia Inscrita"
                    End If

                Else
                    ' A result with no rows counts as a failed inscription.
                    errore = "NO se logró inscribir la materia"
                End If
            Else
                errore = "NO se logró inscribir la materia"
            End If
        Catch ex As Exception
            errore = "Ocurrió un error al realizar su inscripción, favor de volver a intentarlo"
        End Try
        ' This cleanup runs on every path that did not return True, including after an exception,
        ' so the caller's connection is not left open.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        SDA_.Dispose()
        If Not dt Is Nothing Then
            dt.Dispose()
            dt = Nothing
        End If
        ' Reached for every non-success outcome; the reason is in errore, unless the code was an
        ' unlisted negative value.
        Return False
    End Function

End Class
