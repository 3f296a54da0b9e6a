' Data-access and mail helpers for registering optional and elective subjects, including those
' tied to a technical-council registration. Each database helper runs one stored procedure or
' query on the SqlConnection it is given, opening and closing that connection itself, so the
' connection must be closed when passed in. Lookups return their table or DataSet only when it has
' rows and return Nothing otherwise, or a boolean or enum verdict with a message through a ByRef
' string. RegresaDatosPendientes builds a one-column table and an Int64 id in the shapes that
' Inserta_Materia_Optativa_Electiva_BD takes for @param and @id_InscripcionxConsejoTecnico. The
' two senders mail HTML through SMTP with the CORREO_ENVIO account.
Imports System.Data.SqlClient
Imports System.Net

Imports System.Net.Mail
Imports System.Net.Mime
Partial Public Class ForAll
    ''' <summary>
    ''' Password paired with CORREO_ENVIO in the SMTP credentials of both Envia_CorreoHTML and
    ''' Envia_CorreoHTMLV2.
    ''' </summary>
    Private Const PASS As String = "<SMTP_PASSWORD>"

    ''' <summary>
    ''' Runs RegresaMateriaEquivalencia and returns the filled table only when it has at least one
    ''' row. It returns Nothing for an empty result and for any exception, including Open on a
    ''' connection that is already open, so callers test only for Nothing. The connection is closed
    ''' on every path.
    ''' </summary>
    Private Function RegresaEquivalencia_BD(ByVal claveMateria As String, ByVal claveCarrera As String, ByVal plan As Int16, ByVal sqlconexion As SqlConnection) As DataTable
        Dim dtDatosEquivalencia As New System.Data.DataTable
        Dim sqlcomm As New SqlClient.SqlDataAdapter("RegresaMateriaEquivalencia", sqlconexion)
        ' claveMateria arrives as a string but is bound as Int, so it is converted when Fill
        ' executes. A non-numeric key therefore fails inside the Try and ends as Nothing.
        sqlcomm.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        sqlcomm.SelectCommand.Parameters.Item("@clave_materia").Value = claveMateria
        sqlcomm.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        sqlcomm.SelectCommand.Parameters.Item("@carrera").Value = claveCarrera
        sqlcomm.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        sqlcomm.SelectCommand.Parameters.Item("@plan").Value = plan
        sqlcomm.SelectCommand.CommandType = CommandType.StoredProcedure
        Try
            sqlconexion.Open()
            sqlcomm.Fill(dtDatosEquivalencia)
            sqlcomm.Dispose()
            sqlconexion.Close()
            If (dtDatosEquivalencia IsNot Nothing AndAlso dtDatosEquivalencia.Rows.Count > 0) Then
                Return dtDatosEquivalencia
            Else
                dtDatosEquivalencia = Nothing
            End If
        Catch ex As Exception
            dtDatosEquivalencia = Nothing
        End Try
        ' Reached only after an empty result or an exception. An exception thrown by Fill can
        ' leave the connection open, so it is closed here.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlcomm.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes clave_materia from the first equivalence row only. If the procedure returns several
    ''' rows, the rest are ignored. When the lookup yields Nothing, an empty string stands for "no
    ''' equivalent".
    ''' </summary>
    Public Function RegresaEquivalenciaClave(ByVal claveMateria As String, ByVal claveCarrera As String, ByVal plan As Int16, ByVal sqlconexion As SqlConnection) As String
        Dim dtDatosEquivalencia As DataTable = RegresaEquivalencia_BD(claveMateria, claveCarrera, plan, sqlconexion)
        If dtDatosEquivalencia IsNot Nothing Then
            Return dtDatosEquivalencia.Rows(0).Item("clave_materia")
        Else
            Return ""
        End If

    End Function


    ''' <summary>
    ''' Returns the DataSet from Busca_CalificacionesxClaveUnica3 when its first or its second
    ''' result table has rows. Otherwise it returns Nothing, and any exception is swallowed. plan is
    ''' a string bound as Int, so a non-numeric plan fails and gives Nothing.
    ''' </summary>
    Public Function Busca_CalificacionesxClaveUnica_BD(ByVal clave_unica As String, ByVal sqlconection As SqlConnection, ByVal carrera As String, ByVal plan As String) As DataSet
        Dim sqlcomando As SqlDataAdapter = New SqlDataAdapter("Busca_CalificacionesxClaveUnica3", sqlconection)
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        sqlcomando.SelectCommand.Parameters.Item("@clave_unica").Value = clave_unica
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlcomando.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlcomando.SelectCommand.Parameters.Item("@plan").Value = plan
        sqlcomando.SelectCommand.CommandType = CommandType.StoredProcedure
        Try
            sqlconection.Open()
            ' This executes the procedure once as a non-query. Fill below executes it again, and
            ' only Fill's result sets are kept.
            sqlcomando.SelectCommand.ExecuteNonQuery()
            Dim ds As New DataSet()
            sqlcomando.Fill(ds)
            ' OrElse reads Tables(1) only when Tables(0) is empty. If only one table came back and
            ' it is empty, the index error is caught and the method returns Nothing.
            If ds.Tables(0).Rows.Count > 0 OrElse ds.Tables(1).Rows.Count > 0 Then
                sqlconection.Close()
                sqlcomando.Dispose()
                sqlcomando = Nothing
                Return ds
            End If
        Catch ex As Exception
        End Try
        sqlconection.Close()
        sqlcomando.Dispose()
        sqlcomando = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Decides level-9 eligibility from three single-value result sets: table 0 holds the required
    ''' count and table 1 the count compared against it. For example, required 5 with 6 gives True,
    ''' and required 5 with 4 gives False. An empty table leaves its counter at 0, so an empty table
    ''' 0 makes any existing data set pass. A Nothing data set, a missing table, or a value too
    ''' large for Int16 gives False.
    ''' </summary>
    Public Function ValidaRequisitosNivel9(ByVal str_clave_local As String, ByVal str_carrera_local As String, ByVal str_plan_local As String, ByVal str_ciclo_inscripcion_local As String, ByVal str_periodo_inscripcion_local As String, ByVal generacion As Int16, ByVal nivel As Int16, ByVal sqlconexion As SqlConnection, ByVal obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO) As Boolean
        Dim dsMateria_NIVEL_9 As DataSet = Regresa_Requisitos_Nivel_9_BD(str_clave_local, str_carrera_local, str_plan_local, str_ciclo_inscripcion_local, str_periodo_inscripcion_local, generacion, nivel, sqlconexion)
        Try
            If dsMateria_NIVEL_9 IsNot Nothing Then

                Dim cont_req As Int16 = 0
                Dim cont_pre As Int16 = 0
                Dim cont_ins As Int16 = 0

                If dsMateria_NIVEL_9.Tables(0).Rows.Count > 0 Then
                    cont_req = dsMateria_NIVEL_9.Tables(0).Rows(0).Item(0)
                End If

                If dsMateria_NIVEL_9.Tables(1).Rows.Count > 0 Then
                    cont_pre = dsMateria_NIVEL_9.Tables(1).Rows(0).Item(0)
                End If

                If dsMateria_NIVEL_9.Tables(2).Rows.Count > 0 Then
                    cont_ins = dsMateria_NIVEL_9.Tables(2).Rows(0).Item(0)
                End If

                If cont_pre >= cont_req Then
                    Return True
                Else
                    Return False
                End If

            End If

        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Registers a pre-inscription through Inserta_Materia_Optativa81 and reads the outcome from
    ''' how many result tables come back. It returns True only for status 1 in the six-table shape.
    ''' msgError is set on every shown outcome except an unlisted six-table status, where it keeps
    ''' the caller's value.
    ''' </summary>
    Public Function Inserta_Materia_Optativa_Electiva_BD(ByVal clave_unica As String, ByVal clave_materia_inscribir As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal fecha As String, ByVal rpe_autoriza As String, ByVal tipo_autoriza As TIPO_AUTORIZA, ByVal clave_materia_revalidada As String, ByVal nivel As Int16, ByVal tipo_modalidad As Int16, ByVal tipo_materia As String, ByVal num_oportunidad As Int16, ByVal generacion As Int16, ByVal plan As Int16, ByVal carrera As String, ByVal usuario As String, ByVal id_logaplicacion As Int16, ByVal id_logtramite As Int16, ByVal id_logproceso As Int16, ByVal idTipoProceso As PROCESO_CALENDARIO, ByVal id_tipo_electiva As ELECTIVA_LIBRE, ByVal clave_materia_intermedia As String, ByVal clave_materia_revalidacion_normal As String, ByVal sqlconexion As SqlConnection, ByRef msgError As String, ByVal dtDependencias As DataTable, ByVal id_InscripcionxConsejoTecnico As Int64) As Boolean
        Dim dsValida As New DataSet
        Dim sqlcommand As New SqlClient.SqlDataAdapter("Inserta_Materia_Optativa81", sqlconexion)
        With sqlcommand.SelectCommand
            ' CommandTimeout is in seconds, so the procedure may run for a very long time before
            ' timing out.
            .CommandTimeout = 20000
            .CommandType = CommandType.StoredProcedure
            .Parameters.AddWithValue("@clave_unica", clave_unica)
            .Parameters.AddWithValue("@clave_materiai", clave_materia_inscribir)
            .Parameters.AddWithValue("@ciclo", cicloEscolar.Ciclo)
            .Parameters.AddWithValue("@periodo", cicloEscolar.Periodo)
            ' CDate parses fecha with the current culture. This line is outside the Try, so an
            ' unparsable date throws to the caller instead of setting msgError.
            .Parameters.AddWithValue("@fecha", CDate(fecha))
            .Parameters.AddWithValue("@rpe_autoriza", rpe_autoriza)
            .Parameters.AddWithValue("@tipo_autoriza", CInt(tipo_autoriza))
            .Parameters.AddWithValue("@clave_materiar", clave_materia_revalidada)
            .Parameters.AddWithValue("@nivel", nivel)
            .Parameters.AddWithValue("@tipo_modalidad", tipo_modalidad)
            .Parameters.AddWithValue("@tipomateria", tipo_materia)
            .Parameters.AddWithValue("@oportunidad", num_oportunidad)
            .Parameters.AddWithValue("@generacion", generacion)
            .Parameters.AddWithValue("@plan", plan)
            .Parameters.AddWithValue("@carrera", carrera)
            .Parameters.AddWithValue("@preinscribio", usuario)
            .Parameters.AddWithValue("@errror", "")
            .Parameters.AddWithValue("@id_logaplicacion", id_logaplicacion)
            .Parameters.AddWithValue("@id_logtramite", id_logtramite)
            .Parameters.AddWithValue("@id_logproceso", id_logproceso)
            .Parameters.AddWithValue("@id_tipo_electiva", CInt(id_tipo_electiva))
            ' A blank intermediate key falls back to the key being registered. For example, ""
            ' with clave_materia_inscribir "1234" sends "1234".
            .Parameters.AddWithValue("@clave_materia_intermedia", If(clave_materia_intermedia = "", clave_materia_inscribir, clave_materia_intermedia))
            .Parameters.AddWithValue("@clave_materia_revalidacion_normal", clave_materia_revalidacion_normal)
            ' AddWithValue with a DataTable makes this a table-valued parameter. The table's
            ' single column must match the procedure's table type, as built by RegresaTablaParam.
            .Parameters.AddWithValue("@param", dtDependencias)
            .Parameters.AddWithValue("@id_InscripcionxConsejoTecnico", id_InscripcionxConsejoTecnico)
            ' A process type of 0 is sent as DBNull, and any other enum value is sent as is.
            .Parameters.AddWithValue("@id_logtipo_proceso", If(idTipoProceso <> 0, idTipoProceso, DBNull.Value))
        End With

        ' Any failure opening the connection or filling the data set returns False with the
        ' exception text. Finally still disposes the adapter and data set and closes the
        ' connection on both paths.
        Try
            sqlconexion.Open()
            sqlcommand.Fill(dsValida)
        Catch ex As Exception
            msgError = ex.Message
            Return False
        Finally
            If sqlcommand IsNot Nothing Then
                sqlcommand.Dispose()
            End If
            If dsValida IsNot Nothing Then
                dsValida.Dispose()
            End If
            If sqlconexion.State = ConnectionState.Open Then
                sqlconexion.Close()
            End If
        End Try

        ' In the six-table shape, the first cell of table 4 is the status code. -1, -2 and -3 are
        ' insert failures, 0 means the pre-inscription already exists, and 1 is success.
        If dsValida.Tables.Count = 6 Then
            Select Case dsValida.Tables(4).Rows(0).Item(0)
                Case -1
                    msgError = "Ocurrió un ERROR, al insertar la REVALIDACION, favor de intentarlo nuevamente"
                    Return False
                Case -2
                    msgError = "Ocurrió un ERROR, no se logró PREINSCRIBIR la Materia"
                    Return False
                Case -3
                    msgError = "Ocurrió un ERROR, al insertar la PREINSCRIPCION"
                    Return False
                Case 0
                    msgError = "Ya existe PRE-INSCRIPCION de la Materia..."
                    Return False
                Case 1
                    msgError = "Insertó correctamente la PRE-INSCRIPCION"
                    Return True
            End Select
        ElseIf dsValida.Tables.Count = 3 Then
            msgError = "Ya existe PRE-INSCRIPCION de la Materia..."
            Return False
        ElseIf dsValida.Tables.Count = 1 Then
            ' A single table carries a code in column 0 and detail text in column 1, which is
            ' appended to the message. -4 means the subject is already accredited, -5 a registered
            ' equivalence, and -6 a subject already pre-inscribed. Any other code gives the
            ' generic error.
            Dim retorno As Integer = dsValida.Tables(0).Rows(0).Item(0)
            Dim detalle As String = dsValida.Tables(0).Rows(0).Item(1)
            Select Case retorno
                Case -4
                    msgError = "Ya tiene la materia ACREDITADA" & vbCrLf & vbCrLf & detalle
                Case -5
                    msgError = "Tiene una equivalencia:" & detalle & ", ya registrada." & vbCrLf & vbCrLf & "Es necesario eliminarla para poder inscribir la nueva opción."
                Case -6
                    msgError = "Ya Tiene preinscrita la materia:" & detalle & vbCrLf & vbCrLf & "Es necesario eliminarla para poder inscribir la nueva opción."
                Case Else
                    msgError = "Ocurrió un error al PREINSCRIBIR la materia..."
            End Select
            Return False
        Else
            ' Any other table count (0, 2, 4, 5, 7 or more) gives the generic pre-inscription
            ' error.
            msgError = "Ocurrió un error al PREINSCRIBIR la materia..."
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Checks the pre-inscribed list when cadena is exactly "preinscritas" and the inscribed list
    ''' otherwise. A list whose count reaches LIMITE_MATERIAS_TOTAL fails: with a limit of 7, a list
    ''' of 7 fails. The verdict is read from [error], so the caller must pass an empty string, or
    ''' the result is False even under the limit. obj_casos_2013 changes only when the limit is hit.
    ''' </summary>
    Public Function Valida_LIMITE_MATERIAS(ByVal list_materias_pre As ArrayList, ByRef [error] As String, ByVal cadena As String, ByVal list_matinscritas As ArrayList, ByRef obj_casos_2013 As CASOS_2013) As Boolean
        Dim lista As ArrayList = Nothing
        If cadena = "preinscritas" Then
            lista = list_materias_pre
        Else
            lista = list_matinscritas
        End If
        ' A Nothing list skips the check, so the method passes when [error] came in empty.
        If lista IsNot Nothing Then
            If lista.Count >= LIMITE_MATERIAS_TOTAL Then
                [error] = "Excede el límite de " & CStr(LIMITE_MATERIAS_TOTAL) & " materias " & cadena & " por semestre."
                obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
            End If
        End If
        If [error] = "" Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Reads one promedio row from AlumnosDatosFacultad for the student, career, plan and
    ''' generation through a parameterized text query. It returns the table when a row exists and
    ''' Nothing when none is found or on any error.
    ''' </summary>
    Private Function Regresa_Promedio_TE(ByVal claveUnica As String, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal sqlconexion As SqlConnection) As DataTable
        Dim dt As New System.Data.DataTable
        Dim query As String = "select top 1 promedio from AlumnosDatosFacultad  where clave_unica = @clave_unica and clave_carrera = @carrera and clave_plan_estudios = @plan and generacion = @generacion"
        Dim sqlcomm As New SqlClient.SqlDataAdapter(query, sqlconexion)
        sqlcomm.SelectCommand.CommandType = CommandType.Text
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int))
        sqlcomm.SelectCommand.Parameters.Item("@clave_unica").Value = claveUnica
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.VarChar))
        sqlcomm.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int))
        sqlcomm.SelectCommand.Parameters.Item("@plan").Value = plan
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int))
        sqlcomm.SelectCommand.Parameters.Item("@generacion").Value = generacion
        Try
            sqlconexion.Open()
            sqlcomm.Fill(dt)
            sqlcomm.Dispose()
            sqlconexion.Close()
            If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
                Return dt
            Else
                dt = Nothing
            End If
        Catch ex As Exception
            dt = Nothing
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlcomm.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs Consulta_Materias_Pendientes2 for the student's career, plan, generation, current
    ''' semester, cycle and period. Like the other lookups, it returns Nothing when there are no
    ''' rows or when an error occurs, and the connection ends up closed.
    ''' </summary>
    Private Function Consulta_Materias_Pendientes_BD(ByVal claveUnica As String, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal sqlconexion As SqlConnection, ByVal semestreActual As Int16, ByVal ciclo As String, ByVal periodo As String, ByVal obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO) As DataTable
        Dim dt As New DataTable
        Dim sqlcomm As New SqlClient.SqlDataAdapter("Consulta_Materias_Pendientes2", sqlconexion)
        sqlcomm.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        sqlcomm.SelectCommand.Parameters.Item("@clave").Value = claveUnica
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlcomm.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlcomm.SelectCommand.Parameters.Item("@plan").Value = plan
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlcomm.SelectCommand.Parameters.Item("@generacion").Value = generacion
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@semestre_a", SqlDbType.Int, 2))
        sqlcomm.SelectCommand.Parameters.Item("@semestre_a").Value = semestreActual
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9))
        sqlcomm.SelectCommand.Parameters.Item("@ciclo").Value = ciclo
        sqlcomm.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sqlcomm.SelectCommand.Parameters.Item("@periodo").Value = periodo
        Try
            sqlconexion.Open()
            sqlcomm.Fill(dt)
            sqlcomm.Dispose()
            sqlconexion.Close()
            If (dt IsNot Nothing AndAlso dt.Rows.Count > 0) Then
                Return dt
            Else
                dt = Nothing
            End If
        Catch ex As Exception
            dt = Nothing
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlcomm.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a one-column table named valor1 from the list, skipping "0" and the subject being
    ''' registered. For example, {"0","1234","5678"} with claveMateria "1234" gives a single row,
    ''' "5678". A Nothing or empty list gives the column with no rows.
    ''' </summary>
    Private Function RegresaTablaParam(ByVal lista As ArrayList, ByVal claveMateria As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("valor1", System.Type.GetType("System.String"))
        If lista IsNot Nothing AndAlso lista.Count > 0 Then
            For i As Int16 = 0 To lista.Count - 1
                If lista(i) <> "0" AndAlso lista(i) <> claveMateria Then
                    dt.Rows.Add(New Object() {lista(i)})
                End If
            Next
        Else

        End If
        Return dt
    End Function

    ''' <summary>
    ''' Finds the first INSCRIPCIONXCONSEJO whose subject key equals clave_materia_plan. From it, it
    ''' takes the condition subjects as a parameter table and its council registration id. Later
    ''' matches are ignored, and when nothing matches, idInscripcionxConsejo keeps its incoming
    ''' value.
    ''' </summary>
    Public Sub RegresaDatosPendientes(ByVal lInscripcionxConsejo As ArrayList, ByVal clave_materia_plan As String, ByRef dtPendientes As DataTable, ByRef idInscripcionxConsejo As Int64)
        If lInscripcionxConsejo IsNot Nothing AndAlso lInscripcionxConsejo.Count > 0 Then
            For i As Int16 = 0 To lInscripcionxConsejo.Count - 1
                ' DirectCast throws if any element checked before a match is not an
                ' INSCRIPCIONXCONSEJO.
                If DirectCast(lInscripcionxConsejo(i), INSCRIPCIONXCONSEJO).RegresaClaveMateria() = clave_materia_plan Then
                    dtPendientes = RegresaTablaParam(DirectCast(lInscripcionxConsejo(i), INSCRIPCIONXCONSEJO).Regresa_lMateriasCondicionales(), clave_materia_plan)
                    idInscripcionxConsejo = DirectCast(lInscripcionxConsejo(i), INSCRIPCIONXCONSEJO).Regresa_id_inscripcionxConsejoTecnico()
                    Exit For
                End If
            Next
        End If
        ' Reading Rows requires dtPendientes to already hold a table when no entry matched. An
        ' empty result is swapped for a fresh valor1 table with no rows, so the schema stays the
        ' same.
        If dtPendientes.Rows.Count = 0 Then
            dtPendientes = RegresaTablaParam(Nothing, "0")
        End If
    End Sub

    ''' <summary>
    ''' Asks ValidaEliminarInscripcionxConsejoTecnico whether a council-linked registration can be
    ''' removed. The first cell of the first row is matched against VALIDA_ELIMINA and picks the
    ''' message. The result stays VALIDA_ELIMINA.Error when no rows come back, when the code matches
    ''' no case, or when an exception occurs. Only the exception case writes a message.
    ''' </summary>
    Public Function ValidaEliminarInscripcionxConsejoTecnico_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal sqlconection As SqlConnection, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16, ByRef [error] As String) As VALIDA_ELIMINA
        Dim dataTable As New DataTable
        Dim resultado As VALIDA_ELIMINA = VALIDA_ELIMINA.Error
        Dim sqlcomando As SqlDataAdapter = New SqlDataAdapter("ValidaEliminarInscripcionxConsejoTecnico", sqlconection)
        sqlcomando.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@claveUnica", SqlDbType.Int, 7))
        sqlcomando.SelectCommand.Parameters.Item("@claveUnica").Value = clave_unica
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@claveMateria", SqlDbType.Int, 5))
        sqlcomando.SelectCommand.Parameters.Item("@claveMateria").Value = clave_materia
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.VarChar, 9))
        sqlcomando.SelectCommand.Parameters.Item("@ciclo").Value = cicloEscolar.Ciclo
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sqlcomando.SelectCommand.Parameters.Item("@periodo").Value = cicloEscolar.Periodo
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlcomando.SelectCommand.Parameters.Item("@plan").Value = plan
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlcomando.SelectCommand.Parameters.Item("@carrera").Value = carrera
        sqlcomando.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlcomando.SelectCommand.Parameters.Item("@generacion").Value = generacion
        Try
            sqlconection.Open()
            sqlcomando.Fill(dataTable)
            If (dataTable IsNot Nothing AndAlso dataTable.Rows.Count > 0) Then
                If sqlcomando IsNot Nothing Then
                    sqlcomando.Dispose()
                    sqlcomando = Nothing
                End If
                sqlconection.Close()
                ' With several subjects on the same mail, the nombre of every returned row is
                ' appended, one per line.
                If CInt(dataTable.Rows(0).Item(0)) = VALIDA_ELIMINA.MAS_2_MATERIAS Then
                    [error] = "Tiene varias materias, asignadas al mismo envío de correo." & vbCrLf & vbCrLf & "Las materias son: " & vbCrLf & vbCrLf
                    For i As Int16 = 0 To dataTable.Rows.Count - 1
                        [error] &= dataTable.Rows(i).Item("nombre") & vbCrLf
                    Next
                    resultado = VALIDA_ELIMINA.MAS_2_MATERIAS
                ElseIf CInt(dataTable.Rows(0).Item(0)) = VALIDA_ELIMINA.NO_TIENE_CORREO Then
                    If dataTable IsNot Nothing Then
                        dataTable = Nothing
                    End If
                    [error] = ""
                    resultado = VALIDA_ELIMINA.NO_TIENE_CORREO
                ElseIf CInt(dataTable.Rows(0).Item(0)) = VALIDA_ELIMINA.CORREO_SIN_RESPONDER Then
                    ' The sent or answered timestamp column is concatenated as returned, so its
                    ' text format follows the current culture's conversion.
                    [error] = "Tiene registrado correo ENVIADO: " & dataTable.Rows(0).Item("fechaHoraEnviado") & ". Pero aún no tiene RESPUESTA."
                    resultado = VALIDA_ELIMINA.CORREO_SIN_RESPONDER
                ElseIf CInt(dataTable.Rows(0).Item(0)) = VALIDA_ELIMINA.CORREO_RESPONDIDO Then
                    [error] = "Tiene registrado envío de correo y RESPONDIDO: " & dataTable.Rows(0).Item("fechaHoraRespondido") & "."
                    resultado = VALIDA_ELIMINA.CORREO_RESPONDIDO
                End If
            End If
        Catch ex As Exception
            [error] = "Ocurrió un error al intentar validar."
        End Try
        ' Cleanup runs on every path, so the adapter is disposed even when the early release
        ' inside the Try was skipped.
        If sqlconection.State = ConnectionState.Open Then sqlconection.Close()
        If dataTable IsNot Nothing Then
            dataTable = Nothing
        End If
        If sqlcomando IsNot Nothing Then
            sqlcomando.Dispose()
            sqlcomando = Nothing
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Sends an HTML message from CORREO_ENVIO with high priority, prefixing the subject with
    ''' "correo: ". It returns True and clears [error] on success. On failure it returns False with
    ''' the exception text, and the message is disposed in both cases.
    ''' </summary>
    Public Function Envia_CorreoHTML(ByVal asunto As String, ByVal cuerpo As String, ByRef [error] As String, ByVal correoEnvio As String, ByVal correoEnvio2 As String) As Boolean
        Dim mail As New MailMessage()
        Dim adjuntar As Attachment = Nothing

        Dim Smtp_Server As New SmtpClient
        With Smtp_Server
            .Port = PORT
            .Host = HOST
            .Credentials = New System.Net.NetworkCredential(CORREO_ENVIO, PASS) 'De quién es el correo electrónico
            .EnableSsl = True 'hago que la comunicación se realice de manera segura
        End With

        ' The two branches differ only in the second To address, which is added when correoEnvio2
        ' is not empty. A blank or malformed correoEnvio makes To.Add throw before the Try, so
        ' that error reaches the caller.
        If correoEnvio2 = "" Then
            With mail
                .From = New MailAddress(CORREO_ENVIO)
                .To.Add(correoEnvio)
                .Subject = "correo: " + asunto
                .Body = cuerpo
                .IsBodyHtml = True
                .Priority = MailPriority.High
            End With
        Else
            With mail
                .From = New MailAddress(CORREO_ENVIO)
                .To.Add(correoEnvio)
                .To.Add(correoEnvio2)
                .Subject = "correo: " + asunto
                .Body = cuerpo
                .IsBodyHtml = True
                .Priority = MailPriority.High
            End With
        End If


        Try
            ' Only the Send call is guarded, so a failure anywhere else propagates instead of
            ' being reported through [error].
            Smtp_Server.Send(mail)
        Catch ex As Exception
            If adjuntar IsNot Nothing Then
                adjuntar.Dispose()
                adjuntar = Nothing
            End If

            If mail IsNot Nothing Then
                mail.Dispose()
                mail = Nothing
            End If

            [error] = "Error al enviar correo" + vbCrLf + ex.Message
            Return False
        End Try

        mail.Attachments.Clear()
        If mail.Attachments IsNot Nothing Then mail.Attachments.Dispose()

        If mail IsNot Nothing Then
            mail.Dispose()
            mail = Nothing
        End If
        Smtp_Server = Nothing

        [error] = ""
        Return True
    End Function

    ''' <summary>
    ''' Sends the HTML body as an alternate view, optionally with an embedded image, from
    ''' CORREO_ENVIO under the display name "Notificaciones". Addressing, subject prefix, result and
    ''' [error] handling match Envia_CorreoHTML.
    ''' </summary>
    Public Function Envia_CorreoHTMLV2(ByVal asunto As String, ByVal cuerpo As String, ByRef [error] As String, ByVal correoEnvio As String, ByVal correoEnvio2 As String, ByVal IMAGEN As LinkedResource) As Boolean
        Dim mail As New MailMessage()

        ' The HTML goes in an alternate view with IMAGEN linked to it, and clients render the view. mail.Body stays
        ' empty: "", not Nothing, because Mono's SmtpClient sends a lone view without its linked resources when Body is Nothing.
        Dim av1 As Net.Mail.AlternateView = Net.Mail.AlternateView.CreateAlternateViewFromString(cuerpo, Nothing, MediaTypeNames.Text.Html)
        ' When IMAGEN is Nothing, the view is sent without linked resources.
        If IMAGEN IsNot Nothing Then av1.LinkedResources.Add(IMAGEN)
        mail.AlternateViews.Add(av1)
        mail.Body = ""
        mail.From = New MailAddress(CORREO_ENVIO, "Notificaciones")

        mail.To.Add(correoEnvio)
        ' A second recipient is added only when correoEnvio2 is not empty.
        If correoEnvio2 <> "" Then
            mail.To.Add(correoEnvio2)
        End If
        mail.Subject = "correo: " + asunto
        mail.Priority = MailPriority.High

        ' The client is built per call with HOST, PORT, SSL and the CORREO_ENVIO credentials, so
        ' no SMTP state is shared between sends.
        Dim client As New SmtpClient(HOST)
        client.EnableSsl = True
        client.Port = PORT
        client.Credentials = New NetworkCredential(CORREO_ENVIO, PASS)
        Try
            client.Send(mail)

        Catch ex As Exception
            ' Disposing the message also disposes its alternate views and their linked resources,
            ' so IMAGEN cannot be reused after this call fails.
            If mail IsNot Nothing Then
                mail.Dispose()
                mail = Nothing
            End If
            [error] = "Error al enviar correo" + vbCrLf + ex.Message
            Return False
        End Try
        mail.Attachments.Clear()
        If mail.Attachments IsNot Nothing Then
            mail.Attachments.Dispose()
        End If
        ' IMAGEN is disposed along with the message on success too, so callers need a new
        ' LinkedResource for each send.
        If mail IsNot Nothing Then
            mail.Dispose()
            mail = Nothing
        End If
        [error] = ""
        Return True
    End Function
End Class
