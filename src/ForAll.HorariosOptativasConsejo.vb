' Wraps SQL Server stored procedures used for schedules, grades, kardex, study plans, the process
' calendar, elective pre-registration and enrollment modality, and adds in-memory helpers for
' lists of pre-registered subjects. Each database method binds typed parameters to a
' SqlDataAdapter, opens the caller's SqlConnection, fills a DataSet or DataTable, then closes the
' connection and disposes the adapter. The connection is expected closed on entry because every
' query method opens it itself. Failures are mostly swallowed and turned into Nothing, False or a
' default enum value, sometimes with a message in a ByRef error string.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports Calcular_Ciclo_Periodo
Imports Generar_Nivel_Actual
Partial Public Class ForAll




#Region "Boletas"


#End Region

#Region "Continuar Aplicacion/Postular Materias y Solicitud de Prórroga"


    ''' <summary>
    ''' Returns the schedule DataSet for a student, career, plan, generation and school cycle, but
    ''' only when the first result table has rows; an empty first table or any exception yields
    ''' Nothing.
    ''' </summary>
    Public Function Busca_HorariosxClaveUnica_BD(ByVal clave_unica As String, ByVal carrera As String, ByVal cicloEscolar As CicloEscolar, ByVal plan As Short, ByVal generacion As Short, ByVal sqlconexion As SqlConnection) As DataSet
        Dim sdadp As SqlDataAdapter
        Dim dset As DataSet
        dset = Nothing
        sdadp = New SqlDataAdapter("Busca_HorariosxClaveUnica3", sqlconexion)
        ' CommandTimeout is measured in seconds, so this lets the procedure run far longer than
        ' the 30-second default.
        sdadp.SelectCommand.CommandTimeout = 200000
        sdadp.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        ' The key arrives as a String but is bound to an Int parameter; it is converted when Fill
        ' executes, so a non-numeric key throws inside the Try and the method returns Nothing.
        sdadp.SelectCommand.Parameters.Item("@clave_unica").Value = clave_unica
        sdadp.SelectCommand.Parameters.Add("@ciclo_actual", SqlDbType.Char, 9)
        sdadp.SelectCommand.Parameters.Item("@ciclo_actual").Value = cicloEscolar.Ciclo
        sdadp.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        sdadp.SelectCommand.Parameters.Item("@periodo").Value = cicloEscolar.Periodo
        sdadp.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        sdadp.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sdadp.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        sdadp.SelectCommand.Parameters.Item("@plan").Value = plan
        sdadp.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        sdadp.SelectCommand.Parameters.Item("@generacion").Value = generacion
        sdadp.SelectCommand.CommandType = CommandType.StoredProcedure
        Try
            sqlconexion.Open()
            dset = New DataSet
            sdadp.Fill(dset)

            ' If the procedure returns no result set at all, Tables(0) throws and the catch sends
            ' control to the Nothing path below.
            If dset.Tables(0).Rows.Count > 0 Then
                sqlconexion.Close()
                sdadp.Dispose()
                sdadp = Nothing
                Return dset
            End If
        Catch ex As Exception
        End Try

        ' Reached for an empty first table or after an exception; the state check matters because
        ' Open itself may have been what failed.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If

        sdadp.Dispose()
        sdadp = Nothing
        Return Nothing

    End Function

#End Region

#Region "Cambio de Grupo"
    ''' <summary>
    ''' Fetches a student's grade data for one subject; on success errror is left untouched and only
    ''' the catch writes it, so callers should clear it beforehand.
    ''' </summary>
    Public Function Consulta_CalificacionexClaveUnica_BD(ByVal claveUnica As String, ByVal conexion As SqlConnection, ByVal claveMateria As String, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short, ByRef errror As String) As DataSet
        Dim sdad As SqlDataAdapter
        Dim ds As DataSet = New DataSet

        sdad = New SqlDataAdapter("ConsultaCalificacionesMateriaxClaveUnica", conexion)

        sdad.SelectCommand.CommandType = CommandType.StoredProcedure

        ' Add returns the new parameter, so Value is set inline; claveUnica and claveMateria are
        ' strings converted to Int when the command runs.
        sdad.SelectCommand.Parameters.Add(New SqlParameter("@claveUnica", SqlDbType.Int, 7)).Value = claveUnica
        sdad.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.VarChar, 3)).Value = carrera
        sdad.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4)).Value = plan
        sdad.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4)).Value = generacion
        sdad.SelectCommand.Parameters.Add(New SqlParameter("@claveMateria", SqlDbType.Int, 5)).Value = claveMateria


        Try
            conexion.Open()
            sdad.Fill(ds)
            ' The adapter is disposed and the connection closed before the tables are inspected;
            ' the checks below work on the already filled, disconnected DataSet.
            sdad.Dispose()

            conexion.Close()

            ' This expects at least three result tables; fewer end in the catch. The dataset
            ' becomes Nothing only when all three are empty.
            If ds.Tables(0).Rows.Count <= 0 AndAlso ds.Tables(1).Rows.Count <= 0 AndAlso ds.Tables(2).Rows.Count <= 0 Then
                ds = Nothing
            End If

            Return ds
        Catch ex As Exception
            errror = "Ocurrió un excepción..."
            ds = Nothing
        End Try
        ' Only the catch path reaches here, since the Try always returns; disposing the adapter a
        ' second time is harmless.
        sdad.Dispose()
        conexion.Close()
        Return ds
    End Function
#End Region

#Region "Solicitud de Materia Optativas"
    ''' <summary>
    ''' Runs the procedure with the student key, career and plan and returns its table only when it
    ''' has rows; an empty result or any exception returns Nothing.
    ''' </summary>
    Public Function Consulta_Materias_Requisito_Taller_BD(ByVal str_clave As String, ByVal sqlconection As SqlConnection, ByVal carrera As String, ByVal plan As String) As DataTable
        '@clave int,@carrera char(3),@plan int,@materia_seriada char(5)
        Dim dtbl As DataTable = New DataTable
        Dim sdadp As SqlDataAdapter
        sdadp = New SqlDataAdapter("Inserta_TMP_MateriasIncompatibles4", sqlconection)
        sdadp.SelectCommand.CommandType = CommandType.StoredProcedure
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        ' Both str_clave and plan are strings bound to Int parameters, so non-numeric text fails
        ' during Fill and falls into the catch.
        sdadp.SelectCommand.Parameters.Item("@clave").Value = str_clave
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sdadp.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sdadp.SelectCommand.Parameters.Item("@plan").Value = plan
        Try
            sqlconection.Open()
            sdadp.Fill(dtbl)
            If sdadp IsNot Nothing Then
                sdadp.Dispose()
                sdadp = Nothing
            End If
            sqlconection.Close()
            If dtbl IsNot Nothing AndAlso dtbl.Rows.Count > 0 Then
                Return dtbl
            End If
        Catch ex As Exception
        End Try
        ' The empty-result and exception paths both arrive here; setting dtbl to Nothing is what
        ' makes the final Return give Nothing instead of an empty table.
        If dtbl IsNot Nothing Then
            dtbl.Dispose()
            dtbl = Nothing
        End If
        ' On the empty-result path the adapter was already disposed and set to Nothing inside the
        ' Try, so this guard skips it.
        If sdadp IsNot Nothing Then
            sdadp.Dispose()
            sdadp = Nothing
        End If
        If sqlconection.State = ConnectionState.Open Then
            sqlconection.Close()
        End If
        Return dtbl
    End Function
    ''' <summary>
    ''' Returns the kardex DataSet on success and also after a SqlException, so callers always get
    ''' an object, possibly with no tables, and must check Tables.Count themselves.
    ''' </summary>
    Public Function Consulta_MateriasxKardex_BD(ByVal str_clave_unica As String, ByVal sqlconection As SqlConnection, ByVal carrera As String, ByVal plan As String, ByVal generacion As Short) As DataSet
        Dim dset As DataSet = New DataSet
        Dim sdadp As SqlDataAdapter
        sdadp = New SqlDataAdapter("Consulta_MateriasxKardex3", sqlconection)

        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        sdadp.SelectCommand.Parameters.Item("@clave_unica").Value = str_clave_unica
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sdadp.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sdadp.SelectCommand.Parameters.Item("@plan").Value = plan
        'PETICION PARA MANDAR LA GENERACION PARA PODER RECABAR RECURSAMIENTOS EN ALUMNOS DE CARRERAS ANTIGUAS
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sdadp.SelectCommand.Parameters.Item("@generacion").Value = generacion
        ' Setting CommandType after the parameters is fine, because it only has to be set before
        ' Fill runs.
        sdadp.SelectCommand.CommandType = CommandType.StoredProcedure
        Try
            sqlconection.Open()
            sdadp.Fill(dset)
            sdadp.Dispose()
            sqlconection.Close()
            Return dset
        Catch ex As SqlException
        End Try
        sdadp.Dispose()
        sqlconection.Close()
        Return dset
    End Function


    ''' <summary>
    ''' No return type is declared, so under Option Strict Off the result is an Object holding
    ''' either the filled DataSet or Nothing.
    ''' </summary>
    Public Function Consulta_PlanEstudiosxClaveAlumno_BD(ByVal str_clave_unica As String, ByVal sqlconection As SqlConnection, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short)
        Dim dset As DataSet = New DataSet
        Dim sdadp As SqlDataAdapter
        sdadp = New SqlDataAdapter("PlanEstudiosxClaveAlumno4", sqlconection)
        sdadp.SelectCommand.CommandType = CommandType.StoredProcedure
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        sdadp.SelectCommand.Parameters.Item("@clave").Value = str_clave_unica
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sdadp.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sdadp.SelectCommand.Parameters.Item("@plan").Value = plan
        'PETICION PARA MANDAR LA GENERACION PARA PODER RECABAR RECURSAMIENTOS EN ALUMNOS DE CARRERAS ANTIGUAS
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sdadp.SelectCommand.Parameters.Item("@generacion").Value = generacion
        Try
            sqlconection.Open()
            sdadp.Fill(dset)
            sdadp.Dispose()
            sqlconection.Close()
            ' If no result set came back, Tables(0) throws IndexOutOfRangeException, which the
            ' SqlException-only catch does not handle, so it reaches the caller.
            If dset.Tables(0).Rows.Count > 0 Then

                Return dset
            Else
                If dset IsNot Nothing Then
                    dset.Dispose()
                    dset = Nothing
                End If
            End If

        Catch ex As SqlException
            If dset IsNot Nothing Then
                dset.Dispose()
                dset = Nothing
            End If
        End Try
        ' Reached after an empty first table or a SqlException; by then dset has been disposed and
        ' cleared, and Nothing is returned.
        sdadp.Dispose()
        sqlconection.Close()
        Return Nothing

    End Function


    ''' <summary>
    ''' Returns the process calendar for a date when the first table has rows, otherwise Nothing;
    ''' the error text is set only when an exception occurs, not when nothing is found.
    ''' </summary>
    Public Function Regresa_CalendarioProcesos_BD(ByVal fecha As Date, ByVal sqlconection As SqlConnection, ByRef [error] As String) As DataSet
        Dim ds As DataSet = New DataSet
        Dim sdap As SqlDataAdapter
        sdap = New SqlDataAdapter("Regresa_CalendarioProcesos", sqlconection)
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@fecha", SqlDbType.SmallDateTime))
        ' The date is sent as short-date text and converted back into a date for the SmallDateTime
        ' parameter, so any time of day in fecha is discarded.
        sdap.SelectCommand.Parameters.Item("@fecha").Value = fecha.ToShortDateString
        ' Timeout in seconds, as with the other queries.
        sdap.SelectCommand.CommandTimeout = 20000
        sdap.SelectCommand.CommandType = CommandType.StoredProcedure
        Try
            sqlconection.Open()
            sdap.Fill(ds)
            ' Checking Tables.Count first lets a procedure that returns no result set fall through
            ' to the Nothing path instead of throwing.
            If ds IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then

                If sdap IsNot Nothing Then
                    sdap.Dispose()
                    sdap = Nothing
                End If
                sqlconection.Close()
                Return ds
            End If
        Catch ex As Exception
            [error] = "Ocurrió un error al buscar el Calendario"
        End Try
        If ds IsNot Nothing Then
            ds.Dispose()
            ds = Nothing
        End If
        If sdap IsNot Nothing Then
            sdap.Dispose()
            sdap = Nothing
        End If
        sqlconection.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Pre-registers a subject for a student and returns True only when six result sets come back
    ''' and the fifth holds the code 1; the shape and code of the results choose the message placed
    ''' in error.
    ''' </summary>
    Public Function Inserta_Materia_Optativa_BD(ByVal clave_unica As String, ByVal clave_materia_inscribir As String, ByVal ciclo As String, ByVal periodo As String, ByVal fecha As String, ByVal rpe_autoriza As String, ByVal clave_materia_revalidada As String, ByVal nivel As Short, ByVal tipo_modalidad As Short, ByVal tipo_materia As String, ByVal num_oportunidad As Short, ByVal generacion As Short, ByVal plan As Short, ByVal carrera As String, ByVal usuario As String, ByVal id_logaplicacion As Short, ByVal id_logtramite As Short, ByVal id_logproceso As Short, ByVal idTipoProceso As PROCESO_CALENDARIO, ByVal clave_materia_normal As Short, ByVal dtDependencias As System.Data.DataTable, ByVal id_InscripcionxConsejoTecnico As Long, ByVal sqlconexion As SqlConnection, ByVal tipo_autorizacion As Short, ByRef [error] As String) As Boolean
        'id_tipo_modalidad
        Dim ds As New DataSet
        Dim sdap As SqlDataAdapter
        sdap = New SqlDataAdapter("Inserta_Materia_Optativa91", sqlconexion)
        sdap.SelectCommand.CommandType = CommandType.StoredProcedure
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        sdap.SelectCommand.Parameters.Item("@clave_unica").Value = clave_unica
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@clave_materiai", SqlDbType.Int, 5))
        sdap.SelectCommand.Parameters.Item("@clave_materiai").Value = clave_materia_inscribir
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9))
        sdap.SelectCommand.Parameters.Item("@ciclo").Value = ciclo
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sdap.SelectCommand.Parameters.Item("@periodo").Value = periodo
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@fecha", SqlDbType.DateTime))
        ' CDate parses fecha using the current culture; text it cannot parse throws here, before
        ' the Try, so that exception reaches the caller.
        sdap.SelectCommand.Parameters.Item("@fecha").Value = CDate(fecha)
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@rpe_autoriza", SqlDbType.Int, 5))
        sdap.SelectCommand.Parameters.Item("@rpe_autoriza").Value = rpe_autoriza
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@tipo_autoriza", SqlDbType.Int, 2))
        sdap.SelectCommand.Parameters.Item("@tipo_autoriza").Value = tipo_autorizacion
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@clave_materiar", SqlDbType.Int, 5))
        sdap.SelectCommand.Parameters.Item("@clave_materiar").Value = clave_materia_revalidada
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@nivel", SqlDbType.Int, 2))
        sdap.SelectCommand.Parameters.Item("@nivel").Value = nivel
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@tipo_modalidad", SqlDbType.Int, 2))
        sdap.SelectCommand.Parameters.Item("@tipo_modalidad").Value = tipo_modalidad
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@tipomateria", SqlDbType.Char, 2))
        sdap.SelectCommand.Parameters.Item("@tipomateria").Value = tipo_materia
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@oportunidad", SqlDbType.Int, 1))
        sdap.SelectCommand.Parameters.Item("@oportunidad").Value = num_oportunidad
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sdap.SelectCommand.Parameters.Item("@generacion").Value = generacion
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sdap.SelectCommand.Parameters.Item("@plan").Value = plan
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sdap.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@preinscribio", SqlDbType.VarChar, 50))
        sdap.SelectCommand.Parameters.Item("@preinscribio").Value = usuario
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@errror", SqlDbType.VarChar, 200))
        ' @errror is added with the default Input direction, so it sends an empty string and
        ' nothing is read back from it.
        sdap.SelectCommand.Parameters.Item("@errror").Value = ""

        'campos agregados 14/12/2005 para log
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@id_logaplicacion", SqlDbType.Int, 2))
        sdap.SelectCommand.Parameters.Item("@id_logaplicacion").Value = id_logaplicacion
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@id_logtramite", SqlDbType.Int, 2))
        sdap.SelectCommand.Parameters.Item("@id_logtramite").Value = id_logtramite
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@id_logproceso", SqlDbType.Int, 2))
        sdap.SelectCommand.Parameters.Item("@id_logproceso").Value = id_logproceso
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@id_tipo_electiva", SqlDbType.Int, 1))
        ' The elective-type parameter is always sent as 0; callers have no way to change it.
        sdap.SelectCommand.Parameters.Item("@id_tipo_electiva").Value = 0
        sdap.SelectCommand.Parameters.Add(New SqlParameter("@clave_materia_revalidacion_normal", SqlDbType.Int, 5))
        sdap.SelectCommand.Parameters.Item("@clave_materia_revalidacion_normal").Value = clave_materia_normal
        ' AddWithValue with a DataTable value infers SqlDbType.Structured, so the dependencies
        ' travel as a table-valued parameter.
        sdap.SelectCommand.Parameters.AddWithValue("@param", dtDependencias)

        sdap.SelectCommand.Parameters.Add(New SqlParameter("@id_InscripcionxConsejoTecnico", SqlDbType.BigInt))
        sdap.SelectCommand.Parameters.Item("@id_InscripcionxConsejoTecnico").Value = id_InscripcionxConsejoTecnico

        sdap.SelectCommand.Parameters.Add(New SqlParameter("@id_logtipo_proceso", SqlDbType.Int, 2))
        ' PROCESO_CALENDARIO.NADA is translated to DBNull, so the procedure receives NULL instead
        ' of that enum's numeric value.
        sdap.SelectCommand.Parameters.Item("@id_logtipo_proceso").Value = If(idTipoProceso <> PROCESO_CALENDARIO.NADA, idTipoProceso, DBNull.Value)

        Try
            sqlconexion.Open()
            sdap.Fill(ds)
            If sdap IsNot Nothing Then
                sdap.Dispose()
                sdap = Nothing
            End If
            sqlconexion.Close()
            ' With six result sets, the status code is the first cell of the fifth table (index
            ' 4); for example, 0 yields the already-pre-registered message and False. A code
            ' outside -4 to 1 matches no branch, so control falls to the cleanup and returns False
            ' without setting error.
            If ds.Tables.Count = 6 Then
                If ds.Tables(4).Rows(0).Item(0) = -1 Then
                    [error] = "Ocurrió un ERROR, al insertar la REVALIDACION, favor de intentarlo nuevamente"
                    Return False
                ElseIf ds.Tables(4).Rows(0).Item(0) = -4 Then
                    [error] = "Ocurrió un ERROR, al insertar la PREINSCRIPCION" & vbNewLine & vbNewLine & "Ya tiene ACREDITADA la Materia"
                    Return False
                ElseIf ds.Tables(4).Rows(0).Item(0) = -3 Then
                    [error] = "Ocurrió un ERROR, al insertar la PREINSCRIPCION"
                    Return False
                ElseIf ds.Tables(4).Rows(0).Item(0) = -2 Then
                    [error] = "Ocurrió un ERROR, no se logró PREINSCRIBIR la Materia"
                    Return False
                ElseIf ds.Tables(4).Rows(0).Item(0) = 0 Then
                    [error] = "Ya existe PRE-INSCRIPCION de la Materia "
                    Return False
                ElseIf ds.Tables(4).Rows(0).Item(0) = 1 Then
                    [error] = "Insertó correctamente la PRE-INSCRIPCION"
                    Return True
                End If
            ElseIf ds.Tables.Count = 3 Then
                ' Exactly three result sets are read as an existing pre-registration.
                [error] = "Ya existe PRE-INSCRIPCION de la Materia "
                Return False
            Else
                'una paso por ser optativa(esta no es), entonces se le negara.
                If ds.Tables(0).Rows(0).Item(0) = -4 Then
                    [error] = "Ya tiene la Materia APROBADA"
                    Return False
                End If
                [error] = "Ocurrió un error al PREINSCRIBIR la materia "
                Return False
            End If
        Catch ex As Exception
            ' Any exception, including a status cell that cannot be compared with an integer, ends
            ' here, and the method then returns False.
            [error] = "Ocurrió un excepción al insertar"
        End Try
        If sdap IsNot Nothing Then
            sdap.Dispose()
            sdap = Nothing
        End If
        If ds IsNot Nothing Then
            ds.Dispose()
            ds = Nothing
        End If
        ' The connection can still be open when the exception came from Fill, because Close in the
        ' Try was never reached.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        Return False
    End Function
