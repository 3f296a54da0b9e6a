' Members of the partial class ForAll that check enrollment limits and elective eligibility by
' calling SQL Server stored procedures. For Contaduria, Validar_Caso_Inscripcion_CONTADURIA calls
' Valida_Requistos_Especiales_Inscripcion_Contaduria, which loads a multi-table DataSet through
' Consulta_Datos_Inscripcion_Contaduria_BD, picks a limit of 5 or 6, and hands it to
' Caso_Contaduria. Every database method wraps the caller's SqlConnection in its own
' SqlDataAdapter, opens it, fills, and closes it again, so the connection must arrive closed or
' Open fails. Results come back through ByRef parameters plus a return value, and problems are
' reported as Spanish message strings instead of exceptions.
Imports System.Data.SqlClient


Partial Public Class ForAll

#Region "Requisitos Especiales para Inscribir QFB_InscripcionVB"


#Region "Contaduria"
    ''' <summary>
    ''' Returns "" when the student may enroll in clave_materia, or else a message. errore is only
    ''' ever set by the database call and never cleared, so callers must pass it in empty; a
    ''' non-empty errore on entry is returned unchanged. When tables 2 or 3 have no rows, no rule is
    ''' applied and the result is "".
    ''' </summary>
    Public Function Valida_Requistos_Especiales_Inscripcion_Contaduria(ByVal clave_unica As String, ByVal ciclo_inscribir As String, ByVal periodo_inscribir As String, ByVal clave_carrera As String, ByVal sqlconexion As SqlConnection, ByRef errore As String, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal clave_materia As String, ByVal DT_Ingles As DataTable) As String


        ' DS is Nothing only when the query failed, and in that case errore has already been set.
        Dim DS As DataSet = Consulta_Datos_Inscripcion_Contaduria_BD(clave_unica, ciclo_inscribir, periodo_inscribir, clave_carrera, sqlconexion, errore, carrera, plan, generacion)
        If errore = "" Then
            If Not DS Is Nothing Then
                If Not DS.Tables(2) Is Nothing AndAlso DS.Tables(2).Rows.Count > 0 AndAlso Not DS.Tables(3) Is Nothing AndAlso DS.Tables(3).Rows.Count > 0 Then



                    ' The limit becomes 6 only when table 2's first cell is the character "R" and
                    ' table 3's first cell is at least 8. For example, "R" with 8.5 gives 6, while
                    ' "R" with 7.9 or any other character gives 5.
                    If DS.Tables(2).Rows(0)(0) = "R"c AndAlso CDbl(DS.Tables(3).Rows(0)(0)) >= 8 Then

                        Return Caso_Contaduria(DS, clave_materia, 6, DT_Ingles)
                    Else
                        Return Caso_Contaduria(DS, clave_materia, 5, DT_Ingles)
                    End If

                End If

            End If

        Else
            Return errore
        End If


        ' Reached when tables 2 or 3 are empty, and the empty string means enrollment is allowed.
        Return ""
    End Function

    ''' <summary>
    ''' Compares the first cell of table 0 (a) with num_materias and the first cell of table 1 (b)
    ''' with zero, and treats English subjects separately through Valida_Clave_Ingles. With
    ''' num_materias 5: a=3, b=0 allows anything; a=5, b=0 allows only English; a=4, b=1 allows
    ''' anything but English; a=6, b=1 rejects everything. The branches are tested in order, so a=5
    ''' with b&lt;&gt;0 is caught by the third branch and not by the final Else.
    ''' </summary>
    Public Function Caso_Contaduria(ByVal DS As DataSet, ByVal clave_materia As String, ByVal num_materias As Int16, ByVal DT_Ingles As DataTable) As String

        If Not DS.Tables(0) Is Nothing AndAlso DS.Tables(0).Rows.Count > 0 AndAlso Not DS.Tables(1) Is Nothing AndAlso DS.Tables(1).Rows.Count > 0 Then
            ' The cells are compared through late binding, so the database must return numeric
            ' values here.
            If DS.Tables(0).Rows(0)(0) < num_materias AndAlso DS.Tables(1).Rows(0)(0) = 0 Then

                Return ""
            ElseIf DS.Tables(0).Rows(0)(0) >= num_materias AndAlso DS.Tables(1).Rows(0)(0) = 0 Then


                If Valida_Clave_Ingles(clave_materia, DT_Ingles) = True Then
                    Return ""
                Else
                    Return "Solamente puedes inscribir " + num_materias.ToString + " materias y el inglés."
                End If

            ElseIf DS.Tables(0).Rows(0)(0) <= num_materias AndAlso DS.Tables(1).Rows(0)(0) <> 0 Then

                If Valida_Clave_Ingles(clave_materia, DT_Ingles) = True Then
                    Return "Solamente puedes inscribir " + num_materias.ToString + " materias y el inglés."
                Else
                    Return ""
                End If

            Else
                Return "Solamente puedes inscribir " + num_materias.ToString + " materias y el inglés."
            End If

        Else
            ' If tables 0 or 1 have no rows, the result is a non-empty message, which callers
            ' treat as a rejection. This differs from the "" returned when tables 2 or 3 are
            ' empty.
            Return "no hay datos para validar requisitos de inscripción"
        End If

    End Function

    ''' <summary>
    ''' Runs the stored procedure Consulta_Datos_Inscripcion_Contaduria and returns its DataSet when
    ''' at least one table came back. On any other outcome it sets errore to a retry message and
    ''' returns Nothing. Callers index tables 0 to 3.
    ''' </summary>
    Public Function Consulta_Datos_Inscripcion_Contaduria_BD(ByVal clave_unica As String, ByVal ciclo_inscribir As String, ByVal periodo_inscribir As String, ByVal clave_carrera As String, ByVal sqlconexion As SqlConnection, ByRef errore As String, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16) As DataSet
        Dim sqladaptador As New SqlDataAdapter("Consulta_Datos_Inscripcion_Contaduria", sqlconexion)
        Dim Ds As DataSet = Nothing
        ' CommandTimeout is measured in seconds, so 200000 allows about 55 hours before the query
        ' is abandoned.
        sqladaptador.SelectCommand.CommandTimeout = 200000
        sqladaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        ' clave_unica is a String but goes into an Int parameter. It is converted when Fill runs,
        ' and a non-numeric value throws inside the Try, which ends in the errore path.
        sqladaptador.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        sqladaptador.SelectCommand.Parameters("@clave_unica").Value = clave_unica
        sqladaptador.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        sqladaptador.SelectCommand.Parameters("@ciclo").Value = ciclo_inscribir
        sqladaptador.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        sqladaptador.SelectCommand.Parameters("@periodo").Value = periodo_inscribir
        sqladaptador.SelectCommand.Parameters.Add("@CLAVE_carrera", SqlDbType.Char, 3)
        sqladaptador.SelectCommand.Parameters("@CLAVE_carrera").Value = clave_carrera
        sqladaptador.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        sqladaptador.SelectCommand.Parameters("@plan").Value = plan
        sqladaptador.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        sqladaptador.SelectCommand.Parameters("@generacion").Value = generacion
        Try
            sqlconexion.Open()
            Ds = New DataSet
            sqladaptador.Fill(Ds)
            ' The success path returns at the next check without reaching the cleanup at the end,
            ' so the adapter and the connection are released here first.
            sqladaptador.Dispose()
            sqlconexion.Close()
            If Not Ds Is Nothing AndAlso Ds.Tables.Count > 0 Then
                Return Ds
            Else
                errore = "Ocurrió un error al validar requisitos de inscripcion, favor de volver a intentarlo."
            End If
        Catch ex As Exception
            errore = "Ocurrió un error al validar requisitos de inscripcion, favor de volver a intentarlo."
        End Try
        ' Runs after a failure. A failed Fill can leave the connection open, so it is closed here
        ' before returning Nothing.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqladaptador.Dispose()
        Return Nothing
    End Function

    ''' <summary>
    ''' Collapses the outcome into a Boolean. True means no database error and no rule message. On
    ''' False, [error] holds either the database error or the rule message.
    ''' </summary>
    Public Function Validar_Caso_Inscripcion_CONTADURIA(ByVal clave_unica As String, ByVal ciclo_inscribir As String, ByVal periodo_inscribir As String, ByVal clave_carrera As String, ByVal sqlconexion As SqlConnection, ByRef [error] As String, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal clave_materia As String, ByVal DT_Ingles As DataTable) As Boolean
        Dim mensaje As String = Valida_Requistos_Especiales_Inscripcion_Contaduria(clave_unica, ciclo_inscribir, periodo_inscribir, clave_carrera, sqlconexion, [error], carrera, plan, generacion, clave_materia, DT_Ingles)
        ' A database error, or a non-empty [error] passed in by the caller, takes precedence over
        ' the rule message.
        If [error] <> "" Then
            Return False
        End If
        If mensaje <> "" Then
            [error] = mensaje
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Linear search over the ArrayList, where each element is cast to MAT_REV_USADAA. CType throws
    ''' if an element has any other type. A Nothing or empty list gives False, and the first element
    ''' whose CLaveRevalidada equals clave_materia gives True.
    ''' </summary>
    Public Function Existe_Materia_lmaterias_revalidadas_encontradas_electivas(ByVal clave_materia As String, ByVal lmaterias_revalidadas As ArrayList) As Boolean

        If Not lmaterias_revalidadas Is Nothing AndAlso lmaterias_revalidadas.Count > 0 Then
            For Each mat_revalida In lmaterias_revalidadas
                Dim mat As MAT_REV_USADAA = CType(mat_revalida, MAT_REV_USADAA)
                If mat.CLaveRevalidada = clave_materia Then
                    Return True
                End If

            Next
        End If

        Return False
    End Function

#End Region

#End Region

#Region "Busqueda de Electivas Libres por BD"
    ''' <summary>
    ''' Table 0's first cell is a code read from Existe_Autorizacion_RevTemporal2. With 1 or 2, it
    ''' sets solo_autorizacion or solo_rev_temporal and returns table 1's first cell. With 3, it
    ''' sets tieneRevalidacionAutorizacion, reads claveTipoAutorizacion from table 2, and returns a
    ''' combined message. Any other code, no rows, or an exception returns "". The flags are only
    ''' ever set to True, so callers must initialise them to False.
    ''' </summary>
    Public Function Existe_Autorizacion_RevTemporal_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal sqlconection As SqlConnection, ByVal clave_materia_revalidada_tmp As String, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16, ByRef solo_autorizacion As Boolean, ByRef solo_rev_temporal As Boolean, ByRef tieneRevalidacionAutorizacion As Boolean, ByRef claveTipoAutorizacion As Short, ByRef autorizacion As String) As String

        Dim ds As New DataSet

        Dim sqlAdaptador As New SqlDataAdapter("Existe_Autorizacion_RevTemporal2", sqlconection)

        'Adaptador
        sqlAdaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        sqlAdaptador.SelectCommand.Parameters("@clave").Value = clave_unica
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@materia", SqlDbType.Int, 5))
        sqlAdaptador.SelectCommand.Parameters("@materia").Value = clave_materia
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.VarChar, 9))
        sqlAdaptador.SelectCommand.Parameters("@ciclo").Value = cicloEscolar.Ciclo
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sqlAdaptador.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@materia_rev", SqlDbType.Int, 5))
        ' OrElse stops the numeric comparison from running on Nothing. For example, "0" sends
        ' clave_materia itself, while "1234" sends 1234. A non-numeric string throws here, outside
        ' the Try, and the exception reaches the caller.
        sqlAdaptador.SelectCommand.Parameters("@materia_rev").Value = IIf(clave_materia_revalidada_tmp Is Nothing OrElse clave_materia_revalidada_tmp = 0, clave_materia, clave_materia_revalidada_tmp)
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@plan").Value = plan
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlAdaptador.SelectCommand.Parameters("@carrera").Value = carrera
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@generacion").Value = generacion

        Try
            sqlconection.Open()
            sqlAdaptador.Fill(ds)
            ' Table 0 must have a row, or else nothing is set and the method falls through to
            ' return "".
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0 Then
                If Not sqlAdaptador Is Nothing Then
                    sqlAdaptador.Dispose()
                    sqlAdaptador = Nothing
                End If
                ' The connection is closed here and again after the Try. Calling Close on an
                ' already closed SqlConnection does nothing.
                sqlconection.Close()

                If CInt(ds.Tables(0).Rows(0)(0)) = 1 OrElse CInt(ds.Tables(0).Rows(0)(0)) = 2 Then

                    If CInt(ds.Tables(0).Rows(0)(0)) = 1 Then
                        solo_autorizacion = True
                        claveTipoAutorizacion = 0
                    ElseIf CInt(ds.Tables(0).Rows(0)(0)) = 2 Then
                        solo_rev_temporal = True
                        claveTipoAutorizacion = 0
                    End If
                    autorizacion = ds.Tables(1).Rows(0)(0)
                    Return ds.Tables(1).Rows(0)(0)


                ElseIf CInt(ds.Tables(0).Rows(0)(0)) = 3 Then


                    tieneRevalidacionAutorizacion = True
                    ' Code 3 requires table 2 to have a clave_tipo_autorizacion column. If table 1
                    ' or 2 has no rows, an exception is thrown and the result becomes "".
                    claveTipoAutorizacion = ds.Tables(2).Rows(0)("clave_tipo_autorizacion")
                    autorizacion = ds.Tables(1).Rows(0)(0)
                    ' The returned text is the heading, a blank line, table 1's first cell, a
                    ' blank line, and table 2's first cell.
                    Return "Tiene las siguientes Autorizaciones: " & vbCrLf & vbCrLf & ds.Tables(1).Rows(0)(0) & vbCrLf & vbCrLf & ds.Tables(2).Rows(0)(0)

                End If
            End If
        Catch ex As Exception
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Finally
            ' The Finally block runs on every exit, including the Returns above, and disposes the
            ' DataSet and adapter only if they were not already released.
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If Not sqlAdaptador Is Nothing Then
                sqlAdaptador.Dispose()
                sqlAdaptador = Nothing
            End If
        End Try
        'Cerramos conexión.
        sqlconection.Close()
        Return ""
    End Function

    ''' <summary>
    ''' Runs Consulta_Datos_Electiva and interprets its tables according to tipoElectiva: "L", "C"
    ''' or "K", where any other value returns False. True means a related subject was found and the
    ''' ByRef outputs were filled. Every False path sets estadoMateria to NOLLEVADA, but other
    ''' outputs may already have been written. cicloEscolar is used only in the "L" branch and is
    ''' not sent to the procedure.
    ''' </summary>
    Public Function Consulta_Datos_Electiva_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal sqlconection As SqlConnection, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16, ByVal tipoElectiva As Char, ByRef clave_materia_revalidada As Integer, ByRef nombreRevalidada As String, ByRef IdTipoElectiva As Short, ByRef nivel As Short, ByRef estadoMateria As EDOMATERIAKARDEX, ByRef casoSinPreinscripcion As Boolean, ByRef esDirecta As Boolean, ByRef RequisitoComplementaria As REQUISITO, ByRef materiaRequisitoComplementaria As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar) As Boolean

        Dim ds As New DataSet

        Dim sqlAdaptador As New SqlDataAdapter("Consulta_Datos_Electiva", sqlconection)

        'Adaptador
        sqlAdaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@claveUnica", SqlDbType.Int, 7))
        sqlAdaptador.SelectCommand.Parameters("@claveUnica").Value = clave_unica
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@claveMateria", SqlDbType.Int, 5))
        sqlAdaptador.SelectCommand.Parameters("@claveMateria").Value = clave_materia
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@plan").Value = plan
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@generacion").Value = generacion
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlAdaptador.SelectCommand.Parameters("@carrera").Value = carrera
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@tipoElectiva", SqlDbType.Char, 1))
        sqlAdaptador.SelectCommand.Parameters("@tipoElectiva").Value = tipoElectiva

        Try
            sqlconection.Open()
            sqlAdaptador.Fill(ds)
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                If Not sqlAdaptador Is Nothing Then
                    sqlAdaptador.Dispose()
                    sqlAdaptador = Nothing
                End If
                sqlconection.Close()

                ' For "L", table 0 holds a match found through revalidation, table 1 holds a match
                ' from taking the subject directly, and table 2 is consulted only when table 1 has
                ' no rows.
                If tipoElectiva = "L"c Then

                    ' Verificar que se pueda llevar
                    If ds.Tables(0) Is Nothing AndAlso ds.Tables(1) Is Nothing Then
                    Else
                        ' Buscar que ya haya cursado alguna de las opciones de revalidación
                        If Not ds.Tables(0) Is Nothing AndAlso Not ds.Tables(0).Rows.Count = 0 Then
                            ' A zero first cell means no match. A non-zero one fills the outputs
                            ' and marks casoSinPreinscripcion.
                            If ds.Tables(0).Rows(0)(0) <> 0 Then
                                clave_materia_revalidada = CInt(ds.Tables(0).Rows(0)("clave_materia"))
                                nombreRevalidada = CStr(ds.Tables(0).Rows(0)("nombre"))
                                IdTipoElectiva = CShort(ds.Tables(0).Rows(0)("id_tipo_electiva"))
                                nivel = 0
                                casoSinPreinscripcion = True
                                ' If the match belongs to the cycle and period being enrolled, the
                                ' method keeps going to check table 1 and does not return. For
                                ' example, table 0 with the current cycle and period continues,
                                ' while an earlier cycle returns True immediately.
                                If ds.Tables(0).Rows(0)("clave_ciclo_escolar") = cicloEscolar.Ciclo AndAlso ds.Tables(0).Rows(0)("periodo") = cicloEscolar.Periodo Then
                                Else
                                    Return True
                                End If
                            End If
                        Else
                        End If
                        ' Buscar si cursó alguna d elas opciones de revalidación por llevar la materia directamente
                        If Not ds.Tables(1) Is Nothing AndAlso Not ds.Tables(1).Rows.Count = 0 Then
                            ' A direct match overwrites any values taken from table 0 and returns
                            ' True with esDirecta set.
                            If ds.Tables(1).Rows(0)(0) <> 0 Then
                                esDirecta = True
                                clave_materia_revalidada = CInt(ds.Tables(1).Rows(0)("clave_materia"))
                                nombreRevalidada = CStr(ds.Tables(1).Rows(0)("nombre"))
                                IdTipoElectiva = CShort(ds.Tables(1).Rows(0)("id_tipo_electiva"))
                                nivel = 0
                                Return True
                            End If
                        Else
                            ' If table 1 has no rows and table 2 is missing, empty, or 0 in its
                            ' first cell, esDirecta and casoSinPreinscripcion are set. The method
                            ' still returns False through the end of the method.
                            If ds.Tables(2) Is Nothing OrElse ds.Tables(2).Rows.Count = 0 OrElse ds.Tables(2).Rows(0)(0) = 0 Then
                                esDirecta = True
                                casoSinPreinscripcion = True
                            End If
                        End If
                    End If

                ElseIf tipoElectiva = "C"c Then
                    ' Buscar que ya haya cursado su requisito
                    If Not ds.Tables(0) Is Nothing AndAlso Not ds.Tables(0).Rows.Count = 0 Then
                        ' For "C", a row in table 0 means the requisite subject was taken. The
                        ' estado column reads "A" as APROBADA, and any other value as REPROBADA.
                        clave_materia_revalidada = CInt(ds.Tables(0).Rows(0)("clave_materia"))
                        nombreRevalidada = CStr(ds.Tables(0).Rows(0)("nombre"))
                        IdTipoElectiva = CShort(ds.Tables(0).Rows(0)("id_tipo_electiva"))
                        nivel = CShort(ds.Tables(0).Rows(0)("nivel"))
                        If ds.Tables(0).Rows(0)("estadoMateria") = "A"c Then
                            estadoMateria = EDOMATERIAKARDEX.APROBADA
                        Else
                            estadoMateria = EDOMATERIAKARDEX.REPROBADA
                        End If
                        Return True
                    Else
                        Try
                            If Not ds.Tables(1) Is Nothing AndAlso Not ds.Tables(1).Rows.Count = 0 Then
                                ' When there is no requisite row, table 1 supplies a REQUISITO
                                ' value as an integer. Only REPROBADA reads the subject name from
                                ' table 2. Any failure inside this inner Try, such as a missing
                                ' table 2, forces REPROBADA.
                                RequisitoComplementaria = CInt(ds.Tables(1).Rows(0)(0))
                                If RequisitoComplementaria = REQUISITO.REPROBADA Then
                                    materiaRequisitoComplementaria = CStr(ds.Tables(2).Rows(0)(0))
                                End If
                            End If
                        Catch ex As Exception
                            RequisitoComplementaria = REQUISITO.REPROBADA
                        End Try

                    End If


                ElseIf tipoElectiva = "K" Then
                    ' For "K", a first cell in table 0 equal to cuantasMaterias (1) counts as no
                    ' pending subject. Exit Try leaves the outer Try, so the result is False with
                    ' NOLLEVADA.
                    Dim cuantasMaterias As Integer = 1
                    ' Buscar que ya haya cursado su requisito
                    If Not ds.Tables(0) Is Nothing AndAlso Not ds.Tables(0).Rows.Count = 0 Then
                        If ds.Tables(0).Rows(0)(0) = cuantasMaterias Then
                            Exit Try
                        Else
                            ' Any other value in the first cell returns True. The outputs are
                            ' filled with IdTipoElectiva 0 and estado REPROBADA, whatever is
                            ' stored in the row.
                            clave_materia_revalidada = CInt(ds.Tables(0).Rows(0)("clave_materia"))
                            nombreRevalidada = CStr(ds.Tables(0).Rows(0)("nombre"))
                            IdTipoElectiva = 0
                            nivel = CShort(ds.Tables(0).Rows(0)("nivel"))
                            estadoMateria = EDOMATERIAKARDEX.REPROBADA
                            Return True
                        End If
                    Else
                        Try
                            If Not ds.Tables(1) Is Nothing AndAlso Not ds.Tables(1).Rows.Count = 0 Then
                                ' This mirrors the "C" fallback: it reads the REQUISITO value from
                                ' table 1 and, when that value is REPROBADA, reads the subject
                                ' name from table 2.
                                RequisitoComplementaria = CInt(ds.Tables(1).Rows(0)(0))
                                If RequisitoComplementaria = REQUISITO.REPROBADA Then
                                    materiaRequisitoComplementaria = CStr(ds.Tables(2).Rows(0)(0))
                                End If
                            End If
                        Catch ex As Exception
                            RequisitoComplementaria = REQUISITO.REPROBADA
                        End Try

                    End If
                End If
            End If
        Catch ex As Exception
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Finally
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If Not sqlAdaptador Is Nothing Then
                sqlAdaptador.Dispose()
                sqlAdaptador = Nothing
            End If
        End Try
        'Cerramos conexión.
        sqlconection.Close()
        ' Reached by every path that did not return True, including exceptions swallowed above.
        estadoMateria = EDOMATERIAKARDEX.NOLLEVADA
        Return False
    End Function

    ''' <summary>
    ''' Runs Consulta_MateriaRequisito and reports only through RequisitoComplementaria and
    ''' materiaRequisitoComplementaria. It always returns False with estadoMateria set to NOLLEVADA.
    ''' If table 0 has no rows, RequisitoComplementaria keeps its value from the caller.
    ''' </summary>
    Public Function Consulta_MateriaRequisito_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal sqlconection As SqlConnection, ByVal plan As Int16, ByVal carrera As String, ByVal generacion As Int16, ByVal tipoElectiva As Char, ByRef estadoMateria As EDOMATERIAKARDEX, ByRef RequisitoComplementaria As REQUISITO, ByRef materiaRequisitoComplementaria As String) As Boolean

        Dim ds As New DataSet

        Dim sqlAdaptador As New SqlDataAdapter("Consulta_MateriaRequisito", sqlconection)

        'Adaptador
        sqlAdaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@claveUnica", SqlDbType.Int, 7))
        sqlAdaptador.SelectCommand.Parameters("@claveUnica").Value = clave_unica
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@claveMateria", SqlDbType.Int, 5))
        sqlAdaptador.SelectCommand.Parameters("@claveMateria").Value = clave_materia
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@plan").Value = plan
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@generacion").Value = generacion
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlAdaptador.SelectCommand.Parameters("@carrera").Value = carrera

        Try
            sqlconection.Open()
            sqlAdaptador.Fill(ds)
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                If Not sqlAdaptador Is Nothing Then
                    sqlAdaptador.Dispose()
                    sqlAdaptador = Nothing
                End If
                sqlconection.Close()
                ' If table 1 is missing or has no rows when REPROBADA is read, the exception is
                ' caught here and RequisitoComplementaria stays REPROBADA.
                Try
                    If Not ds.Tables(0) Is Nothing AndAlso Not ds.Tables(0).Rows.Count = 0 Then
                        RequisitoComplementaria = CInt(ds.Tables(0).Rows(0)(0))
                        If RequisitoComplementaria = REQUISITO.REPROBADA Then
                            materiaRequisitoComplementaria = CStr(ds.Tables(1).Rows(0)(0))
                        End If
                    End If
                Catch ex As Exception
                    RequisitoComplementaria = REQUISITO.REPROBADA
                End Try
            End If
        Catch ex As Exception
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
        Finally
            If Not ds Is Nothing Then
                ds.Dispose()
                ds = Nothing
            End If
            If Not sqlAdaptador Is Nothing Then
                sqlAdaptador.Dispose()
                sqlAdaptador = Nothing
            End If
        End Try
        'Cerramos conexión.
        sqlconection.Close()
        estadoMateria = EDOMATERIAKARDEX.NOLLEVADA
        Return False
    End Function
