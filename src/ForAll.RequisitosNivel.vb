' Builds pre-enrollment records from query rows and decides, case by case, whether a student may
' take a course at an advanced level, using counts, an average and release flags read from stored
' procedures. Valida_Materia_x_Caso_Alumno_v2 is the public entry point: it picks a rule path by
' CASO_ALUMNO_ADELANTADO, and in the NIVEL_10 case it falls back to the level-9 rules when
' ValidaRequisitosNivel10 returns the text "checar hacia atras". Results travel as message
' strings, where empty means the check passed, along with a ByRef CASOS_2013 status. Each database
' helper opens and closes the SqlConnection it receives, so that connection must be closed when
' the helper is called, because Open throws on a connection that is already open.
Imports System.Data.SqlClient
Partial Public Class ForAll

    Private Function Genera_lista_mat_pre_inscritas(ByVal DT_Pre_Inscritas As DataTable, ByVal list_mat_preinscritas As ArrayList, ByRef bandera_preinscritas_autorizadas As Short, ByVal list_materias As ArrayList, _
                                                    ByVal DT_ClavesxTiposMaterias As DataTable) As ArrayList
        ' The list is ByVal, so this new list never reaches the caller's variable. The caller gets
        ' the result only through the return value, and the caller's own list is left untouched.
        list_mat_preinscritas = New ArrayList
        Dim obj_mat_pre_inscrita_a As MAT_PRE_INSCRITAA
        ' These defaults are overwritten on every row, so each row's values come only from that
        ' row and not from the row before it.
        Dim id_tipo_modalidad_pre As TIPO_MODALIDAD_PRE = TIPO_MODALIDAD_PRE.NO_ESPECIFICADO
        Dim id_tipoelectivalibre As ELECTIVA_LIBRE = ELECTIVA_LIBRE.NO_APLICA
        Dim id_tipoMateria As TIPOS_MATERIAS = TIPOS_MATERIAS.OBLIGATORIA
        Dim clave_materia As String = ""
        ' Rows are turned into MAT_PRE_INSCRITAA objects in table order. Columns that are read
        ' without a DBNull check (fecha, autorizo, num_oportunidad, nivel_materia and others) must
        ' hold values, or the implicit conversion throws out of this method.
        For Each ROW As DataRow In DT_Pre_Inscritas.Rows
            ' A null modality becomes NO_ESPECIFICADO. That value is not NORMAL, so the row then
            ' takes its clave from clave_materia_revalidacion_normal below.
            If ROW("id_tipo_modalidad") Is DBNull.Value Then
                id_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.NO_ESPECIFICADO
            Else
                ' The column value is converted implicitly to the enum. A number with no matching
                ' member is still stored as is.
                id_tipo_modalidad_pre = ROW("id_tipo_modalidad")
            End If
            Dim tipo_materia As TIPOMATERIAS
            ' A null type becomes NO_VALIDO and a null elective type becomes NO_APLICA. This way,
            ' missing columns never stop the record from being built.
            If ROW("tipo_materia") Is DBNull.Value Then tipo_materia = TIPOMATERIAS.NO_VALIDO Else tipo_materia = ROW("tipo_materia")
            If ROW("id_tipo_electiva") Is DBNull.Value Then id_tipoelectivalibre = ELECTIVA_LIBRE.NO_APLICA Else id_tipoelectivalibre = ROW("id_tipo_electiva")

            ' The type is looked up once per row by course key. It is stored separately from the
            ' tipo_materia column value.
            id_tipoMateria = RegresaClaveTipoMateria(DT_ClavesxTiposMaterias, ROW("clave_materia"))
            ' Only NORMAL rows keep their own key as the effective key. For example, a row with
            ' modality NORMAL, clave 1234 and revalidation key 5678 gets 1234, while the same row
            ' with any other modality gets 5678.
            If id_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.NORMAL Then
                clave_materia = ROW("clave_materia")
            Else
                clave_materia = ROW("clave_materia_revalidacion_normal")
            End If
            'completa la materia pre_inscrita_a
            obj_mat_pre_inscrita_a = New MAT_PRE_INSCRITAA(ROW("clave_materia"), _
                                            ROW("fecha"), ROW("autorizo"), Regresa_Area_Materia(ROW("clave_materia"), list_materias), _
                                            clave_materia, id_tipo_modalidad_pre, ROW("num_oportunidad"), _
                                            ROW("nivel_materia"), tipo_materia, ROW("id_edo_preinscripcion"), "X", _
                                            id_tipoelectivalibre, ROW("clave_materia_revalidacion_normal"), id_tipoMateria, ROW("incluyente"), ROW("modular"))
            'agregar el objeto mat_pre_inscrita_a al list_mat_pre_inscritas
            list_mat_preinscritas.Add(obj_mat_pre_inscrita_a)
            'verifica si hay materias autorizadas en pre-inscripcion para el alumno
            If ROW("id_edo_preinscripcion") = 1 Then bandera_preinscritas_autorizadas = ROW("id_edo_preinscripcion")
        Next
        ' bandera_preinscritas_autorizadas is set to 1 when any row has id_edo_preinscripcion 1.
        ' Otherwise it keeps whatever value the caller passed, because it is never reset here.
        Return list_mat_preinscritas
    End Function
    ''' <summary>
    ''' Finds the area of a course by a linear scan of list_materias. Every element must be a
    ''' MATERIAS, or DirectCast throws InvalidCastException.
    ''' </summary>
    Private Function Regresa_Area_Materia(ByVal clave_materia As String, ByVal list_materias As ArrayList) As AREAS
        ' A missing list and a key that is not found both give AREAS.ART. Callers therefore cannot
        ' tell "not found" apart from a real ART course.
        If Not list_materias Is Nothing Then
            For Each obj_elemento As Object In list_materias
                Dim obj_materia As MATERIAS = DirectCast(obj_elemento, MATERIAS)
                ' When a key appears more than once, the first match in list order wins.
                If obj_materia.clave_materia = clave_materia Then Return obj_materia.area
            Next
        Else
            Return AREAS.ART
        End If
        Return AREAS.ART
    End Function
    ''' <summary>
    ''' Runs the pre-enrollment stored procedure for one student, cycle, period, plan, program and
    ''' cohort. It returns the DataSet only when its first table has at least one row. An empty
    ''' result or any exception gives Nothing.
    ''' </summary>
    Public Function Consulta_Materias_Pre_Inscritas_BD(ByVal clave_unica As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal sqlconection As SqlClient.SqlConnection, _
                                                       ByVal plan As Short, ByVal carrera As String, ByVal generacion As Short) As DataSet
        Dim DS_pre_inscrita As New DataSet

        Dim DA_Pre = New SqlDataAdapter("Consulta_Materias_Pre_Inscritas2", sqlconection)
        ' clave_unica is a String sent to an Int parameter, so it is converted when the command
        ' runs. A non-numeric key fails inside Fill, and the Catch turns that failure into
        ' Nothing.
        DA_Pre.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7)).Value = clave_unica
        DA_Pre.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9)).Value = cicloEscolar.Ciclo
        DA_Pre.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2)).Value = cicloEscolar.Periodo

        DA_Pre.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4)).Value = plan
        DA_Pre.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3)).Value = carrera
        DA_Pre.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4)).Value = generacion

        ' CommandTimeout is in seconds, so 20000 lets the procedure run for more than five hours
        ' before it times out.
        DA_Pre.SelectCommand.CommandTimeout = 20000
        DA_Pre.SelectCommand.CommandType = CommandType.StoredProcedure
        Try
            ' If the connection is already open, Open throws, and the Catch path returns Nothing.
            ' The Close at the end of the method then still runs on that connection.
            sqlconection.Open()
            DA_Pre.Fill(DS_pre_inscrita)
            DA_Pre.Dispose()
            sqlconection.Close()
            ' Only a first table with rows counts as success. A DataSet whose later tables hold
            ' rows but whose first table is empty is discarded.
            If Not DS_pre_inscrita Is Nothing Then
                If DS_pre_inscrita.Tables.Count > 0 Then
                    If DS_pre_inscrita.Tables(0).Rows.Count > 0 Then Return DS_pre_inscrita
                End If
            End If
            If Not DS_pre_inscrita Is Nothing Then
                DS_pre_inscrita.Dispose()
                DS_pre_inscrita = Nothing
            End If
        Catch ex As Exception
            If Not DS_pre_inscrita Is Nothing Then
                DS_pre_inscrita.Dispose()
                DS_pre_inscrita = Nothing
            End If
        End Try
        ' Reached after an empty result or an exception. Disposing the adapter a second time and
        ' closing an already closed connection are harmless here.
        DA_Pre.Dispose()
        sqlconection.Close()
        Return DS_pre_inscrita
    End Function
    ''' <summary>
    ''' Decides whether a level's requirements are met from four scalars, read from the first row of
    ''' tables 0 to 3. On the last level, it passes when nivelxGeneracion is above nivel, or when
    ''' promedio is at least 8 and obligatorias plus tomadas reach x_nivel. On any other level,
    ''' promedio above 9 needs that same sum, and otherwise obligatorias alone must reach x_nivel.
    ''' </summary>
    Private Function ValidaRequisitosNivel9_V2(ByVal str_clave_local As String, ByVal str_carrera_local As String, _
                                               ByVal str_plan_local As String, ByVal str_ciclo_inscripcion_local As String, _
                                               ByVal str_periodo_inscripcion_local As String, ByVal generacion As Short, _
                                               ByVal nivel As Short, ByVal sqlconexion As SqlClient.SqlConnection, ByVal OBJ_ULTIMO_NIVEL As Valida_Ultimo_Nivel.UltimoNivel, ByVal nivelxGeneracion As Short) As Boolean
        Dim existe_ultimo As Boolean = False
        ' Which rule set applies depends on whether this level is the last one for the program and
        ' plan. This call, and the query that follows it, sit outside the Try, so their exceptions
        ' propagate to the caller.
        If OBJ_ULTIMO_NIVEL.Es_Ultimo_Nivel(nivel, str_carrera_local, str_plan_local, sqlconexion) Then
            existe_ultimo = True
        End If

        Dim ds_requisitos_nivel_9 As DataSet = Regresa_Requisitos_Nivel_9_BD(str_clave_local, str_carrera_local, str_plan_local, str_ciclo_inscripcion_local, str_periodo_inscripcion_local, generacion, nivel, sqlconexion)
        Try
            If Not ds_requisitos_nivel_9 Is Nothing Then
                ' A table with no rows leaves its value at 0. When x_nivel is 0, every count
                ' comparison below passes.
                Dim num_rows_x_nivel As Short = 0
                Dim num_rows_y_obligatorias As Short = 0
                Dim num_rows_x_tomadas As Short = 0
                Dim promedio As Double = 0.0
                If ds_requisitos_nivel_9.Tables(0).Rows.Count > 0 Then
                    ' Item(0) is converted implicitly to Short. A value above 32767 overflows, and
                    ' the Catch turns that into False.
                    num_rows_x_nivel = ds_requisitos_nivel_9.Tables(0).Rows(0).Item(0)
                End If
                If ds_requisitos_nivel_9.Tables(1).Rows.Count > 0 Then
                    num_rows_y_obligatorias = ds_requisitos_nivel_9.Tables(1).Rows(0).Item(0)
                End If
                If ds_requisitos_nivel_9.Tables(2).Rows.Count > 0 Then
                    num_rows_x_tomadas = ds_requisitos_nivel_9.Tables(2).Rows(0).Item(0)
                End If
                If ds_requisitos_nivel_9.Tables(3).Rows.Count > 0 Then
                    promedio = ds_requisitos_nivel_9.Tables(3).Rows(0).Item(0)
                End If
                ' Worked example with x_nivel 6, obligatorias 4, tomadas 2 and promedio 8.5. On
                ' the last level, 4 + 2 = 6 is not below 6, so the result is True. On another
                ' level, 8.5 is not above 9, and 4 is below 6, so the result is False.
                If existe_ultimo Then
                    If nivelxGeneracion > nivel Then
                        Return True
                    ElseIf promedio >= 8 Then
                        If Not (num_rows_y_obligatorias + num_rows_x_tomadas) < num_rows_x_nivel Then Return True
                    End If
                Else
                    ' The comparison is strict, so a promedio of exactly 9 uses the
                    ' obligatorias-only rule.
                    If promedio > 9 Then
                        If Not (num_rows_y_obligatorias + num_rows_x_tomadas) < num_rows_x_nivel Then Return True
                    Else
                        If Not num_rows_y_obligatorias < num_rows_x_nivel Then Return True
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
        ' Reached when the DataSet is Nothing, when no rule passes, or when any table is missing
        ' or a value fails to convert.
        Return False
    End Function
    ''' <summary>
    ''' Wraps the level-9 V2 check in a message. It returns an empty string when the requirements
    ''' are met, a message naming the level when they are not, and a generic error text if anything
    ''' throws.
    ''' </summary>
    Private Function Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_9_V2(ByVal nombre_materia_tmp As String, ByVal clave_materia As String, _
                                                                           ByVal nivel_materia As Short, _
                                                                           ByVal nivel_adelantar As Short, ByVal total_materiasxnivel As Short, _
                                                                           ByVal list_mat_preinscritas As ArrayList, ByRef obj_casos_2013 As CASOS_2013, _
                                                                           ByVal DT_Ingles As DataTable, ByVal clave_unica As String, ByVal carrera As String, _
                                                                           ByVal plan As Short, ByVal ciclo_inscripcion As String, ByVal periodo_inscripcion As String, _
                                                                           ByVal generacion As Short, ByVal sqlconexion As SqlClient.SqlConnection, _
                                                                           ByVal OBJ_ULTIMO_NIVEL As Valida_Ultimo_Nivel.UltimoNivel, ByVal nivelxGeneracion As Short) As String
        ' [ERROR] becomes -1 only in the Catch. That happens when the query or the last-level
        ' lookup throws, because ValidaRequisitosNivel9_V2 does not catch those two calls itself.
        Dim [ERROR] As Short = 0
        Dim str_error_requisitos_nivel_9 As String
        Try
            Dim req_a_nivel9_tomados As Boolean = ValidaRequisitosNivel9_V2(clave_unica, carrera, plan, _
                                                   ciclo_inscripcion, periodo_inscripcion, _
                                                   generacion, nivel_materia, sqlconexion, OBJ_ULTIMO_NIVEL, nivelxGeneracion)
            ' On failure, the status is set to REQUISITO_TODAS_NIVEL. For example, nivel_materia 9
            ' gives "No cumples los requisitos para llevar NIVEL 9".
            If Not req_a_nivel9_tomados Then
                obj_casos_2013 = CASOS_2013.REQUISITO_TODAS_NIVEL
                str_error_requisitos_nivel_9 = "No cumples los requisitos para llevar NIVEL " & nivel_materia.ToString
                Return str_error_requisitos_nivel_9
            Else
                ' On success, obj_casos_2013 is not touched and keeps the value the caller passed
                ' in.
                str_error_requisitos_nivel_9 = ""
            End If
        Catch ex As Exception
            [ERROR] = -1
        End Try

        If [ERROR] = -1 Then
            Return "Error al validar los requisitos"
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Public entry point that validates one course for one student according to the case chosen by
    ''' the caller. It returns an empty string when the course is allowed, and otherwise the first
    ''' failure message the selected branch produces.
    ''' </summary>
    Public Function Valida_Materia_x_Caso_Alumno_v2(ByVal obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO, _
                                                 ByVal list_mat_preinscritas As ArrayList, _
                                                 ByVal nombre_materia_tmp As String, ByVal clave_materia As String, _
                                                 ByVal nivel_materia As Short, ByVal nivel_adelantar As Short, _
                                                 ByVal str_lista_excepciones_adelantadas As String, ByVal total_materiasxnivel As Short, _
                                                 ByVal cadena As String, ByVal list_matinscritas As ArrayList, _
                                                 ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable, ByVal clave_unica As String, ByVal carrera As String, ByVal plan As Short, _
                                                 ByVal ciclo_inscripcion As String, ByVal periodo_inscripcion As String, _
                                                 ByVal generacion As Short, ByVal DT_KARDEX As DataTable, ByVal conexion As String, ByVal OBJ_ULTIMO_NIVEL As Valida_Ultimo_Nivel.UltimoNivel, ByVal nivel_a_llevar As Short, ByVal tipo_ingreso As TINGRESO, _
                                                 ByVal sqlconexion As SqlClient.SqlConnection, ByVal facultad As String, ByVal list_materias As ArrayList, ByVal nivelxGeneracion As Short, _
                                                 ByVal clave_tipo_materia As TIPOS_MATERIAS) As String
        Dim str_error As String = ""
        ' Students whose entry type is INTERCAMBIO or MOVILIDAD_JALVIVIO skip every check and
        ' always get an empty string.
        If tipo_ingreso = TINGRESO.INTERCAMBIO OrElse tipo_ingreso = TINGRESO.MOVILIDAD_JALVIVIO Then Return str_error
        Select Case obj_caso_alumno_adelantado
            Case CASO_ALUMNO_ADELANTADO.NINGUNO
                Valida_Caso_Ninguno(list_mat_preinscritas, str_error, nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, cadena, list_matinscritas, obj_casos_2013, DT_Ingles, clave_tipo_materia)
                Return str_error
            ' APARTIR_NIVEL_3 and NIVEL_CASI_9 share one validator. The case value itself is
            ' passed along, so that validator can tell the two apart.
            Case CASO_ALUMNO_ADELANTADO.APARTIR_NIVEL_3, CASO_ALUMNO_ADELANTADO.NIVEL_CASI_9
                Valida_Caso_Apartir_Nivel_3(list_mat_preinscritas, str_error, nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, cadena, list_matinscritas, obj_casos_2013, DT_Ingles, DT_KARDEX, clave_unica, carrera, plan, generacion, sqlconexion, facultad, ciclo_inscripcion, periodo_inscripcion, obj_caso_alumno_adelantado, nivelxGeneracion, tipo_ingreso, clave_tipo_materia)
                Return str_error
            ' Unlike the branches above, this branch does not return directly. It falls through to
            ' the final Return str_error.
            Case CASO_ALUMNO_ADELANTADO.NIVEL_9
                Valida_Caso_Apartir_Nivel_9(list_mat_preinscritas, str_error, nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, cadena, list_matinscritas, obj_casos_2013, DT_Ingles, clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion, DT_KARDEX, sqlconexion, obj_caso_alumno_adelantado, clave_tipo_materia)
            Case CASO_ALUMNO_ADELANTADO.NIVEL_10
                ' Valida_Caso_Nivel_10 also sets obj_casos_2013 to ERROR when it returns the
                ' signal text, since that text is non-empty; the signal clears both, and only the
                ' calls in this branch can change them afterwards. nivelxGeneracion is passed
                ' ByRef and is used as nivel_adelantar in ValidaRequisitosNivel10.
                If Valida_Caso_Nivel_10(str_error, nivel_materia, cadena, obj_casos_2013, clave_unica, carrera, plan, generacion, sqlconexion, Regresa_Area_Materia(clave_materia, list_materias), nivelxGeneracion) = "checar hacia atras" Then
                    ' Clearing both the message and the status means the fallback checks below
                    ' start from a passing state and do not inherit the level-10 signal.
                    str_error = ""
                    obj_casos_2013 = CASOS_2013.TODO_BIEN
                    ' Replacing the object affects only this method's copy, because the parameter
                    ' is ByVal, so the caller's instance is unchanged. ValidaRequisitosNivel10
                    ' takes nivelxGeneracion ByVal, so the value used below is still the caller's
                    ' original.
                    OBJ_ULTIMO_NIVEL = New Valida_Ultimo_Nivel.UltimoNivel
                    ' When the next level up is the last one, the V2 level-9 rules decide the
                    ' course, using nivelxGeneracion.
                    If OBJ_ULTIMO_NIVEL.Es_Ultimo_Nivel(nivel_materia + 1, carrera, plan, sqlconexion) Then
                        Valida_Caso_Apartir_Nivel_9_V2(list_mat_preinscritas, str_error, nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, cadena, list_matinscritas, obj_casos_2013, DT_Ingles, clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion, sqlconexion, OBJ_ULTIMO_NIVEL, nivelxGeneracion)
                    Else
                        ' Otherwise, the older level-9 rules run only up to nivel_a_llevar. For
                        ' example, with nivel_materia 8 and nivel_a_llevar 7, nothing is checked
                        ' and the course passes with an empty string.
                        If nivel_materia <= nivel_a_llevar Then
                            Valida_Caso_Apartir_Nivel_9(list_mat_preinscritas, str_error, nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, cadena, list_matinscritas, obj_casos_2013, DT_Ingles, clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion, DT_KARDEX, sqlconexion, obj_caso_alumno_adelantado, clave_tipo_materia)
                        End If
                    End If
                End If
            Case CASO_ALUMNO_ADELANTADO.APARTIR_NIVEL_9
                ' The Boolean that V2 returns is ignored here. Its message is what reaches
                ' str_error, and the subject limit check runs afterwards whatever that message is.
                Valida_Caso_Apartir_Nivel_9_V2(list_mat_preinscritas, str_error, nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, cadena, list_matinscritas, obj_casos_2013, DT_Ingles, clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion, sqlconexion, OBJ_ULTIMO_NIVEL, nivelxGeneracion)
                Valida_LIMITE_MATERIAS(list_mat_preinscritas, str_error, cadena, list_matinscritas, obj_casos_2013)
            ' NIVEL_5, NIVEL_6 and any case value not listed run no checks, so they return an
            ' empty string.
            Case CASO_ALUMNO_ADELANTADO.NIVEL_5
            Case CASO_ALUMNO_ADELANTADO.NIVEL_6
        End Select

        Return str_error
    End Function
    ''' <summary>
    ''' Runs the V2 level-9 check only for the "preinscritas" list. It returns True exactly when the
    ''' resulting message is empty.
    ''' </summary>
    Private Function Valida_Caso_Apartir_Nivel_9_V2(ByVal list_mat_preinscritas As ArrayList, _
                                                 ByRef [error] As String, ByVal nombre_materia_tmp As String, _
                                                 ByVal clave_materia As String, ByVal nivel_materia As Short, _
                                                 ByVal nivel_adelantar As Short, ByVal total_materiasxnivel As Short, _
                                                 ByVal cadena As String, ByVal list_matinscritas As ArrayList, _
                                                 ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable, ByVal clave_unica As String, ByVal carrera As String, ByVal plan As Short, _
                                                 ByVal ciclo_inscripcion As String, ByVal periodo_inscripcion As String, _
                                                 ByVal generacion As Short, _
                                                 ByVal sqlconexion As SqlClient.SqlConnection, ByVal OBJ_ULTIMO_NIVEL As Valida_Ultimo_Nivel.UltimoNivel, ByVal nivelxGeneracion As Short) As Boolean
        ' For any other cadena, [error] keeps the value the caller passed, so the result reflects
        ' that earlier message.
        If cadena = "preinscritas" Then
            [error] = Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_9_V2(nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, list_mat_preinscritas, obj_casos_2013, DT_Ingles, clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion, sqlconexion, OBJ_ULTIMO_NIVEL, nivelxGeneracion)
        End If
        If [error] = "" Then Return True Else Return False
    End Function
    ''' <summary>
    ''' Reports whether any pre-enrolled course has this key. Keys are compared as numbers through
    ''' ClaveMateria, and a Nothing list or an empty list gives False.
    ''' </summary>
    Public Function Esta_PreInscrita_Revalidando(ByVal clave_materia As Integer, ByVal list_mat_preinscritas As ArrayList) As Boolean
        If Not list_mat_preinscritas Is Nothing Then
            If list_mat_preinscritas.Count > 0 Then
                ' The loop bound is converted to Short, so a list with more than 32768 entries
                ' throws OverflowException before the scan starts.
                For i As Short = 0 To list_mat_preinscritas.Count - 1
                    Dim obj_mat_pre As MAT_PRE_INSCRITAA = DirectCast(list_mat_preinscritas(i), MAT_PRE_INSCRITAA)
                    If obj_mat_pre.ClaveMateria = clave_materia Then Return True
                Next
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Looks for clave_materia_revalidada in the clave_materia column. The Boolean results are
    ''' converted to the declared String type, so callers receive "True" or "False".
    ''' </summary>
    Public Function Revalida_Electiva_Complementaria(ByVal DT_Revalida_Electiva_Complementaria As DataTable, ByVal clave_materia_revalidada As String) As String
        If Not DT_Revalida_Electiva_Complementaria Is Nothing Then
            If DT_Revalida_Electiva_Complementaria.Rows.Count > 0 Then
                For i As Short = 0 To DT_Revalida_Electiva_Complementaria.Rows.Count - 1
                    ' The first matching row ends the search. A table that is Nothing or has no
                    ' rows gives "False".
                    If DT_Revalida_Electiva_Complementaria.Rows(i)("clave_materia") = clave_materia_revalidada Then
                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Works the same way as Revalida_Electiva_Complementaria, against the profundización table. It
    ''' also returns "True" or "False" as text.
    ''' </summary>
    Public Function Revalida_Electiva_Profundizacion(ByVal DT_Revalida_Electiva_Profundizacion As DataTable, ByVal clave_materia_revalidada As String) As String
        If Not DT_Revalida_Electiva_Profundizacion Is Nothing Then
            If DT_Revalida_Electiva_Profundizacion.Rows.Count > 0 Then
                For i As Short = 0 To DT_Revalida_Electiva_Profundizacion.Rows.Count - 1
                    If DT_Revalida_Electiva_Profundizacion.Rows(i)("clave_materia") = clave_materia_revalidada Then Return True
                Next
            End If
        End If
        Return False
    End Function
    Public Function Valida_Caso_Nivel_10(ByRef [error] As String, ByVal nivel_materia As Short, ByVal cadena As String, _
                                          ByRef obj_casos_2013 As CASOS_2013, ByVal clave_unica As String, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short, _
                                          ByVal sqlconexion As SqlClient.SqlConnection, ByVal area As Short, ByRef nivelxGeneracion As Short) As String
        ' For any other cadena, [error] is not recomputed, and the status reflects the value the
        ' caller passed in.
        If cadena = "preinscritas" Then
            [error] = ValidaRequisitosNivel10(clave_unica, carrera, plan, generacion, nivel_materia, sqlconexion, area, nivelxGeneracion)
        End If
        If [error] = "" Then
            obj_casos_2013 = CASOS_2013.TODO_BIEN
        Else
            obj_casos_2013 = CASOS_2013.ERROR
        End If
        Return [error]
    End Function
    ''' <summary>
    ''' Returns an empty string when the level-10 requirements are met and a message when they are
    ''' not. It returns "checar hacia atras" when nivel is not the program's last level, which tells
    ''' the caller to apply the level-9 rules instead.
    ''' </summary>
    Private Function ValidaRequisitosNivel10(ByVal str_clave_local As String, ByVal str_carrera_local As String, ByVal str_plan_local As String, _
                                              ByVal generacion As Short, ByVal nivel As Short, ByVal sqlconexion As SqlClient.SqlConnection, ByVal area As Short, ByVal nivel_adelantar As Short) As String
        Dim existe_ultimo As Boolean = False
        Dim str_error As String = ""
        Dim obj_ultimo_nivel As New Valida_Ultimo_Nivel.UltimoNivel
        If obj_ultimo_nivel.Es_Ultimo_Nivel(nivel, str_carrera_local, str_plan_local, sqlconexion) Then
            existe_ultimo = True
        End If
        'True es estamos en el ultimo nivel
        If existe_ultimo Then
            ' nivel_adelantar, and not nivel, is sent as the procedure's @nivel parameter. Any
            ' database failure message is returned right away.
            Dim ds_requisitos_nivel_10 As DataSet = Regresa_Requisitos_Nivel_10_BD(str_clave_local, str_carrera_local, str_plan_local, generacion, nivel_adelantar, sqlconexion, str_error)
            If str_error <> "" Then Return str_error
            Try
                If Not ds_requisitos_nivel_10 Is Nothing Then
                    Dim num_rows_x_nivel As Short = 0
                    Dim num_rows_y_obligatorias As Short = 0
                    Dim num_rows_x_tomadas As Short = 0
                    Dim SS_cubierto As Boolean = False
                    Dim PP_cubierta As Boolean = False
                    ' Here the pending count is the number of rows in the table, unlike the
                    ' level-9 check, which reads a single count value.
                    If ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows.Count > 0 Then num_rows_x_nivel = ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows.Count
                    ' Whenever pending courses exist, the method returns inside this block. That
                    ' means the service checks below run only when the pending table is empty.
                    If num_rows_x_nivel > 0 Then
                        Dim str_niveles As String = ""
                        Dim Bandera_requisitos As Boolean = True
                        ' When nivel_adelantar is above nivel, only courses below level IX are
                        ' reported. All names are joined with ",  ", e.g. rows A, B, C give
                        ' "A,  B,  C".
                        If nivel_adelantar > nivel Then Bandera_requisitos = False
                        For i As Short = 0 To ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows.Count - 1
                            ' The first row has its own branch so that, in the unfiltered case,
                            ' the list does not start with a separator.
                            If i = 0 Then
                                If Not Bandera_requisitos Then
                                    If ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows(i).Item("nivel") < ForAll.NIVELES.IX Then
                                        str_niveles = ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows(i).Item("nombre")
                                    End If
                                Else
                                    str_niveles = ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows(i).Item("nombre")
                                End If
                            Else
                                If Not Bandera_requisitos Then
                                    If ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows(i).Item("nivel") < ForAll.NIVELES.IX Then
                                        ' Skipped rows can leave str_niveles empty. For example,
                                        ' pending rows A at level X, B at level VII and C at level
                                        ' VIII, when filtered, give "B,  C", because A is dropped
                                        ' and B gets no separator in front of it.
                                        str_niveles = If(str_niveles = "", "", str_niveles & ",  ") & ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows(i).Item("nombre")
                                    End If
                                Else
                                    str_niveles = str_niveles & ",  " & ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.MAT_FALTAN_LLEVAR).Rows(i).Item("nombre")
                                End If
                            End If
                        Next
                        ' If filtering removed every row, the result is an empty string, and the
                        ' service checks below are skipped for this student.
                        If str_niveles <> "" Then
                            Return "Faltan materias requisito por cursar: " & str_niveles
                        Else
                            Return ""
                        End If
                    End If
                    ' The service checks apply only when the area value is 0. That value comes
                    ' from Regresa_Area_Materia in the caller.
                    If area = 0 Then
                        If ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.SS_LIBERADO).Rows.Count > 0 Then
                            ' Item(0) is converted implicitly to Boolean. A DBNull in that cell
                            ' throws and ends up at the Catch message.
                            SS_cubierto = ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.SS_LIBERADO).Rows(0).Item(0)
                        End If
                        If Not SS_cubierto Then
                            ' The Prácticas check runs only after Servicio Social is confirmed, so
                            ' at most one of these two messages is returned.
                            Return "Es requisito tener liberado el Servicio Social."
                        Else
                            If ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.PP_LIBERADA).Rows.Count > 0 Then
                                PP_cubierta = ds_requisitos_nivel_10.Tables(TAB_REQU_NIV_10.PP_LIBERADA).Rows(0).Item(0)
                            End If
                            If Not PP_cubierta Then
                                Return "Es requisito tener liberadas las Prácticas Profesionales."
                            End If
                        End If
                    End If
                    Return ""
                End If
            Catch ex As Exception
                ' Any missing table or failed conversion in the block above lands here.
                Return "No fué posible validar requisitos."
            End Try
        Else
            Return "checar hacia atras"
        End If
        ' Reached when the query returned Nothing without setting an error, which happens when
        ' Fill produced no tables at all.
        Return "No fué posible validar requisitos."
    End Function
    ''' <summary>
    ''' Runs the level-10 requirements procedure. It returns the DataSet when at least one table
    ''' came back, and Nothing otherwise. [error] is written only when an exception occurs, so an
    ''' empty result leaves it unchanged.
    ''' </summary>
    Public Function Regresa_Requisitos_Nivel_10_BD(ByVal str_clave_local As String, ByVal str_carrera_local As String, ByVal str_plan_local As String, ByVal generacion As Short, ByVal nivel As Short, ByVal sqlconexion As SqlConnection, ByRef [error] As String) As DataSet
        Dim DS_Requisitos As New DataSet
        Dim DA_Requisitos As New SqlDataAdapter("Regresa_Requisitos_Nivel_10", sqlconexion)
        DA_Requisitos.SelectCommand.CommandTimeout = 20000
        DA_Requisitos.SelectCommand.CommandType = CommandType.StoredProcedure

        DA_Requisitos.SelectCommand.Parameters.Add(New SqlParameter("@cve_unica", SqlDbType.Int, 7))
        ' String values for @cve_unica and @plan are converted to Int when the command runs. A
        ' non-numeric value fails inside Fill and sets the error message.
        DA_Requisitos.SelectCommand.Parameters("@cve_unica").Value = str_clave_local

        DA_Requisitos.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        DA_Requisitos.SelectCommand.Parameters("@carrera").Value = str_carrera_local

        DA_Requisitos.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        DA_Requisitos.SelectCommand.Parameters("@plan").Value = str_plan_local

        DA_Requisitos.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        DA_Requisitos.SelectCommand.Parameters("@generacion").Value = generacion

        DA_Requisitos.SelectCommand.Parameters.Add(New SqlParameter("@nivel", SqlDbType.Int, 2))
        DA_Requisitos.SelectCommand.Parameters("@nivel").Value = nivel
        Try
            sqlconexion.Open()
            DA_Requisitos.Fill(DS_Requisitos)
            ' Tables are not counted against what the caller reads. The caller indexes them by
            ' TAB_REQU_NIV_10, and a missing table throws there.
            If Not DS_Requisitos Is Nothing Then
                If DS_Requisitos.Tables.Count > 0 Then
                    sqlconexion.Close()
                    If Not DA_Requisitos Is Nothing Then
                        DA_Requisitos.Dispose()
                        DA_Requisitos = Nothing
                    End If
                    Return DS_Requisitos
                End If
            End If
        Catch ex As Exception
            [error] = "Ocurrió un error al validar los requisitos."
        End Try
        ' Closes the connection on the empty and failure paths, so the caller's connection is left
        ' closed either way.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Turns a level into the last level of its matching cut, by taking the final entry of the
    ''' first matching row's comma list. For example, "7, 8, 9" gives 9, and "9" gives 9. With no
    ''' match, nivel_llevar comes back unchanged and encontro_corte is not touched.
    ''' </summary>
    Public Function Regresa_Nivel_Ultimo_Corte(ByVal nivel_llevar As Short, ByVal carrera As String, ByVal plan As Short, ByRef encontro_corte As Boolean, ByVal sqlconexion As SqlClient.SqlConnection) As Short
        Dim dt_nivel_ultimo_corte As DataTable = Regresa_Nivel_Ultimo_Corte_TE(nivel_llevar, carrera, plan, sqlconexion)
        If Not dt_nivel_ultimo_corte Is Nothing Then
            If dt_nivel_ultimo_corte.Rows.Count > 0 Then
                Dim str_niveles As String = dt_nivel_ultimo_corte.Rows(0).Item("niveles")
                If str_niveles.IndexOf(",") <> -1 Then
                    ' The text after the last comma is trimmed and converted implicitly to Short.
                    ' A non-numeric entry throws out of this method, because there is no Try here.
                    nivel_llevar = str_niveles.Substring(str_niveles.LastIndexOf(",") + 1).Trim
                Else
                    nivel_llevar = str_niveles.Trim
                End If
                encontro_corte = True
            End If
        End If
        Return nivel_llevar
    End Function
    ''' <summary>
    ''' Loads the cut rows whose niveles list contains the given level for the program and plan. It
    ''' returns Nothing when no row matches or when the query fails.
    ''' </summary>
    Private Function Regresa_Nivel_Ultimo_Corte_TE(ByVal nivel_llevar As Short, ByVal carrera As String, ByVal plan As Short, ByVal sqlconexion As SqlClient.SqlConnection) As DataTable
        Dim DT_NIVEL_ULTIMO As New DataTable
        Dim str_obtener_ultimo_nivel As String
        ' The level is matched as a whole entry of the comma list niveles, so level 1 does not
        ' match 10 or 11. If several rows match, Regresa_Nivel_Ultimo_Corte uses only the first,
        ' and with no ORDER BY the server decides which row that is.
        str_obtener_ultimo_nivel = " select nc.*  from PlanesCarrerasxCorte pc left join NivelesCorte nc on pc.id_nivel_corte = nc.id_nivel_corte " & _
                                 " where ',' + replace(niveles, ' ', '') + ',' Like '%,' + cast( @nivel as varchar(2)) + ',%' " & _
                                 " and clave_carrera = @carrera and clave_plan_estudios = @plan"
        Dim objdataadapter As New SqlDataAdapter(str_obtener_ultimo_nivel, sqlconexion)
        objdataadapter.SelectCommand.CommandType = CommandType.Text
        objdataadapter.SelectCommand.Parameters.Add(New SqlParameter("@nivel", SqlDbType.Int)).Value = nivel_llevar
        ' A Nothing program is sent as an empty string, so the query matches only rows whose
        ' clave_carrera is empty.
        objdataadapter.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.VarChar)).Value = If(carrera, "")
        objdataadapter.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int)).Value = plan
        Try
            sqlconexion.Open()
            objdataadapter.Fill(DT_NIVEL_ULTIMO)
            objdataadapter.Dispose()
            sqlconexion.Close()
            ' An empty result is turned into Nothing so that callers only need one test.
            If Not DT_NIVEL_ULTIMO Is Nothing Then
                If DT_NIVEL_ULTIMO.Rows.Count > 0 Then
                    Return DT_NIVEL_ULTIMO
                End If
            End If
            DT_NIVEL_ULTIMO = Nothing
        Catch ex As Exception
            DT_NIVEL_ULTIMO = Nothing
        End Try
        ' These lines run only on the empty and failure paths, and they release the connection and
        ' adapter there.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        objdataadapter.Dispose()
        Return DT_NIVEL_ULTIMO
    End Function
    ''' <summary>
    ''' Returns True only when the first row's nivel equals nivel_materia. Any later rows are
    ''' ignored, and a table that is Nothing or empty gives False.
    ''' </summary>
    Public Function Valida_NivelServicioSocial(ByVal DT_NivelServicio As DataTable, ByVal nivel_materia As Short) As Boolean
        If Not DT_NivelServicio Is Nothing Then
            If DT_NivelServicio.Rows.Count > 0 Then
                If nivel_materia = DT_NivelServicio.Rows(0).Item("nivel") Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

End Class