#End Region

#Region "Ficha de Admisión"
    ''' <summary>
    ''' Returns the id_tipo_modalidad from the first row for the given cycle and period, or
    ''' MODALIDAD.NO_HAY when there are no rows or an exception occurs.
    ''' </summary>
    Public Function Regresa_ModalidadInscripcion_BD(ByVal cicloEscolarInscripcion As CicloEscolar, ByVal sqlconection As SqlConnection, ByRef [error] As String) As MODALIDAD
        Dim dtbl As DataTable = New DataTable
        Dim sdadp As SqlDataAdapter
        sdadp = New SqlDataAdapter("Regresa_ModalidadInscripcion", sqlconection)
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9))
        sdadp.SelectCommand.Parameters.Item("@ciclo").Value = cicloEscolarInscripcion.Ciclo
        sdadp.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sdadp.SelectCommand.Parameters.Item("@periodo").Value = cicloEscolarInscripcion.Periodo
        sdadp.SelectCommand.CommandTimeout = 20000
        sdadp.SelectCommand.CommandType = CommandType.StoredProcedure
        Try
            sqlconection.Open()
            sdadp.Fill(dtbl)
            sqlconection.Close()
            If dtbl IsNot Nothing AndAlso dtbl.Rows.Count > 0 Then

                If sdadp IsNot Nothing Then
                    sdadp.Dispose()
                    sdadp = Nothing
                End If

                ' The cell is an Object; under Option Strict Off it is converted at runtime to the
                ' MODALIDAD enum type that the method returns.
                Return dtbl.Rows(0).Item("id_tipo_modalidad")
            End If
        Catch ex As Exception
            [error] = "Ocurrió un error al buscar la modalidad"
        End Try
        If dtbl IsNot Nothing Then
            dtbl.Dispose()
            dtbl = Nothing
        End If

        If sdadp IsNot Nothing Then
            sdadp.Dispose()
            sdadp = Nothing
        End If
        If sqlconection.State = ConnectionState.Open Then
            sqlconection.Close()
        End If
        Return MODALIDAD.NO_HAY
    End Function
