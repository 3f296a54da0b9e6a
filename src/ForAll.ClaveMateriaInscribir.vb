' Works out which subject key a student should be enrolled under, and checks whether the student
' meets the level-9 requirements, using stored-procedure results and kardex (grade history) rows.
' Busca_Clave_Materia_Inscribir is the dispatcher. Authorized modalities go through
' BuscaMateriaAutorizada and BuscaMateriaRevalidada_MateriaAutorizada_Cargar. The revalidation
' modality goes through Regresa_Clave_Materia_Revalidacion_Normal,
' Actualiza_List_Mat_Revalidadas_Encontrada or Busca_Clave_Regresar_Revalidacion, which rely on
' Esta_materia_Aprobada and Busca_Nivel_Materia. Revalidations found along the way are added to
' the caller's list_mat_revalidadas_encontrada. Each database method opens and closes the
' SqlConnection it is given, so that connection must be closed between calls. "-1" is the shared
' result for an error or for no authorized key.
Imports System.Data.SqlClient

Partial Public Class ForAll

    ''' <summary>
    ''' Passes only when the approved-subject count is at least the count in the first result set,
    ''' and the average clears the bar for the case. For NIVEL_CASI_9 the average must be strictly
    ''' above 9; any other case needs 8 or more. Example: 6 required, 6 approved and an average of
    ''' 9.0 fails NIVEL_CASI_9 but passes any other case. The area-9 count is read but plays no part
    ''' in the decision.
    ''' </summary>
    Private Function ValidaRequisitosAdelantarNivel9(ByVal str_clave_local As String, ByVal str_carrera_local As String, ByVal str_plan_local As String, ByVal str_ciclo_inscripcion_local As String, ByVal str_periodo_inscripcion_local As String, ByVal generacion As Short, ByVal nivel As Short, sqlconexion As SqlConnection, obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO) As Boolean
        Dim materiasConPromedio As Short = 0
        Dim materiasAprobadas As Short = 0
        Dim materiasArea9 As Short = 0
        Dim promedio As Double = 0

        Dim ds_requisitos_nivel_9 As DataSet = Nothing
        ' A Nothing result, which includes an empty first result set, falls through to False.
        ds_requisitos_nivel_9 = Regresa_Requisitos_Nivel_9_BD(str_clave_local, str_carrera_local, str_plan_local, str_ciclo_inscripcion_local, str_periodo_inscripcion_local, generacion, nivel, sqlconexion)


        ' Any exception, such as a missing result set or a value that cannot convert to Short or
        ' Double, is swallowed and gives False.
        Try
            If ds_requisitos_nivel_9 IsNot Nothing Then

                If ds_requisitos_nivel_9.Tables(0).Rows.Count > 0 Then
                    ' Each of the four result sets is expected to hold one scalar in its first
                    ' cell; an empty set leaves that counter at zero.
                    materiasConPromedio = ds_requisitos_nivel_9.Tables(0).Rows(0).Item(0)

                End If

                If ds_requisitos_nivel_9.Tables(1).Rows.Count > 0 Then
                    materiasAprobadas = ds_requisitos_nivel_9.Tables(1).Rows(0).Item(0)
                End If

                If ds_requisitos_nivel_9.Tables(2).Rows.Count > 0 Then
                    materiasArea9 = ds_requisitos_nivel_9.Tables(2).Rows(0).Item(0)
                End If

                If ds_requisitos_nivel_9.Tables(3).Rows.Count > 0 Then
                    promedio = ds_requisitos_nivel_9.Tables(3).Rows(0).Item(0)
                End If

                ' With both counts at zero the comparison holds, so the decision then rests on the
                ' average alone.
                If materiasAprobadas >= materiasConPromedio Then
                    If obj_caso_alumno_adelantado = CASO_ALUMNO_ADELANTADO.NIVEL_CASI_9 Then
                        If promedio > 9 Then
                            Return True
                        End If
                    Else
                        If promedio >= 8 Then
                            Return True
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Runs the Regresa_Requisitos_Nivel_9 procedure and returns its DataSet only when the first
    ''' result table has at least one row; otherwise it returns Nothing. The connection must be
    ''' closed on entry, because Open throws on an already open connection and the catch turns that
    ''' into Nothing.
    ''' </summary>
    Public Function Regresa_Requisitos_Nivel_9_BD(ByVal str_clave_local As String, ByVal str_carrera_local As String, ByVal str_plan_local As String, ByVal str_ciclo_inscripcion_local As String, ByVal str_periodo_inscripcion_local As String, ByVal generacion As Short, ByVal nivel As Short, sqlconexion As SqlConnection) As DataSet
        Dim ds As DataSet = New DataSet
        Dim da As SqlDataAdapter = New SqlDataAdapter("Regresa_Requisitos_Nivel_9", sqlconexion)
        ' CommandTimeout is in seconds, so this allows a very long-running procedure.
        da.SelectCommand.CommandTimeout = 20000
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        ' The key arrives as a string and goes into an Int parameter, so ADO.NET converts it when
        ' the command runs. A non-numeric key makes Fill throw, and the method then returns
        ' Nothing.
        da.SelectCommand.Parameters("@clave").Value = str_clave_local
        da.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        da.SelectCommand.Parameters("@carrera").Value = str_carrera_local
        da.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        da.SelectCommand.Parameters("@plan").Value = str_plan_local
        da.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9))
        da.SelectCommand.Parameters("@ciclo").Value = str_ciclo_inscripcion_local
        da.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        da.SelectCommand.Parameters("@periodo").Value = str_periodo_inscripcion_local
        da.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        da.SelectCommand.Parameters("@generacion").Value = generacion
        da.SelectCommand.Parameters.Add(New SqlParameter("@nivel", SqlDbType.Int, 2))
        da.SelectCommand.Parameters("@nivel").Value = nivel
        Try
            sqlconexion.Open()
            da.Fill(ds)
            If ds IsNot Nothing Then
                If ds.Tables.Count > 0 Then
                    If ds.Tables(0).Rows.Count > 0 Then
                        ' Closing here, before returning, keeps the connection closed for the next
                        ' database call on it.
                        sqlconexion.Close()
                        If da IsNot Nothing Then
                            da.Dispose()
                            da = Nothing
                        End If
                        Return ds
                    End If
                End If

            End If
        Catch ex As Exception
        End Try
        ' This covers every path that does not return data, including exceptions, so the
        ' connection is always left closed.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Fills a DataTable from the MateriaInscritaxClaveAlumnoxCicloxPeriodo_AI2 procedure for one
    ''' student, cycle, period, career, plan and generation. On any failure it returns Nothing
    ''' instead of a table.
    ''' </summary>
    Public Function Consulta_MateriasxInscritasxCicloxPeriodo_BD(ByVal str_clave_unica As String, cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, carrera As String, plan As Short, generacion As Short, sqlconection As SqlConnection) As DataTable
        Dim DT As New DataTable
        Dim da As SqlDataAdapter
        da = New SqlDataAdapter("MateriaInscritaxClaveAlumnoxCicloxPeriodo_AI2", sqlconection)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.CommandTimeout = 20000
        da.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        da.SelectCommand.Parameters("@clave").Value = str_clave_unica
        da.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.VarChar, 9))
        da.SelectCommand.Parameters("@ciclo").Value = cicloEscolar.Ciclo
        da.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        da.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo
        da.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        da.SelectCommand.Parameters("@carrera").Value = carrera
        da.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        da.SelectCommand.Parameters("@plan").Value = plan
        da.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        da.SelectCommand.Parameters("@generacion").Value = generacion
        Try
            sqlconection.Open()
            ' An empty result still returns an empty DataTable, not Nothing, so callers must check
            ' Rows.Count.
            da.Fill(DT)
            da.Dispose()
            sqlconection.Close()
        Catch ex As Exception
            DT = Nothing
        End Try
        ' Disposing the adapter again and closing an already closed connection are both harmless.
        ' This pair makes sure the connection is closed after a failed Fill too.
        da.Dispose()
        sqlconection.Close()
        Return DT
    End Function
    'es la misma de la que esta en el menú de kardex
    Public Function Esta_materia_Aprobada(ByVal ds_kardex As DataSet, ByVal str_clave As String, ByRef edo_materia As EDOMATERIAS, ByRef esta_materia As Boolean) As Boolean
        ' Scans the first kardex table for rows of the subject and stops at the first row whose
        ' state is "A". A first attempt by ordinary, extra, title, accreditation or official
        ' document gives AP1. A second attempt by ordinary, extra or title gives AP2. Any other
        ' approved row gives AP3. Example: attempt 2 with ACREDITACION falls through to AP3.
        edo_materia = EDOMATERIAS.NOC
        If ds_kardex IsNot Nothing AndAlso ds_kardex.Tables(0).Rows.Count > 0 Then
            For i As Short = 0 To ds_kardex.Tables(0).Rows.Count - 1

                If ds_kardex.Tables(0).Rows(i)("clave_materia") = str_clave Then
                    If CChar(ds_kardex.Tables(0).Rows(i)("estado_materia")) = "A"c Then
                        If CShort(ds_kardex.Tables(0).Rows(i)("numero_oportunidad")) = 1 AndAlso (Not (CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) <> TIPOEXAMEN.ORDINARIO AndAlso
                                                                                                  CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) <> TIPOEXAMEN.EXTRA AndAlso
                                                                                                  CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) <> TIPOEXAMEN.TITULO AndAlso
                                                                                                    CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) <> TIPOEXAMEN.ACREDITACION) OrElse
                                                                                                    CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) = TIPOEXAMEN.DOC_OFICIAL) Then
                            edo_materia = EDOMATERIAS.AP1
                        ElseIf CShort(ds_kardex.Tables(0).Rows(i)("numero_oportunidad")) = 2 AndAlso (Not (CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) <> TIPOEXAMEN.ORDINARIO AndAlso
                                                                                                        CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) <> TIPOEXAMEN.EXTRA) OrElse
                                                                                                        CShort(ds_kardex.Tables(0).Rows(i)("clave_tipo_examen")) = TIPOEXAMEN.TITULO) Then
                            edo_materia = EDOMATERIAS.AP2
                        Else
                            edo_materia = EDOMATERIAS.AP3
                        End If
                        Return True 'La materia ya esta Aprobada
                    Else
                        ' A matching row that is not approved only sets esta_materia to True and
                        ' the scan goes on. The flag is never cleared here, so it stays True
                        ' across calls that share the variable.
                        esta_materia = True
                    End If
                End If
            Next
        End If
        ' A missing, empty or non-matching kardex resets the state to NOC.
        edo_materia = EDOMATERIAS.NOC
        Return False 'La materia no esta aprobada
    End Function

    ''' <summary>
    ''' Returns the level of the first plan row whose key equals the trimmed key. Only the argument
    ''' is trimmed, so the table values must already match exactly.
    ''' </summary>
    Public Function Busca_Nivel_Materia(ByVal clave_regresar As String, ByVal DT_MateriasxPlanEstudios As DataTable) As Short
        If DT_MateriasxPlanEstudios IsNot Nothing Then
            If DT_MateriasxPlanEstudios.Rows.Count > 0 Then
                For f As Short = 0 To DT_MateriasxPlanEstudios.Rows.Count - 1
                    If CStr(DT_MateriasxPlanEstudios.Rows(f)("clave_materia")) = clave_regresar.Trim Then
                        Return CShort(DT_MateriasxPlanEstudios.Rows(f)("nivel"))
                    End If
                Next
            End If
        End If
        ' 20 serves as the level for a key that is not in the plan or when the table is empty.
        ' This puts unknown subjects after real levels in the comparison in
        ' Busca_Clave_Regresar_Revalidacion.
        Return 20
    End Function

    ''' <summary>
    ''' Picks, among the revalidation entries for cve_materia under ultimo_plan, which revalidated
    ''' key to return. It prefers an unapproved key with the lowest level.
    ''' </summary>
    Public Function Busca_Clave_Regresar_Revalidacion(ByVal cve_materia As String, ByVal ultimo_plan As String, ByVal carrera As String, ByVal DS_kardex As DataSet, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal nivel_actual As Short, ByVal nivel_anterior As Short, ByVal list_matrevalidadas As ArrayList, ByRef edo_materia As EDOMATERIAS, ByRef esta_materia As Boolean, ByRef list_mat_revalidadas_encontrada As ArrayList) As String
        Dim clave_regresar As String = ""
        Dim materia_sin_niveles_aprobada As Boolean = False
        ' nivel_actual and nivel_anterior are ByVal, so the levels tracked in this loop stay local
        ' to the call.
        For Each mat_rev As MAT_REVALIDADAA In list_matrevalidadas
            If mat_rev.MateriaLlevada = cve_materia AndAlso mat_rev.Plan = ultimo_plan Then
                ' Approval is checked against a copy of the state, so the caller's edo_materia
                ' changes only through the REV_CUR rule below.
                Dim edo_materia_AUX As EDOMATERIAS = edo_materia
                Dim esta_mat_aprobada As Boolean = Esta_materia_Aprobada(DS_kardex, mat_rev.MateriaRevalidada, edo_materia_AUX, esta_materia)
                If esta_mat_aprobada = False Then
                    ' An unapproved target marks the subject REV_CUR when it was already CUR or
                    ' when the kardex holds a non-approved row for it. That row may also come from
                    ' an earlier entry, because esta_materia is shared across the loop.
                    If edo_materia = EDOMATERIAS.CUR Then
                        edo_materia = EDOMATERIAS.REV_CUR
                    ElseIf esta_materia = True Then
                        edo_materia = EDOMATERIAS.REV_CUR
                    End If
                End If
                ' Only targets that are not approved are recorded in the found list, with plan 0
                ' and not inclusive.
                If edo_materia_AUX <> EDOMATERIAS.AP1 AndAlso edo_materia_AUX <> EDOMATERIAS.AP2 AndAlso edo_materia_AUX <> EDOMATERIAS.AP3 Then
                    list_mat_revalidadas_encontrada = Inserta_lMatRevalidadas_Encontradas(mat_rev.MateriaLlevada, mat_rev.MateriaRevalidada, edo_materia_AUX, list_mat_revalidadas_encontrada, mat_rev.TipoMateria, 0, False)
                End If
                If esta_mat_aprobada = False Then
                    If clave_regresar = "" Then
                        clave_regresar = mat_rev.MateriaRevalidada
                        nivel_actual = Busca_Nivel_Materia(clave_regresar, DT_MateriasxPlanEstudios)
                        materia_sin_niveles_aprobada = esta_mat_aprobada
                    Else
                        Dim AUX_clave As String = clave_regresar
                        nivel_anterior = nivel_actual
                        ' Both branches take the new unapproved key; the level check below then
                        ' decides whether to keep it.
                        If clave_regresar < mat_rev.MateriaRevalidada Then
                            clave_regresar = mat_rev.MateriaRevalidada

                        ElseIf esta_mat_aprobada = False Then
                            clave_regresar = mat_rev.MateriaRevalidada
                        End If
                        nivel_actual = Busca_Nivel_Materia(clave_regresar, DT_MateriasxPlanEstudios)
                        ' Keeps the lower level while the first choice was itself unapproved.
                        ' Example: X at level 3, then Y at level 5 gives Y, reverts to X and
                        ' returns X. A tie keeps the later key.
                        If nivel_actual > nivel_anterior AndAlso materia_sin_niveles_aprobada = False Then
                            clave_regresar = AUX_clave
                            nivel_actual = nivel_anterior
                        End If
                    End If

                Else
                    ' An approved target is used only when nothing was chosen yet. The flag it
                    ' sets lets any later unapproved target replace it without a level check.
                    If clave_regresar = "" Then
                        clave_regresar = mat_rev.MateriaRevalidada
                        nivel_actual = Busca_Nivel_Materia(clave_regresar, DT_MateriasxPlanEstudios)
                        materia_sin_niveles_aprobada = True
                    End If
                End If
            End If
        Next
        ' Returns "" when no entry matches cve_materia and the plan.
        Return clave_regresar
    End Function
    ''' <summary>
    ''' Returns the normal revalidation key from the first row for clave_materia whose value can be
    ''' read as a string, or "" when there is none.
    ''' </summary>
    Public Function Regresa_Clave_Materia_Revalidacion_Normal(ByVal DT As DataTable, ByVal clave_materia As String) As String
        Dim clave_regresar As String = ""
        If DT IsNot Nothing AndAlso DT.Rows.Count > 0 Then
            For i As Short = 0 To DT.Rows.Count - 1
                If DT.Rows(i)("clave_materia") = clave_materia Then
                    Try
                        ' A value that cannot convert to String, such as DBNull, throws. The catch
                        ' then moves on to the next row, so a later matching row can still supply
                        ' the key.
                        clave_regresar = DT.Rows(i)("clave_materia_revalidacion_normal")
                    Catch ex As Exception
                        clave_regresar = ""
                        Continue For
                    End Try

                    Exit For
                End If
            Next
        End If
        Return clave_regresar
    End Function
    ''' <summary>
    ''' Records clave_materia_revalidada in the found list when the kardex does not show it
    ''' approved. It also updates edo_materia with the REV_CUR rule of
    ''' Busca_Clave_Regresar_Revalidacion.
    ''' </summary>
    Public Function Actualiza_List_Mat_Revalidadas_Encontrada(ByVal cve_materia As String, ByVal DS_kardex As DataSet, ByVal clave_materia_revalidada As String, ByRef edo_materia As EDOMATERIAS, ByRef esta_materia As Boolean, ByRef list_mat_revalidadas_encontrada As ArrayList, ByVal clave_tipo_materia As TIPOS_MATERIAS) As String
        Dim clave_regresada As String = ""

        Dim edo_materia_AUX As EDOMATERIAS = edo_materia
        Dim esta_mat_aprobada As Boolean = Esta_materia_Aprobada(DS_kardex, clave_materia_revalidada, edo_materia_AUX, esta_materia)
        ' A PRE subject whose target is not approved keeps its state unchanged.
        If edo_materia = EDOMATERIAS.PRE AndAlso esta_mat_aprobada = False Then
        ElseIf esta_mat_aprobada = False Then
            If edo_materia = EDOMATERIAS.CUR Then
                edo_materia = EDOMATERIAS.REV_CUR
            ElseIf esta_materia = True Then
                edo_materia = EDOMATERIAS.REV_CUR
            End If
        End If

        If edo_materia_AUX <> EDOMATERIAS.AP1 AndAlso edo_materia_AUX <> EDOMATERIAS.AP2 AndAlso edo_materia_AUX <> EDOMATERIAS.AP3 Then
            list_mat_revalidadas_encontrada = Inserta_lMatRevalidadas_Encontradas(cve_materia, clave_materia_revalidada, edo_materia_AUX, list_mat_revalidadas_encontrada, clave_tipo_materia, 0, False)
        End If
        ' The returned string is always empty; the list and the ByRef state carry the results.
        Return clave_regresada
    End Function
    ''' <summary>
    ''' Looks up the key to enroll under from the student's authorizations for the cycle. It reloads
    ''' the authorizations itself, so the DataSet passed in is replaced. "-1" means a query error,
    ''' no match, or a modality that does not use authorizations.
    ''' </summary>
    Public Function BuscaMateriaAutorizada(ByVal DS_Materias_Autorizadas As DataSet, ByVal tipo_lista As LMATERIAS, ByVal clave_materia As String, ByVal tipo_modalidad As TIPO_MODALIDAD_PRE, ByVal ultimo_plan As String, ByVal str_carrera As String, ByRef clave_tipo_autorizacion_rev_temporal As Short, ByVal plan As Short, ByVal generacion As Short, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal str_clave As String, cicloEscolarInscripcion As Calcular_Ciclo_Periodo.CicloEscolar, list_matrevalidadas As ArrayList, SqlConnection As SqlConnection) As String
        Dim clave_materia_aux As String
        If tipo_modalidad = TIPO_MODALIDAD_PRE._3RA_VEZ OrElse tipo_modalidad = TIPO_MODALIDAD_PRE.CONDICIONADA OrElse tipo_modalidad = TIPO_MODALIDAD_PRE.ADELANTADA Then
            DS_Materias_Autorizadas = Consulta_Autorizaciones_Materias_BD(str_clave, cicloEscolarInscripcion, SqlConnection, plan, str_carrera, generacion, [error])
            ' Consulta_Autorizaciones_Materias_BD reports failure through [error]. Any non-empty
            ' text stops the lookup.
            If [error] <> "" Then
                Return "-1"
            End If

            ' For third-attempt, conditional and advanced modalities, the second table lists
            ' directly authorized subjects. It is used first, and the first table is read only
            ' when the second is empty.
            If DS_Materias_Autorizadas IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(1) IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(1).Rows.Count > 0 Then
                Dim i As Short
                For i = 0 To DS_Materias_Autorizadas.Tables(1).Rows.Count - 1
                    ' A direct authorization of the same key returns that key unchanged.
                    If CStr(DS_Materias_Autorizadas.Tables(1).Rows(i)("clave_materia")) = clave_materia Then
                        Return CStr(DS_Materias_Autorizadas.Tables(1).Rows(i)("clave_materia"))
                    End If
                Next

                For x As Short = 0 To DS_Materias_Autorizadas.Tables(1).Rows.Count - 1
                    ' The arguments of this call do not change with x, so every pass gives the
                    ' same key. A revalidation mapping is returned on the first pass, and each
                    ' call also adds the mapped entries to the found list.
                    clave_materia_aux = BuscaMateriaRevalidada_MateriaAutorizada_Cargar(list_matrevalidadas, clave_materia, CInt(ultimo_plan), str_carrera, list_mat_revalidadas_encontrada)
                    If clave_materia <> clave_materia_aux Then
                        Return clave_materia_aux
                    End If

                Next
            Else
                If DS_Materias_Autorizadas IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(0) IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(0).Rows.Count > 0 Then
                    For j As Short = 0 To DS_Materias_Autorizadas.Tables(0).Rows.Count - 1
                        ' Pre-registered and registered lists are matched the same way. Any other
                        ' list type never matches and ends in "-1".
                        If tipo_lista = LMATERIAS.PRE_INSCRITAS Then
                            If CStr(DS_Materias_Autorizadas.Tables(0).Rows(j)("clave_materia_revalidada")) = clave_materia Then
                                ' The type is read as a string and implicitly converted into the
                                ' Short ByRef argument. A non-numeric value throws.
                                clave_tipo_autorizacion_rev_temporal = CStr(DS_Materias_Autorizadas.Tables(0).Rows(j)("clave_tipo_autorizacion"))
                                Return CStr(DS_Materias_Autorizadas.Tables(0).Rows(j)("clave_materia_inscribir"))
                            End If
                        ElseIf tipo_lista = LMATERIAS.INSCRITAS Then
                            If CStr(DS_Materias_Autorizadas.Tables(0).Rows(j)("clave_materia_revalidada")) = clave_materia Then
                                clave_tipo_autorizacion_rev_temporal = CStr(DS_Materias_Autorizadas.Tables(0).Rows(j)("clave_tipo_autorizacion"))
                                Return CStr(DS_Materias_Autorizadas.Tables(0).Rows(j)("clave_materia_inscribir"))
                            End If
                        End If
                    Next

                End If
            End If

        ElseIf tipo_modalidad = TIPO_MODALIDAD_PRE.REV_TEMPORAL Then
            DS_Materias_Autorizadas = Consulta_Autorizaciones_Materias_BD(str_clave, cicloEscolarInscripcion, SqlConnection, plan, str_carrera, generacion, [error])
            If [error] <> "" Then
                Return "-1"
            End If

            ' Temporary revalidation uses only the first table, matching on the revalidated key.
            If DS_Materias_Autorizadas IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(0) IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(0).Rows.Count > 0 Then
                For i As Short = 0 To DS_Materias_Autorizadas.Tables(0).Rows.Count - 1
                    If tipo_lista = LMATERIAS.PRE_INSCRITAS Then
                        If CStr(DS_Materias_Autorizadas.Tables(0).Rows(i)("clave_materia_revalidada")) = clave_materia Then
                            clave_tipo_autorizacion_rev_temporal = CStr(DS_Materias_Autorizadas.Tables(0).Rows(i)("clave_tipo_autorizacion"))
                            Return CStr(DS_Materias_Autorizadas.Tables(0).Rows(i)("clave_materia_inscribir"))
                        End If
                    ElseIf tipo_lista = LMATERIAS.INSCRITAS Then
                        If CStr(DS_Materias_Autorizadas.Tables(0).Rows(i)("clave_materia_revalidada")) = clave_materia Then
                            clave_tipo_autorizacion_rev_temporal = CStr(DS_Materias_Autorizadas.Tables(0).Rows(i)("clave_tipo_autorizacion"))
                            Return CStr(DS_Materias_Autorizadas.Tables(0).Rows(i)("clave_materia_inscribir"))
                        End If
                    End If
                Next

            End If
        Else
            Return "-1"
        End If
        Return "-1"
    End Function
    ''' <summary>
    ''' Returns the revalidated key of the last entry that matches the key and plan, or the key
    ''' itself when none match or the list is Nothing. Each match is recorded as REV_CUR with its
    ''' plan, type and inclusive flag.
    ''' </summary>
    Public Function BuscaMateriaRevalidada_MateriaAutorizada_Cargar(ByVal list_matrevalidadas As ArrayList, ByVal clave_materia_buscar As String, ByVal ultimo_plan As Integer, ByVal carrera As String, ByRef list_mat_revalidadas_encontrada As ArrayList) As String
        Dim clave_regresar As String = clave_materia_buscar
        If list_matrevalidadas IsNot Nothing Then
            For Each mat_rev As MAT_REVALIDADAA In list_matrevalidadas
                If mat_rev.MateriaLlevada = clave_materia_buscar AndAlso mat_rev.Plan = ultimo_plan Then
                    list_mat_revalidadas_encontrada = Inserta_lMatRevalidadas_Encontradas(mat_rev.MateriaLlevada, mat_rev.MateriaRevalidada, EDOMATERIAS.REV_CUR, list_mat_revalidadas_encontrada, mat_rev.TipoMateria, ultimo_plan, mat_rev.Incluyente)
                    clave_regresar = mat_rev.MateriaRevalidada
                End If
            Next
        End If
        Return clave_regresar

    End Function
    ''' <summary>
    ''' Entry point that maps one subject to the key it should be enrolled under, by
    ''' pre-registration modality. Authorized modalities return "-1" on error or when nothing is
    ''' found. Normal and unknown modalities return the key unchanged.
    ''' </summary>
    Public Function Busca_Clave_Materia_Inscribir(ByVal tipo_lista As LMATERIAS, ByVal cve_materia As String, ByVal id_tipo_modalidad_pre As TIPO_MODALIDAD_PRE, ByVal ultimo_plan As Short, ByVal carrera As String, ByVal edo_materia As EDOMATERIAS, ByRef clave_tipo_autorizacion_rev_temporal As Short, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal plan As Short, ByVal generacion As Short, ByVal DT As DataTable, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal str_clave As String, cicloEscolarinscripcion As Calcular_Ciclo_Periodo.CicloEscolar, list_matrevalidadas As ArrayList, SqlConnection As SqlConnection, DS_kardex As DataSet, clave_tipo_materia As TIPOS_MATERIAS) As String
        ' A missing plan, 0 or -1, defaults to 2006 for the revalidation matching below.
        If ultimo_plan = 0 OrElse ultimo_plan = -1 Then
            ultimo_plan = 2006
        End If
        Select Case id_tipo_modalidad_pre
            Case TIPO_MODALIDAD_PRE._3RA_VEZ, TIPO_MODALIDAD_PRE.CONDICIONADA, TIPO_MODALIDAD_PRE.ADELANTADA, TIPO_MODALIDAD_PRE.REV_TEMPORAL
                Dim DS_Materias_Autorizadas As DataSet
                ' This query only checks for an error up front; BuscaMateriaAutorizada runs the
                ' same query again and uses its own result.
                DS_Materias_Autorizadas = Consulta_Autorizaciones_Materias_BD(str_clave, cicloEscolarinscripcion, SqlConnection, plan, carrera, generacion, [error])
                If [error] <> "" Then
                    Return "-1"
                End If

                Dim clave_materia_inscribir As String = BuscaMateriaAutorizada(DS_Materias_Autorizadas, tipo_lista, cve_materia, id_tipo_modalidad_pre, ultimo_plan, carrera, clave_tipo_autorizacion_rev_temporal, plan, generacion, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection)
                If [error] <> "" Then
                    Return "-1"
                End If
                Return clave_materia_inscribir
            Case TIPO_MODALIDAD_PRE.REV_NORMAL
                ' Normal revalidation needs a non-empty revalidation list; without one the result
                ' is "-1".
                If list_matrevalidadas IsNot Nothing AndAlso list_matrevalidadas.Count > 0 Then
                    Dim materia_aunque_no_esta_materia_tambien_busca_materia_sustituta As Boolean = False
                    Dim esta_materia_revalidada As Boolean = False

                    Dim ultimo_nivel_anterior As Short = -1
                    Dim ultimo_nivel_actual As Short = -1
                    Dim clave_materia_revalidada As String = ""

                    ' A per-subject normal revalidation key in DT takes precedence over choosing
                    ' among list entries.
                    clave_materia_revalidada = Regresa_Clave_Materia_Revalidacion_Normal(DT, cve_materia)
                    If clave_materia_revalidada <> "" Then
                        ' edo_materia here is this method's own ByVal copy, so the state change is
                        ' not seen by the caller; only the found-list update and the returned key
                        ' matter.
                        Actualiza_List_Mat_Revalidadas_Encontrada(cve_materia, DS_kardex, clave_materia_revalidada, edo_materia, esta_materia_revalidada, list_mat_revalidadas_encontrada, clave_tipo_materia)
                    Else
                        clave_materia_revalidada = Busca_Clave_Regresar_Revalidacion(cve_materia, ultimo_plan, carrera, DS_kardex, DT_MateriasxPlanEstudios, ultimo_nivel_actual, ultimo_nivel_anterior, list_matrevalidadas, edo_materia, esta_materia_revalidada, list_mat_revalidadas_encontrada)
                    End If

                    ' This may be "" when the list has no entry for the subject under ultimo_plan,
                    ' which is distinct from "-1".
                    Return clave_materia_revalidada
                End If
                Return "-1"

            Case TIPO_MODALIDAD_PRE.NORMAL
                Return cve_materia

            Case Else
                Return cve_materia
        End Select
    End Function
End Class
