' Runs the preinscription database work for ForAll. Each database method wraps a stored procedure
' in a SqlDataAdapter, fills a DataSet or DataTable on the SqlConnection the caller passes in, and
' turns the first cell of the result into a Boolean, a message or a returned DataSet. Each of
' these methods opens that connection itself and closes it again, so callers must hand it over
' closed. Opening a connection that is already open throws, and most of the methods catch that as
' an ordinary failure. RegresaMateriaRev_DataTables resolves a subject key before an insert, and
' RegresaTablaParam builds the one-column table that the two insert procedures receive as @param.
Imports System.Data.SqlClient
Imports Calcular_Ciclo_Periodo

Partial Public Class ForAll


    ''' <summary>
    ''' First looks in the temporary revalidations, matching in either direction. For a row with
    ''' plan key "123" and revalidated key "456", input "123" returns "456" and input "456" returns
    ''' "123", and rpeAutorizo is taken from that row. Otherwise a free elective whose type appears
    ''' in dtTiposElectivasLibre returns the type's name. Anything else returns "0". esClaveMateria
    ''' is set to False on the elective and not-found paths and is left untouched on a revalidation
    ''' match.
    ''' </summary>
    Function RegresaMateriaRev_DataTables(ByVal dtRevTemporales As DataTable, ByVal dtElectivasLibres As DataTable, _
                                          ByVal claveMateria As String, ByVal dtTiposElectivasLibre As DataTable, _
                                          ByRef esClaveMateria As Boolean, ByRef rpeAutorizo As String, ByVal sqlconexion As SqlConnection) As String
        ' A Nothing or empty table skips this search entirely. The first matching row wins and any
        ' later duplicate is ignored.
        If Not dtRevTemporales Is Nothing AndAlso dtRevTemporales.Rows.Count > 0 Then
            For i As Int16 = 0 To dtRevTemporales.Rows.Count - 1
                ' The plan-key column is checked before the revalidated-key column. A key that
                ' appears in both columns of one row therefore returns the revalidated key.
                If claveMateria = dtRevTemporales.Rows(i).Item("clave_mat_plan") Then
                    rpeAutorizo = CType(dtRevTemporales.Rows(i).Item("rpe_autorizo"), String)
                    Return CType(dtRevTemporales.Rows(i).Item("clave_mat_reval"), String)
                ElseIf claveMateria = dtRevTemporales.Rows(i).Item("clave_mat_reval") Then
                    rpeAutorizo = CType(dtRevTemporales.Rows(i).Item("rpe_autorizo"), String)
                    Return CType(dtRevTemporales.Rows(i).Item("clave_mat_plan"), String)
                End If
            Next
        End If

        ' Reached only when no revalidation matched, so temporary revalidations take precedence
        ' over free electives for the same key.
        If Not dtElectivasLibres Is Nothing AndAlso dtElectivasLibres.Rows.Count > 0 Then
            For i As Int16 = 0 To dtElectivasLibres.Rows.Count - 1
                If claveMateria = dtElectivasLibres.Rows(i).Item("clave_mat_plan") Then
                    ' A plan row counts only if its id_tipo_electiva also appears in the types
                    ' table. The first type that matches ends the whole search.
                    For j As Int16 = 0 To dtTiposElectivasLibre.Rows.Count - 1
                        If dtElectivasLibres.Rows(i).Item("id_tipo_electiva") = dtTiposElectivasLibre.Rows(j).Item("id_tipo_electiva") Then
                            esClaveMateria = False
                            'BUSCAR EL PROFESOR QUE LA AUTORIZO
                            Dim dtProfesores As DataTable = Me.Regresa_Profesores_Autorizan_BD(sqlconexion, "")
                            Try
                                If Not dtProfesores Is Nothing AndAlso dtProfesores.Rows.Count > 0 Then
                                    ' The search starts at today with the time part dropped, so
                                    ' only a professor whose fecha_termino lies after today can be
                                    ' chosen, and the latest such date wins. With rows ending 5
                                    ' days ago, in 20 days and in 15 days, the 20-day row sets
                                    ' rpeAutorizo. If no row ends after today, rpeAutorizo keeps
                                    ' the value it had on entry.
                                    Dim fechaMasReciente As Date = Now.ToShortDateString()
                                    For k As Int16 = 0 To dtProfesores.Rows.Count - 1
                                        ' A DBNull or unparsable fecha_termino throws here, which
                                        ' the Catch turns into the fixed fallback value.
                                        If fechaMasReciente < CType(dtProfesores.Rows(k).Item("fecha_termino"), Date) Then
                                            fechaMasReciente = CType(dtProfesores.Rows(k).Item("fecha_termino"), Date)
                                            rpeAutorizo = dtProfesores.Rows(k).Item("rpe_profesor")
                                        End If
                                    Next
                                Else
                                    ' An empty or Nothing professor table gets the same fixed
                                    ' value that the Catch below assigns.
                                    rpeAutorizo = "6339"
                                End If
                            Catch ex As Exception
                                rpeAutorizo = "6339"
                            End Try
                            ' Returns the elective type's name rather than a subject key. Callers
                            ' tell the two apart through esClaveMateria.
                            Return CType(dtTiposElectivasLibre.Rows(j).Item("nombre"), String)
                        End If
                    Next
                End If
            Next
        End If
        ' Not found: "0" is the sentinel, and esClaveMateria is False.
        esClaveMateria = False
        Return "0"
    End Function

    ''' <summary>
    ''' Runs the insert procedure, which must return two result sets with a code in the first cell
    ''' of each. Only a first code of 0 together with a positive second code returns True. -1 with
    ''' -1 and positive with 0 set a message, and every other outcome returns False with [error]
    ''' left as it was. Exceptions are never rethrown; they only set [error].
    ''' </summary>
    Function Inserta_Datos_AlumnosPreInscripciones_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal cicloEscolar As CicloEscolar, ByVal autorizo As String, ByVal sqlconection As SqlConnection, ByVal fecha As Date _
                                                       , ByVal tipo_modalidad As Int16, ByVal nivel As Int16, ByVal tipo_materia As Int16, ByVal edo_preinscripcion As Int16, ByVal num_oportunidad As Int16, ByVal tipo_modalidad_SS As Char _
                                                       , ByVal generacion As Int16, ByVal plan As Int16, ByVal carrera As String, ByVal preinscribio As String, ByVal id_logaplicacion As Int16, ByVal id_logtramite As Int16 _
                                                        , ByVal id_logproceso As Int16, ByVal idTipoProceso As PROCESO_CALENDARIO _
                                                        , ByVal id_tipo_electiva As Int16 _
                                                        , ByVal clave_materia_revalidacion_normal As String, ByVal dtDependencias As DataTable, ByVal id_InscripcionxConsejoTecnico As Long, ByRef [error] As String, ByVal esElectivaLibre As Boolean) As Boolean
        '*************Aquí se hace la inserción de la preinscripción***********
        Dim dstcompara As New DataSet
        ' The insert procedure is the adapter's SelectCommand, so Fill both performs the insert
        ' and reads back the result codes.
        Dim dapcompara As New SqlDataAdapter("AlumnosPre_Inscripciones_Inserta11", sqlconection)

        ' CommandTimeout is in seconds, so this allows the insert 20000 seconds before failing.
        dapcompara.SelectCommand.CommandTimeout = 20000
        dapcompara.SelectCommand.CommandType = CommandType.StoredProcedure

        With dapcompara.SelectCommand.Parameters
            .AddWithValue("@clave", clave_unica)
            .AddWithValue("@materia", clave_materia)
            .AddWithValue("@ciclo", cicloEscolar.Ciclo)
            .AddWithValue("@periodo", cicloEscolar.Periodo)
            ' For a free elective the person who preinscribed is recorded as the authorizer.
            ' Otherwise autorizo is sent, which may be the rpeAutorizo found by
            ' RegresaMateriaRev_DataTables.
            .AddWithValue("@autorizo", If(esElectivaLibre, preinscribio, autorizo))
            .AddWithValue("@fecha", fecha)
            .AddWithValue("@tipo_modalidad", tipo_modalidad)
            .AddWithValue("@nivel", nivel)
            .AddWithValue("@tipo_materia", tipo_materia)
            .AddWithValue("@edo_preinscripcion", edo_preinscripcion)
            .AddWithValue("@num_oportunidad", num_oportunidad)
            ' When the modality converts to an empty string, "X" is sent instead.
            .AddWithValue("@id_opcion_servicio", IIf(String.IsNullOrEmpty(tipo_modalidad_SS), "X"c, tipo_modalidad_SS))
            .AddWithValue("@generacion", generacion)
            .AddWithValue("@plan", plan)
            .AddWithValue("@carrera", carrera)
            .AddWithValue("@preinscribio", preinscribio)
            ' The parameter name must match the procedure's own spelling. It is sent empty and
            ' never read back.
            .AddWithValue("@errror", "")
            .AddWithValue("@id_logaplicacion", id_logaplicacion)
            .AddWithValue("@id_logtramite", id_logtramite)
            .AddWithValue("@id_logproceso", id_logproceso)
            .AddWithValue("@id_tipo_electiva", id_tipo_electiva)
            .AddWithValue("@clave_materia_revalidacion_normal", clave_materia_revalidacion_normal)
            .AddWithValue("@id_InscripcionxConsejoTecnico", id_InscripcionxConsejoTecnico)
            ' NADA is sent as SQL NULL so that the procedure receives no process type at all.
            .AddWithValue("@id_logtipo_proceso", If(idTipoProceso = ForAll.PROCESO_CALENDARIO.NADA, DBNull.Value, idTipoProceso))
            ' A DataTable passed through AddWithValue becomes a structured (table-valued)
            ' parameter. RegresaTablaParam builds such a table and never leaves it empty.
            .AddWithValue("@param", dtDependencias)
        End With

        ' Everything from opening the connection to reading the codes is inside the Try, so a
        ' failed Open also ends in the Catch.
        Try
            sqlconection.Open()
            dapcompara.Fill(dstcompara)

            If Not dstcompara Is Nothing AndAlso dstcompara.Tables.Count > 0 Then
                ' Both result sets need at least one row before any code is read. Otherwise
                ' execution falls through to return False without a message.
                If dstcompara.Tables(0).Rows.Count > 0 AndAlso dstcompara.Tables(1).Rows.Count > 0 Then
                    If Not dapcompara Is Nothing Then
                        dapcompara.Dispose()
                        dapcompara = Nothing
                    End If
                    ' The connection is closed before the codes are checked. The Close at the end
                    ' repeats this, and closing a closed SqlConnection does nothing.
                    sqlconection.Close()

                    ' With codes 0 and 5 the method returns True. With 3 and 0 it reports the
                    ' duplicate, with -1 and -1 the database error, and with 0 and 0 it returns
                    ' False and sets no message.
                    If CInt(dstcompara.Tables(0).Rows(0).Item(0)) = 0 AndAlso CInt(dstcompara.Tables(1).Rows(0).Item(0)) > 0 Then
                        If Not dstcompara Is Nothing Then
                            dstcompara.Dispose()
                            dstcompara = Nothing
                        End If
                        Return True

                    ElseIf CInt(dstcompara.Tables(0).Rows(0).Item(0)) = -1 AndAlso CInt(dstcompara.Tables(1).Rows(0).Item(0)) = -1 Then
                        [error] = "Ocurrió un error en la BD al registrar la PRE-INSCRIPCION" & vbNewLine & "favor de intentarlo nuevamente"

                    ElseIf CInt(dstcompara.Tables(0).Rows(0).Item(0)) > 0 AndAlso CInt(dstcompara.Tables(1).Rows(0).Item(0)) = 0 Then
                        [error] = "Ya tiene registrada la PRE-INSCRIPCION de la materia"

                    End If
                End If
            End If

        Catch ex As Exception
            ' Only exception text containing "Parametros" gets the specific message. Every other
            ' exception gets the generic one.
            If ex.Message.Contains("Parametros") Then
                [error] = "No fué posible acceder al Parámetro..."
            Else
                [error] = "Ocurrió un excepción al preinscribir..."
            End If
            If Not dstcompara Is Nothing Then
                dstcompara.Dispose()
                dstcompara = Nothing
            End If
        End Try

        ' Success returns earlier, so this cleanup runs on every failure path, both caught and
        ' uncaught codes.
        If Not dstcompara Is Nothing Then
            dstcompara.Dispose()
            dstcompara = Nothing
        End If

        If Not dapcompara Is Nothing Then
            dapcompara.Dispose()
            dapcompara = Nothing
        End If

        sqlconection.Close()
        ' Every path except the one success branch ends here.
        Return False
    End Function

    ''' <summary>
    ''' Inserción a base de datos de la revalidación, para materias que el alumno no aproba una revalidación normal de la materia
    ''' </summary>
    ''' <param name="clave_unica">Clave única</param>
    ''' <param name="ciclo">Ciclo</param>
    ''' <param name="periodo">Periodo</param>
    ''' <param name="autorizo">El RPE que autoriza la revalidación</param>
    ''' <param name="sqlconection">Conexión</param>
    ''' <param name="fecha">Fecha del registro</param>
    ''' <param name="nivel">Nivel del examen</param>
    ''' <param name="tipo_materia">Obligatoria / Complementaria / No Aplica</param>
    ''' <param name="edo_preinscripcion">Estado en el que se registra la preinscripcion/Revalidación</param>
    ''' <param name="num_oportunidad">Número de oportunidad</param>
    ''' <param name="tipo_modalidad_SS">(Servicio Social) Modalidad</param>
    ''' <param name="generacion">Generación del alumno</param>
    ''' <param name="plan">Plan de estudio en el que se hace la revalidacion</param>
    ''' <param name="carrera">La carrera en el que se hace la revalidación</param>
    ''' <param name="preinscribio">Quien registro la preinscripción</param>
    ''' <param name="id_logaplicacion">Paramétro preinscripciones</param>
    ''' <param name="id_logtramite">Revalidación de Materias 4</param>
    ''' <param name="id_logproceso">Proceso de la revalidación (Casos: 1 y 2)</param>
    ''' <param name="id_tipo_electiva">Tipo de electiva, utilizada solo cuando es electiva o electiva libre</param>
    ''' <param name="error">Nombre del error que acontece en la inserción</param>
    ''' <param name="rpe_autoriza">RPE que autoriza la revalidación</param>
    ''' <param name="clave_materia_plan">Clave materia plan</param>
    ''' <param name="clave_materia_revalidada">Clave de la materia revalidada</param>
    Function Inserta_RevalidacionT_Preinscripcion_BD(ByVal clave_unica As String, ByVal ciclo As String, ByVal periodo As String,
                                                     ByVal autorizo As String, ByVal sqlconection As SqlConnection, ByVal fecha As Date _
                                                       , ByVal tipo_modalidad As Int16, ByVal nivel As Int16, ByVal tipo_materia As Int16, ByVal edo_preinscripcion As Int16, ByVal num_oportunidad As Int16, ByVal tipo_modalidad_SS As Char _
                                                       , ByVal generacion As Int16, ByVal plan As Int16, ByVal carrera As String, ByVal preinscribio As String, ByVal id_logaplicacion As Int16, ByVal id_logtramite As Int16 _
                                                        , ByVal id_logproceso As Int16, ByVal idTipoProceso As PROCESO_CALENDARIO _
                                                        , ByVal id_tipo_electiva As Int16 _
                                                        , ByVal dtDependencias As DataTable, ByVal id_InscripcionxConsejoTecnico As Long, ByRef [error] As String, _
                                                         ByVal rpe_autoriza As String, ByVal clave_materia_plan As String, ByVal clave_materia_revalidada As String) As Boolean
        '*************Aquí se hace la inserción de la preinscripción***********
        Dim dstcompara As New DataTable
        ' Inserts a revalidation together with its preinscription through one procedure that
        ' returns a single code. 1 means success, -1 through -5 map to specific messages, and any
        ' other value gets a generic one.
        Dim dapcompara As New SqlDataAdapter("Inserta_RevalidacionT_Preinscripcion", sqlconection)

        dapcompara.SelectCommand.CommandType = CommandType.StoredProcedure

        With dapcompara.SelectCommand.Parameters
            .AddWithValue("@clave_unica", clave_unica)
            .AddWithValue("@clave_materiap", clave_materia_plan)
            .AddWithValue("@ciclo", ciclo)
            .AddWithValue("@periodo", periodo)
            .AddWithValue("@fecha", fecha)
            ' An empty rpe_autoriza is sent as 0.
            .AddWithValue("@rpe_autoriza", If(rpe_autoriza = "", 0, rpe_autoriza)) 'PROFESOR QUE AUTORIZO
            .AddWithValue("@tipo_autoriza", 1) 'SIEMPRE ES 1 (tabla: tipo_autorizadores) PORQUE UN PROFESOR FUE QUIEN LA AUTORIZO
            .AddWithValue("@clave_materiar", clave_materia_revalidada) 'AQUÍ VAN LAS REVALIDACIONES TEMPORALES DE REVALIDACION
            .AddWithValue("@generacion", generacion)
            .AddWithValue("@plan", plan)
            .AddWithValue("@carrera", carrera)
            ' @autorizo and @rpe_autoriza are separate parameters, and this method sends autorizo
            ' unchanged, unlike the preinscription insert, which swaps in preinscribio for free
            ' electives.
            .AddWithValue("@autorizo", autorizo)
            .AddWithValue("@tipo_modalidad", tipo_modalidad)
            .AddWithValue("@nivel", nivel)
            .AddWithValue("@tipo_materia", tipo_materia)
            .AddWithValue("@edo_preinscripcion", edo_preinscripcion)
            .AddWithValue("@num_oportunidad", num_oportunidad)
            ' Same empty-modality default of "X" as the preinscription insert.
            .AddWithValue("@id_opcion_servicio", IIf(String.IsNullOrEmpty(tipo_modalidad_SS), "X"c, tipo_modalidad_SS))
            .AddWithValue("@preinscribio", preinscribio)
            .AddWithValue("@errror", "")
            .AddWithValue("@id_logaplicacion", id_logaplicacion)
            .AddWithValue("@id_logtramite", id_logtramite)
            .AddWithValue("@id_logproceso", id_logproceso)
            .AddWithValue("@id_tipo_electiva", id_tipo_electiva)
            .AddWithValue("@id_InscripcionxConsejoTecnico", id_InscripcionxConsejoTecnico)
            ' NADA is sent as SQL NULL here too.
            .AddWithValue("@id_logtipo_proceso", If(idTipoProceso = ForAll.PROCESO_CALENDARIO.NADA, DBNull.Value, idTipoProceso))
            .AddWithValue("@param", dtDependencias)
        End With

        Try
            sqlconection.Open()
            ' Filling a DataTable keeps only the first result set, which must carry the code in
            ' its first cell.
            dapcompara.Fill(dstcompara)

            ' An empty result skips the code checks and returns False with [error] unchanged.
            If Not dstcompara Is Nothing AndAlso dstcompara.Rows.Count > 0 Then
                If Not dapcompara Is Nothing Then
                    dapcompara.Dispose()
                    dapcompara = Nothing
                End If
                sqlconection.Close()

                ' Only a code of 1 returns True. A code of -4, for example, sets the duplicate
                ' message and falls through to return False.
                If CInt(dstcompara.Rows(0).Item(0)) = 1 Then
                    If Not dstcompara Is Nothing Then dstcompara = Nothing
                    Return True
                ElseIf CInt(dstcompara.Rows(0).Item(0)) = -1 Then
                    [error] = "Ocurrió un excepción al PREINSCRIBIR la materia"
                ElseIf CInt(dstcompara.Rows(0).Item(0)) = -2 Then
                    [error] = "No fué posible registrar la revalidación de la materia"
                ElseIf CInt(dstcompara.Rows(0).Item(0)) = -3 Then
                    [error] = "No fué posible insertar la revalidación de la materia"
                ElseIf CInt(dstcompara.Rows(0).Item(0)) = -4 Then
                    [error] = "Ya tiene registrada la PRE-INSCRIPCION de la materia" & vbNewLine & "no es posible registrarla nuevamente"
                ElseIf CInt(dstcompara.Rows(0).Item(0)) = -5 Then
                    [error] = "No se logró la PRE-INSCRIPCION de la materia."
                Else
                    [error] = "Error al preinscribir la materia."
                End If
            End If

        Catch ex As Exception
            ' Unlike the preinscription insert, the raw exception message goes back to the caller.
            [error] = ex.Message
        End Try

        ' The DataTable is only released here and never disposed; the adapter is disposed below.
        If Not dstcompara Is Nothing Then
            dstcompara = Nothing
        End If

        If Not dapcompara Is Nothing Then
            dapcompara.Dispose()
            dapcompara = Nothing
        End If

        sqlconection.Close()
        Return False
    End Function

    Function RegresaTablaParam(ByVal lista As ArrayList) As DataTable
        '--------Array para parametros_recibe del alta----------
        Dim tblParam As New DataTable
        ' The column is typed as String, so every list item is stored as text.
        tblParam.Columns.Add("valor1", Type.GetType("System.String"))

        If Not lista Is Nothing AndAlso lista.Count > 0 Then
            For i As Int16 = 0 To lista.Count - 1
                If lista(i) <> "0" Then
                    tblParam.Rows.Add(lista(i))
                End If
            Next
        End If

        If tblParam.Rows.Count = 0 Then
            tblParam.Rows.Add("0")
        End If
        Return tblParam
    End Function


    ''' <summary>
    ''' Returns the DataSet only when the first table has rows and its first cell is not -2. An
    ''' empty table, a -2 code or any exception returns Nothing; an exception also sets errore.
    ''' </summary>
    Private Function Consulta_Datos_Numero_Oportunidad_BD(ByVal str_clave_unica As String, ByVal clave_materia As String, ByRef errore As Boolean, ByVal carrera As String, ByVal plan As Int16 _
                                                          , ByVal generacion As Int16, ByVal sqlconexion As SqlConnection) As DataSet
        'Valida el número de oportunidades que tiene cada materia
        Dim dapcaldat As New SqlDataAdapter("Regresa_Datos_Valida_Numero_OportunidadxMateria2", sqlconexion)
        Dim dstcalcular_1 As New DataSet

        dapcaldat.SelectCommand.CommandType = CommandType.StoredProcedure

        ' Typed as Int but assigned a String. The conversion happens when the command runs, so a
        ' non-numeric key fails at Fill and lands in the Catch with errore True.
        dapcaldat.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        dapcaldat.SelectCommand.Parameters("@clave_unica").Value = str_clave_unica
        dapcaldat.SelectCommand.Parameters.Add(New SqlParameter("@cve_materia", SqlDbType.Int, 5))
        dapcaldat.SelectCommand.Parameters("@cve_materia").Value = clave_materia
        ' These parameter sizes do not limit Int values. For the Char parameter, the size fixes
        ' the length sent for @carrera.
        dapcaldat.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        dapcaldat.SelectCommand.Parameters("@carrera").Value = carrera
        dapcaldat.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        dapcaldat.SelectCommand.Parameters("@plan").Value = plan
        dapcaldat.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        dapcaldat.SelectCommand.Parameters("@generacion").Value = generacion

        Try
            sqlconexion.Open()
            ' The adapter is disposed right after Fill. The second Dispose at the end has no
            ' further effect.
            dapcaldat.Fill(dstcalcular_1)
            dapcaldat.Dispose()
            sqlconexion.Close()

            If dstcalcular_1.Tables(0).Rows.Count > 0 AndAlso dstcalcular_1.Tables(0).Rows(0).Item(0) <> -2 Then
                errore = False
                Return dstcalcular_1
            End If
            ' Setting errore to False lets a caller tell "no usable data" (Nothing with errore
            ' False) apart from a failure (Nothing with errore True).
            errore = False
            dstcalcular_1 = Nothing
        Catch ex As Exception
            errore = True
            dstcalcular_1 = Nothing
        End Try
        ' This guard closes the connection when an exception was thrown after Open but before the
        ' Close inside the Try.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dapcaldat.Dispose()
        Return dstcalcular_1
    End Function

    ''' <summary>
    ''' Returns the filled DataSet even when its tables are empty. Only a SqlException replaces it
    ''' with Nothing. Any other exception, such as opening a connection that is already open,
    ''' propagates to the caller. plan arrives as a String and is converted for the Int parameter
    ''' when the command runs.
    ''' </summary>
    Function Consulta_MateriasxKardexCarreraxPlan_BD(ByVal str_clave_unica As String, ByVal sqlconection As SqlConnection, _
                                                          ByVal carrera As String, ByVal plan As String, ByVal generacion As Int16) As DataSet
        Dim dstcalifica1 As New DataSet
        Dim dapcalifica As New SqlDataAdapter("Consulta_MateriasxKardexcarreraxplan2", sqlconection)

        dapcalifica.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        dapcalifica.SelectCommand.Parameters("@clave_unica").Value = str_clave_unica
        dapcalifica.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.VarChar, 3))
        dapcalifica.SelectCommand.Parameters("@carrera").Value = carrera
        dapcalifica.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        dapcalifica.SelectCommand.Parameters("@plan").Value = plan
        dapcalifica.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        dapcalifica.SelectCommand.Parameters("@generacion").Value = generacion

        dapcalifica.SelectCommand.CommandTimeout = 20000
        ' The command type only needs to be set before Fill, so setting it after the parameters
        ' works the same.
        dapcalifica.SelectCommand.CommandType = CommandType.StoredProcedure

        Try
            sqlconection.Open()
            dapcalifica.Fill(dstcalifica1)
            dapcalifica.Dispose()
            sqlconection.Close()

        Catch ex As SqlException
            dstcalifica1 = Nothing
        End Try

        ' On success these repeat the Dispose and Close from the Try.
        dapcalifica.Dispose()
        sqlconection.Close()
        Return dstcalifica1
    End Function

    ''' <summary>
    ''' Returns the DataSet only when its first table has rows. An empty result returns Nothing with
    ''' [error] unchanged, while a SqlException returns Nothing with the full exception text in
    ''' [error]. Callers can use [error] to tell the two apart.
    ''' </summary>
    Function Consulta_PlanEstudiosxCarreraxPlanxClaveAlumno_BD(ByVal str_clave_unica As String, ByVal sqlconection As SqlConnection, _
                                                               ByVal carrera_new As String, ByVal plan_new As Int16, ByVal generacion As Int16, ByRef [error] As String) As DataSet
        Dim dstcalifica2 As New DataSet
        Dim dapcalifica2 As New SqlDataAdapter("PlanEstudiosxCarreraxClaveAlumno4", sqlconection)
        dapcalifica2.SelectCommand.CommandTimeout = 20000

        dapcalifica2.SelectCommand.CommandType = CommandType.StoredProcedure

        dapcalifica2.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        dapcalifica2.SelectCommand.Parameters("@clave").Value = str_clave_unica
        dapcalifica2.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.VarChar, 3))
        dapcalifica2.SelectCommand.Parameters("@carrera").Value = carrera_new
        dapcalifica2.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        dapcalifica2.SelectCommand.Parameters("@plan").Value = plan_new
        dapcalifica2.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        dapcalifica2.SelectCommand.Parameters("@generacion").Value = generacion

        Try
            sqlconection.Open()

            dapcalifica2.Fill(dstcalifica2)
            dapcalifica2.Dispose()
            sqlconection.Close()
            ' Only the first table's row count decides the result. Other tables are returned as
            ' they came.
            If dstcalifica2.Tables(0).Rows.Count > 0 Then
                Return dstcalifica2
            Else
                dstcalifica2 = Nothing
            End If
        Catch ex As SqlException
            [error] = ex.ToString
            dstcalifica2 = Nothing
        End Try

        dapcalifica2.Dispose()
        sqlconection.Close()
        Return dstcalifica2
    End Function

    ''' <summary>
    ''' Sends a student to the waiting list through a procedure that returns one code. Codes 1 and 0
    ''' both return True, and -1 returns False without setting hubo_error. An exception or any other
    ''' code, including an empty result, reaches the end, which sets hubo_error to True and returns
    ''' False.
    ''' </summary>
    Function Inserta_ListaEspera_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal cicloEscolar As CicloEscolar, ByRef hubo_error As Boolean,
                                    ByVal obj_evita_inscribir As ForAll.EVITA_INSCRIBIR, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16,
                                    ByVal sqlconexion As SqlConnection, ByVal claveGrupo As String) As Boolean
        ' The DataSet is created only inside the Try, after the connection opens.
        Dim dap_lista_espera As New SqlDataAdapter("Inserta_ListaEspera4", sqlconexion)
        Dim dst_lista_espera As DataSet = Nothing

        dap_lista_espera.SelectCommand.CommandType = CommandType.StoredProcedure
        dap_lista_espera.SelectCommand.CommandTimeout = 20000

        dap_lista_espera.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7).Value = clave_unica
        dap_lista_espera.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5).Value = clave_materia
        dap_lista_espera.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9).Value = cicloEscolar.Ciclo
        dap_lista_espera.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2).Value = cicloEscolar.Periodo
        ' The enum value is sent as its underlying integer.
        dap_lista_espera.SelectCommand.Parameters.Add("@problema_inscribir", SqlDbType.Int, 1).Value = obj_evita_inscribir
        dap_lista_espera.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4).Value = plan ' el plan en el que el alumno esta estudiando
        dap_lista_espera.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3).Value = carrera
        dap_lista_espera.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4).Value = generacion ' la generacion del alumno
        ' The group key goes as Char(3), so the database side pads shorter keys with blanks.
        dap_lista_espera.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3).Value = claveGrupo

        Try
            sqlconexion.Open()
            dst_lista_espera = New DataSet()
            dap_lista_espera.Fill(dst_lista_espera)
            dap_lista_espera.Dispose()
            sqlconexion.Close()

            If dst_lista_espera IsNot Nothing Then
                If dst_lista_espera.Tables(0).Rows.Count > 0 Then
                    ' Callers cannot tell code 1 from code 0, since both give True.
                    If dst_lista_espera.Tables(0).Rows(0).Item(0) = 1 Then
                        Return True
                    ElseIf dst_lista_espera.Tables(0).Rows(0).Item(0) = 0 Then
                        Return True
                    ElseIf dst_lista_espera.Tables(0).Rows(0).Item(0) = -1 Then
                        Return False
                    End If
                End If
            ElseIf dst_lista_espera.Tables(0).Rows.Count = 0 Then
                Return False
            End If
        Catch ex As Exception
            ' An exception sets the flag and continues to the shared cleanup below instead of
            ' being rethrown.
            hubo_error = True
        End Try

        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dap_lista_espera.Dispose()
        sqlconexion.Close()
        ' Every path that reaches this point reports an error, whether it came from an exception,
        ' an empty result or an unexpected code.
        hubo_error = True
        Return False
    End Function


    ''' <summary>
    ''' Returns "" when the procedure's first cell is 1, meaning all English levels are approved.
    ''' Code 0 returns the not-yet-approved message, and -1 or an exception returns the exception
    ''' message. An empty result or any other code leaves the message empty, so the caller sees the
    ''' same "" as success.
    ''' </summary>
    Function Valida_Niveles_Ingles_Completos_BD(ByVal clave_unica As String, ByVal clave_carrera As String, ByVal sqlconexion As SqlConnection, ByVal plan As Int16, ByVal generacion As Int16) As String
        Dim dap_valida_niveles_completos_ingles As New SqlDataAdapter("Valida_Niveles_Ingles_Completos", sqlconexion)
        Dim dst_valida_niveles_completos_ingles As DataTable = Nothing
        Dim msgValidaNivelIngles As String = ""
        ' The timeout is 200000 seconds, ten times the other procedures in this class.
        dap_valida_niveles_completos_ingles.SelectCommand.CommandTimeout = 200000
        dap_valida_niveles_completos_ingles.SelectCommand.CommandType = CommandType.StoredProcedure

        dap_valida_niveles_completos_ingles.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        dap_valida_niveles_completos_ingles.SelectCommand.Parameters("@clave_unica").Value = clave_unica

        dap_valida_niveles_completos_ingles.SelectCommand.Parameters.Add("@clave_carrera", SqlDbType.Char, 3)
        dap_valida_niveles_completos_ingles.SelectCommand.Parameters("@clave_carrera").Value = clave_carrera

        dap_valida_niveles_completos_ingles.SelectCommand.Parameters.Add("@clave_plan_estudios", SqlDbType.Int, 4)
        dap_valida_niveles_completos_ingles.SelectCommand.Parameters("@clave_plan_estudios").Value = plan

        dap_valida_niveles_completos_ingles.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        dap_valida_niveles_completos_ingles.SelectCommand.Parameters("@generacion").Value = generacion

        Try
            sqlconexion.Open()
            dst_valida_niveles_completos_ingles = New DataTable()
            dap_valida_niveles_completos_ingles.Fill(dst_valida_niveles_completos_ingles)
            dap_valida_niveles_completos_ingles.Dispose()
            sqlconexion.Close()

            If dst_valida_niveles_completos_ingles IsNot Nothing Then
                If dst_valida_niveles_completos_ingles.Rows.Count > 0 Then
                    ' The success path disposes the table and returns at once, so the cleanup
                    ' below runs only for the message paths.
                    If dst_valida_niveles_completos_ingles.Rows(0).Item(0) = 1 Then
                        If dst_valida_niveles_completos_ingles IsNot Nothing Then
                            dst_valida_niveles_completos_ingles.Dispose()
                            dst_valida_niveles_completos_ingles = Nothing
                        End If
                        Return ""
                    ElseIf dst_valida_niveles_completos_ingles.Rows(0).Item(0) = 0 Then
                        msgValidaNivelIngles = "Aún no tienes aprobados todos los niveles de inglés."
                    ElseIf dst_valida_niveles_completos_ingles.Rows(0).Item(0) = -1 Then
                        msgValidaNivelIngles = "Ocurrió una excepción, al validar los niveles de inglés"
                    End If
                End If
            Else
                msgValidaNivelIngles = "Ocurrió una excepción, al validar los niveles de inglés"
            End If
        Catch ex As Exception
            msgValidaNivelIngles = "Ocurrió una excepción, al validar los niveles de inglés"
        End Try

        ' This guard closes the connection if an exception was thrown after Open.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        dap_valida_niveles_completos_ingles.Dispose()

        ' The table is disposed on every non-success path before the message is returned.
        If dst_valida_niveles_completos_ingles IsNot Nothing Then
            dst_valida_niveles_completos_ingles.Dispose()
            dst_valida_niveles_completos_ingles = Nothing
        End If

        Return msgValidaNivelIngles
    End Function


End Class