#End Region

#Region "detalle_inscripcionxconsejotecnico"

    ''' <summary>
    ''' Regresa el número de materias preinscritas, ordinarias y seriales.
    ''' </summary>
    ''' <param name="list_mat_preinscritas">Lista de objetos INSCRIPCIONXCONSEJO.</param>
    ''' <returns>Regresa un valor corto o 0 (Cero) si no hay elementos en la lista recibida como parámetro.</returns>
    Public Function RegresaNumMateriasPreinscritas(ByVal list_mat_preinscritas As ArrayList) As Short
        ' A Nothing list counts as 0; otherwise the Integer Count is narrowed to Short on return.
        If list_mat_preinscritas IsNot Nothing Then
            Return list_mat_preinscritas.Count
        End If
        Return 0
    End Function
#End Region

#Region "InscripcionXConsejo"

    ''' <summary>
    ''' Inserta los elementos de una lista (recibida como parámetro) a una la ilista global.
    ''' </summary>
    ''' <param name="lInscripcionxConsejo">Lista global (Referencia).</param>
    ''' <param name="lInscripcionxConsejoLocal">Lista de origen.</param>
    ''' <remarks></remarks>
    Public Sub Insertar_lInscripcionxConsejoLocal_Insertar_lInscripcionxConsejo(ByRef lInscripcionxConsejo As ArrayList, ByVal lInscripcionxConsejoLocal As ArrayList)
        ' Merges local pre-registration entries into the ByRef global list, creating that list if
        ' it is Nothing so the caller receives it. Each local entry whose subject key matches
        ' global entries updates all of them: they take its id and gain its conditional subjects
        ' other than "0". An unmatched entry is appended as a copy made through CreaObjeto. For
        ' example, global {123} merged with local {123 with conditionals "0","456"} leaves one
        ' entry, 123, with the local id and "456" added.
        If lInscripcionxConsejoLocal IsNot Nothing AndAlso lInscripcionxConsejoLocal.Count > 0 Then
            Dim objInsCon As INSCRIPCIONXCONSEJO
            ' This instance is replaced before use in both branches, so no empty object is ever
            ' added.
            Dim inscripcionXconsejo As INSCRIPCIONXCONSEJO = New INSCRIPCIONXCONSEJO()
            If lInscripcionxConsejo Is Nothing Then
                lInscripcionxConsejo = New ArrayList()
                For index As Short = 0 To lInscripcionxConsejoLocal.Count - 1
                    objInsCon = lInscripcionxConsejoLocal.Item(index)
                    inscripcionXconsejo = New INSCRIPCIONXCONSEJO()
                    inscripcionXconsejo.CreaObjeto(objInsCon)
                    lInscripcionxConsejo.Add(inscripcionXconsejo)
                Next
            Else
                Dim encontrado As Boolean = False
                ' Index variables are Short, which caps the lists this loop can walk at
                ' Short.MaxValue items.
                For index As Short = 0 To lInscripcionxConsejoLocal.Count - 1
                    encontrado = False
                    objInsCon = lInscripcionxConsejoLocal.Item(index)
                    ' The inner loop does not stop at the first match, so duplicate subject keys
                    ' in the global list are all updated.
                    For index2 As Short = 0 To lInscripcionxConsejo.Count - 1
                        If objInsCon.RegresaClaveMateria() = DirectCast(lInscripcionxConsejo.Item(index2), INSCRIPCIONXCONSEJO).RegresaClaveMateria() Then
                            DirectCast(lInscripcionxConsejo.Item(index2), INSCRIPCIONXCONSEJO).AsignaID(objInsCon.Regresa_id_inscripcionxConsejoTecnico())
                            encontrado = True

                            If objInsCon.Regresa_lMateriasCondicionales IsNot Nothing AndAlso objInsCon.Regresa_lMateriasCondicionales().Count > 0 Then
                                For index3 As Short = 0 To objInsCon.Regresa_lMateriasCondicionales.Count - 1
                                    If objInsCon.Regresa_lMateriasCondicionales(index3) <> "0" Then
                                        CType(lInscripcionxConsejo.Item(index2), INSCRIPCIONXCONSEJO).InsertalMateriasCondicionales(objInsCon.Regresa_lMateriasCondicionales(index3))
                                    End If
                                Next
                            End If
                        End If
                    Next
                    ' The copy is appended only when no global entry shared the key, which keeps
                    ' one entry per key for new subjects.
                    If encontrado = False Then
                        inscripcionXconsejo = New INSCRIPCIONXCONSEJO()
                        inscripcionXconsejo.CreaObjeto(objInsCon)
                        lInscripcionxConsejo.Add(inscripcionXconsejo)
                    End If
                Next
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' The double negation reduces to: the groups text contains GPO_SUP_ESC_VIS or GPO_COMP, or it
    ''' contains GPO_COORD_POSG; a Nothing argument throws on Contains.
    ''' </summary>
    Public Function Es_Grupo_Valido_Autorizacion(ByVal str_grupos As String) As Boolean
        If Not (Not str_grupos.Contains(GPO_SUP_ESC_VIS) AndAlso Not str_grupos.Contains(GPO_COMP)) OrElse str_grupos.Contains(GPO_COORD_POSG) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Collects, one per line, the names of subjects whose revalidated key equals clave_materia,
    ''' skipping entries whose own key equals that subject. For example, entries (Clave 10,
    ''' revalidated 20) and (20, 20) with clave_materia 20 yield only subject 10's name, and
    ''' encontro_materia becomes True.
    ''' </summary>
    Public Function Regresa_NombresMateriasRevalidar(ByVal list_mat_revalidadas_encontrada As ArrayList, ByVal clave_materia As String, ByVal list_materias As ArrayList, ByRef encontro_materia As Boolean) As String
        Dim nombresMateria As String = ""
        Dim materiaR As MAT_REV_USADAA
        ' The list must not be Nothing, because Count is read without a guard.
        For index As Short = 0 To list_mat_revalidadas_encontrada.Count - 1
            materiaR = list_mat_revalidadas_encontrada(index)
            If materiaR.CLaveRevalidada() = clave_materia Then
                If materiaR.Clave() <> clave_materia Then
                    nombresMateria &= Busca_Nombre_Materia2(materiaR.Clave(), list_materias) & vbNewLine
                End If
                ' The flag is only ever set to True, never reset, so callers must initialise it to
                ' False before the call.
                encontro_materia = True
            End If
        Next
        Return nombresMateria
    End Function

    ''' <summary>
    ''' A linear search that returns True at the first elective whose study-plan subject key equals
    ''' the given key; a Nothing or empty list returns False.
    ''' </summary>
    Public Function Esta_Materia_Electiva_Complementaria(ByVal list_mat_electivas_opcion As ArrayList, ByVal clave_materia_preinscrita As String) As Boolean
        If list_mat_electivas_opcion IsNot Nothing AndAlso list_mat_electivas_opcion.Count > 0 Then
            Dim matops As MAT_ELECTIVASXOPCION
            For index As Short = 0 To list_mat_electivas_opcion.Count - 1
                matops = list_mat_electivas_opcion(index)
                If clave_materia_preinscrita = matops.RegresaMateriaPlanEstudio() Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

End Class