#End Region

    ''' <summary>
    ''' Maps an ELECTIVA_LIBRE value to its display label. MAT_FACULTAD and any value not listed
    ''' give an empty label.
    ''' </summary>
    Public Function RegresaNombreElectivaLibre(ByVal idTipoElectiva As ELECTIVA_LIBRE) As String

        Select Case idTipoElectiva

            Case ELECTIVA_LIBRE.MAT_FACULTAD
                Return ""
            Case ELECTIVA_LIBRE.MAT_JALVIVIO
                Return "Materias JALVIVIO"
            Case ELECTIVA_LIBRE.MAT_EXTERNAS
                Return "Materias Externas"
            Case ELECTIVA_LIBRE.TERCER_IDIOMA
                Return "Tercer Idioma"
            Case ELECTIVA_LIBRE.PRACTICAS_INV
                Return "Prácticas de Investigación o de Campo Acreditadas por la JALVIVIO"
            Case ELECTIVA_LIBRE.PRACTICAS_ART
                Return "Prácticas Artisticas o deportes acreditados por la JALVIVIO"

        End Select

        Return ""

    End Function
#Region "Busqueda de PreIncritas por BD"
    ''' <summary>
    ''' Runs Consulta_Modalidad_MateriaPreInscrita and reads the first row. Column 1 goes to
    ''' idModalidadElectica and column 0 is returned. With no rows, or with any exception such as a
    ''' DBNull or an out-of-range value in CShort, the result is 0 and idModalidadElectica is left
    ''' unchanged.
    ''' </summary>
    Public Function Consulta_Modalidad_MateriaPreInscrita_BD(ByVal sqlconection As SqlConnection, ByVal clave_materia As String, ByVal clave_unica As String, ByVal ciclo As String, ByVal periodo As String, ByVal plan As Int16, ByVal generacion As Int16, ByVal carrera As String, ByRef idModalidadElectica As Int16) As Int16

        Dim dt As New DataTable
        Dim sqlAdaptador As New SqlDataAdapter("Consulta_Modalidad_MateriaPreInscrita", sqlconection)

        'Adaptador
        sqlAdaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        sqlAdaptador.SelectCommand.Parameters("@clave_unica").Value = clave_unica
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.VarChar, 9))
        sqlAdaptador.SelectCommand.Parameters("@ciclo").Value = ciclo
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sqlAdaptador.SelectCommand.Parameters("@periodo").Value = periodo
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlAdaptador.SelectCommand.Parameters("@carrera").Value = carrera
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@plan").Value = plan
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlAdaptador.SelectCommand.Parameters("@generacion").Value = generacion
        sqlAdaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_materia", SqlDbType.Int, 5))
        sqlAdaptador.SelectCommand.Parameters("@clave_materia").Value = clave_materia

        Try
            sqlconection.Open()
            sqlAdaptador.Fill(dt)
            ' The connection is closed right after Fill, so the early Return on the next branch
            ' leaves it closed.
            sqlconection.Close()
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                idModalidadElectica = CShort(dt.Rows(0)(1))
                Return CShort(dt.Rows(0)(0))
            Else
                sqlAdaptador.Dispose()
                sqlconection.Close()
            End If
        Catch ex As Exception

        End Try
        ' Cleanup for the no-rows and exception paths, which both end by returning 0.
        sqlAdaptador.Dispose()
        sqlconection.Close()
        Return 0

    End Function
#End Region

End Class
