' Rules for one student's subjects, study-plan levels and calendar processes, as part of the
' partial class ForAll. When a subject is passed, the subject-list methods update the list of
' pending requirements, mark the matching "next subject" rows as used, and rebuild the list of
' optional and required subjects. The level helpers read the "orden_niveles" text of a plan row,
' which holds a start and an end level around a dash. The database helpers fill kardex and cycle
' data through ByRef arguments. The calendar helpers map a calendar row's process and process-type
' codes to enums, and only the first matching rule sets the process to run.
Imports Calcular_Ciclo_Periodo.CicloEscolar
Imports Generar_Nivel_Actual
Imports System.Data.SqlClient
Imports InformacionDUI

Partial Public Class ForAll

    ''' <summary>
    ''' Acts only when the "next subject" row comes from an "OPTA" base subject; any other base type
    ''' returns the list unchanged, apart from turning a Nothing list into a new empty one.
    ''' </summary>
    Private Function Modifica_lMaterias_Requisito_y_Obligatorias(ByVal obj_matsig As MAT_SIGUIENTE, ByVal list_mat_opta_oblig As ArrayList, ByVal list_matsiguientes As ArrayList) As ArrayList
        If list_mat_opta_oblig Is Nothing Then
            list_mat_opta_oblig = New ArrayList()
        End If
        ' Modifica las materias que son obligatorias pero que tienen materias requisito, en caso de que tenga.
        If obj_matsig.mtipo_base = "OPTA" Then ' Busca si la materia faltante ya fue puesta en la lista de obligatorias.
            ' Checks whether the subject just taken (mllevada) is already listed as a missing
            ' subject, which decides between adding the next optional subject conditionally and
            ' replacing the listed entry.
            Dim flag_existe As Boolean = False
            For i As Int16 = 0 To list_mat_opta_oblig.Count - 1
                Dim row_mat_falta As MAT_FALTANTES = CType(list_mat_opta_oblig(i), MAT_FALTANTES)
                If row_mat_falta.mfaltante = obj_matsig.mllevada Then
                    flag_existe = True
                    Exit For
                End If
            Next i
            ' Not listed yet: msiguiente is added with state NOC only if
            ' Busca_MateriaSiguiente_Optativa finds it in the next-subject list. Otherwise nothing
            ' is added.
            If Not flag_existe Then
                ' Si es optativa busca si incluye la materia elegida, en esta lista de optativas
                If Busca_MateriaSiguiente_Optativa(obj_matsig.msiguiente, list_matsiguientes) Then
                    ' Agrega la materia optativa encontrada.
                    Dim objMAT_FALTANTES As New MAT_FALTANTES(obj_matsig.msiguiente, obj_matsig.nivel_siguiente, EDOMATERIAS.NOC)
                    list_mat_opta_oblig.Add(objMAT_FALTANTES)
                End If
            Else
                ' Si está la materia obligatoria (requisito), cambia la materia de obligatoria a optativa y agrega la materia optativa, ya que cuando el requisito sea efectuado la agregará de nuevo.
Regresa:
                ' The For bound is fixed when the loop starts, so each RemoveAt shifts the later
                ' items. Jumping back to Regresa restarts the scan from index 0 and removes every
                ' entry for mllevada, not just the first.
                For i As Int16 = 0 To list_mat_opta_oblig.Count - 1
                    Dim row_mat_falta As MAT_FALTANTES = CType(list_mat_opta_oblig(i), MAT_FALTANTES)
                    If row_mat_falta.mfaltante = obj_matsig.mllevada Then
                        list_mat_opta_oblig.RemoveAt(i)
                        GoTo Regresa
                    End If
                Next i
                ' Unlike the branch above, this one adds msiguiente with state NOC without
                ' checking the next-subject list.
                Dim objMAT_FALTANTES As New MAT_FALTANTES(obj_matsig.msiguiente, obj_matsig.nivel_siguiente, EDOMATERIAS.NOC)
                list_mat_opta_oblig.Add(objMAT_FALTANTES)
            End If
        End If
        Return list_mat_opta_oblig
    End Function
    ''' <summary>
    ''' The order matters: requirements are cleared first, then each matching row updates the
    ''' optional/required list in turn. The returned list replaces the one passed in, while the
    ''' requirement and next-subject lists come back through ByRef.
    ''' </summary>
    Public Function Modifica_lMaterias_x_Materia_Aprobada(ByVal clave_materia As String, ByVal edo_materia As EDOMATERIAS, ByVal list_mat_opta_oblig As ArrayList, ByRef list_matrequisito As ArrayList, ByRef list_matsiguientes As ArrayList) As ArrayList
        ' Modifica el contenido de la lista de materias requisito, si existe en la lista es que está cursando, pasó la materia requisito.
        list_matrequisito = Modifica_lista_mat_requisito(clave_materia, list_matrequisito)
        ' Modifica el contenido de las listas list_matsiguientes cambiando el estado de la materia, de cursando a su estado siguiente.
        For i As Int16 = 0 To list_matsiguientes.Count - 1
            Dim objMatSig As MAT_SIGUIENTE = CType(list_matsiguientes(i), MAT_SIGUIENTE)
            ' A row counts only if it refers to this subject and its pasada flag is still False,
            ' so a row already handled by an earlier pass is not applied again.
            If objMatSig.mllevada = clave_materia AndAlso objMatSig.pasada = False Then
                objMatSig.edo_mllevada = edo_materia
                objMatSig.MarcaUsada()
                ' Writes the changed object back into the same slot, so the change is kept in the
                ' list even if MAT_SIGUIENTE is a value type.
                list_matsiguientes(i) = objMatSig
                ' Modifica la lista de requisitos y obligatorias.
                list_mat_opta_oblig = Modifica_lMaterias_Requisito_y_Obligatorias(objMatSig, list_mat_opta_oblig, list_matsiguientes)
            End If
        Next i '--FIN FOR list_matsigientes
        Return list_mat_opta_oblig
    End Function
    ''' <summary>
    ''' Removes every requirement whose mrequisito, converted to text, equals the subject key. For
    ''' example, with requirements A, B, A and the key A, only B is left.
    ''' </summary>
    Private Function Modifica_lista_mat_requisito(ByVal clave_materia As String, ByVal list_matrequisito As ArrayList) As ArrayList
        Try
Regresa:
            ' The GoTo restarts the loop after each removal, because removing an item shifts the
            ' indexes the fixed For bound was computed from.
            For i As Int16 = 0 To list_matrequisito.Count - 1
                Dim mat_requisito As MAT_REQUISITO = CType(list_matrequisito(i), MAT_REQUISITO)
                If CStr(mat_requisito.mrequisito) = clave_materia Then
                    list_matrequisito.RemoveAt(i)
                    GoTo Regresa
                End If
            Next i
        Catch ex As Exception

        End Try
        ' Any exception inside the loop, such as a Nothing list or an item of another type, is
        ' caught with no action, and the list is returned as it stood at that point.
        Return list_matrequisito
    End Function
    ''' <summary>
    ''' Only the passed states AP1, AP2 and AP3 change anything. For any other state, the lists are
    ''' returned without modification.
    ''' </summary>
    Public Function Regresa_Lista_Materias_Optativas_Obligatorias(ByVal clave_materia As String, ByVal edo_materia As EDOMATERIAS, ByVal list_mat_opta_oblig As ArrayList, ByRef list_matrequisito As ArrayList, ByRef list_matsiguientes As ArrayList) As ArrayList
        ' Modifica el contenido de las listas list_matrequisito y la lista de optativas obligatorias de acuerdo al estado de la materia a modificar.
        If edo_materia = EDOMATERIAS.AP1 OrElse edo_materia = EDOMATERIAS.AP2 OrElse edo_materia = EDOMATERIAS.AP3 Then
            Return Modifica_lMaterias_x_Materia_Aprobada(clave_materia, edo_materia, list_mat_opta_oblig, list_matrequisito, list_matsiguientes)
        End If
        Return list_mat_opta_oblig
    End Function

    ''' <summary>
    ''' Finds the starting level in the first plan row that matches the career and plan. The text
    ''' before the dash in "orden_niveles" becomes the level, so "3-12" gives level 3.
    ''' </summary>
    Public Function Regresa_Nivel_Iniciar2(ByVal facultad As String, ByVal clave_grado As String, ByVal DT_PlanEstudios As DataTable, ByVal carrera As String, ByVal plan As Int16) As NIVELES
        ' In the HABITAT faculty, only degree "L" reads the table. Degree "M" and every other
        ' degree start at NIVELES.I.
        If facultad = HABITAT Then
            If clave_grado = "L" Then
                If DT_PlanEstudios IsNot Nothing Then
                    For i As Int16 = 0 To DT_PlanEstudios.Rows.Count - 1
                        If DT_PlanEstudios.Rows(i)("clave_carrera") = carrera AndAlso DT_PlanEstudios.Rows(i)("clave_plan_estudios") = plan Then
                            ' The value must contain a dash. IndexOf returns -1 without one, and
                            ' Substring(0, -1) then throws.
                            Return CType(CInt(CStr(DT_PlanEstudios.Rows(i)("orden_niveles")).Substring(0, CStr(DT_PlanEstudios.Rows(i)("orden_niveles")).IndexOf("-"))), NIVELES)
                        End If
                    Next i
                End If
            ElseIf clave_grado = "M" Then
                Return NIVELES.I
            Else
                Return NIVELES.I
            End If
        Else
            ' When no row matches, or the table is Nothing, control reaches End Function and the
            ' function returns the enum's default value.
            If DT_PlanEstudios IsNot Nothing Then
                For i As Int16 = 0 To DT_PlanEstudios.Rows.Count - 1
                    If DT_PlanEstudios.Rows(i)("clave_carrera") = carrera AndAlso DT_PlanEstudios.Rows(i)("clave_plan_estudios") = plan Then
                        Return CType(CInt(CStr(DT_PlanEstudios.Rows(i)("orden_niveles")).Substring(0, CStr(DT_PlanEstudios.Rows(i)("orden_niveles")).IndexOf("-"))), NIVELES)
                    End If
                Next i
            End If
        End If
    End Function

    ''' <summary>
    ''' Creates a NivelesFacade for this connection and faculty. It sets the level for the
    ''' generation through the ByRef argument and returns the starting level of the last plan for
    ''' the career.
    ''' </summary>
    Public Function Valida_Nivel_Materias_Ultimo_Plan_vs_Plan_Alumno(ByVal cicloEscolarInscribir As Calcular_Ciclo_Periodo.CicloEscolar, ByVal ultimo_plan As String, _
                                                                     ByVal clave_carrera As String, ByVal str_facultad As String, _
                                                                     ByVal plan_buscar As Int16, ByRef nivelxGeneracion As Int16, ByVal generacion As Int16, _
                                                                     ByVal clave_unica As String, ByVal conexion As String, ByVal areaEspecializacion As Int16) As Int16
        Dim nivelesFacade As New NivelesFacade(conexion, str_facultad)
        ' The generation level depends on the career, the plan searched, the specialization area,
        ' the generation and the registration cycle.
        nivelxGeneracion = nivelesFacade.GetNivelGeneracion(clave_carrera, plan_buscar, areaEspecializacion, generacion, cicloEscolarInscribir)
        Return nivelesFacade.GetNivelInicial(clave_carrera, ultimo_plan)
    End Function
    ''' <summary>
    ''' Returns INSERTA for any state outside the eight listed (AP1, AP2, AP3, CUR, RC2, REV_CUR,
    ''' SDE, PRE). For example, AP2 gives NADA.
    ''' </summary>
    Public Function Valida_EdoMateria_Insertar_ListaRevalidaciones(ByVal edo_materia As EDOMATERIAS) As PROCESOMATERIA
        ' Verifica si se inserta o actualiza
        If edo_materia <> EDOMATERIAS.AP1 AndAlso edo_materia <> EDOMATERIAS.AP2 AndAlso edo_materia <> EDOMATERIAS.AP3 AndAlso _
            edo_materia <> EDOMATERIAS.CUR AndAlso edo_materia <> EDOMATERIAS.RC2 AndAlso edo_materia <> EDOMATERIAS.REV_CUR AndAlso _
            edo_materia <> EDOMATERIAS.SDE AndAlso edo_materia <> EDOMATERIAS.PRE Then
            Return PROCESOMATERIA.INSERTA
        Else
            Return PROCESOMATERIA.NADA
        End If
    End Function
    ''' <summary>
    ''' Adds the level only if it is not in the list yet, which keeps the order of first appearance.
    ''' The list passed in is changed in place and also returned.
    ''' </summary>
    Public Function Inserta_Nivel_lniveles(ByVal lniveles As ArrayList, ByVal nivel As Int16) As ArrayList
        If lniveles.Count = 0 Then
            lniveles.Add(nivel)
        Else
            Dim existe As Boolean = False
            For i As Int16 = 0 To lniveles.Count - 1
                ' Compares the Object items with late binding, so the stored values and the Int16
                ' level are compared as numbers.
                If lniveles(i) = nivel Then
                    existe = True
                    Exit For
                End If
            Next
            If Not existe Then
                lniveles.Add(nivel)
            End If
        End If
        Return lniveles
    End Function
    ''' <summary>
    ''' Builds the distinct "nivel" values in table row order. For example, rows with levels 1, 1,
    ''' 2, 1, 3 give [1, 2, 3].
    ''' </summary>
    Public Function Genera_Lista_Niveles(ByVal DT_PlanEstudiosxMaterias As DataTable) As ArrayList
        Dim lniveles As New ArrayList
        For i As Int16 = 0 To DT_PlanEstudiosxMaterias.Rows.Count - 1
            lniveles = Inserta_Nivel_lniveles(lniveles, DT_PlanEstudiosxMaterias.Rows(i)("nivel"))
        Next
        Return lniveles
    End Function
    ''' <summary>
    ''' Reads only the first row and returns the text after the dash, so "3-12" gives 12. The table
    ''' must have at least one row.
    ''' </summary>
    Public Function Regresa_Nivel_Final_para_Niveles(ByVal DT_PlanEstudios As DataTable) As Int16
        If DT_PlanEstudios IsNot Nothing Then
            ' A null value, or a value without a dash, falls through to the -1 result below.
            If DT_PlanEstudios.Rows(0)("orden_niveles") IsNot DBNull.Value Then
                If DT_PlanEstudios.Rows(0)("orden_niveles").ToString.IndexOf("-") <> -1 Then
                    Return CInt(CStr(DT_PlanEstudios.Rows(0)("orden_niveles")).Substring(CStr(DT_PlanEstudios.Rows(0)("orden_niveles")).IndexOf("-") + 1))
                End If
            End If
        End If
        ' -1 means no final level could be read, including when the table is Nothing.
        Return -1
    End Function
    ''' <summary>
    ''' When both career and plan are empty, the student-only queries run with plan 0. If either one
    ''' is given, the career-and-plan queries run. The kardex and student datasets come back through
    ''' ByRef, and the returned table holds the requirement and workshop subjects.
    ''' </summary>
    Public Function Carga_Datasets_Varios(ByVal clave_alumno As String, ByVal carrera As String, ByVal plan As String, _
                                          ByRef DS_kardex As DataSet, ByRef DS_datosAlumno As DataSet, ByVal generacion As Int16, _
                                           ByVal sqlconexion As SqlClient.SqlConnection) As DataTable
        If carrera = "" AndAlso plan = "" Then
            DS_datosAlumno = Consulta_PlanEstudiosxClaveAlumno_BD(clave_alumno, sqlconexion, carrera, 0, generacion)
            DS_kardex = Consulta_MateriasxKardex_BD(clave_alumno, sqlconexion, carrera, 0, generacion)
        Else
            DS_datosAlumno = Consulta_PlanEstudiosxCarreraxPlanxClaveAlumno_BD(clave_alumno, sqlconexion, carrera, plan, generacion, "")
            DS_kardex = Consulta_MateriasxKardexCarreraxPlan_BD(clave_alumno, sqlconexion, carrera, plan, generacion)
        End If
        If carrera = "" AndAlso plan = "" Then
            ' Uses the same empty-career-and-plan test as above, so the requirement query matches
            ' the datasets just loaded.
            Return Consulta_Materias_Requisito_Taller_BD(clave_alumno, sqlconexion, carrera, 0)
        Else
            Return Consulta_Materias_Requisito_Taller_BD(clave_alumno, sqlconexion, carrera, plan)
        End If
    End Function

    ' Regresa el último periodo y ciclo escolar de acuerdo al CONTROL ESCOLAR. usando la cta sin unica.
    Public Function Regresa_Ciclo_Inscripciones_Final_BD(ByVal clave_unica As String, ByVal plan As Int16, ByVal clave_carrera As String, _
                                      ByVal generacion As Int16, ByRef cicloEscolarPre As Calcular_Ciclo_Periodo.CicloEscolar, _
                                      ByRef cicloEscolarIns As Calcular_Ciclo_Periodo.CicloEscolar, ByVal sqlconexion As SqlClient.SqlConnection, _
                                      ByRef [error] As String) As Boolean
        Dim ds_ciclos As New DataSet
        ' Calls the stored procedure "Regresa_Ciclo_Inscripciones_Final" with the student key,
        ' career, plan and generation. The first result set gives the pre-registration cycle and
        ' the second gives the registration cycle.
        Dim sqlComm As New SqlDataAdapter("Regresa_Ciclo_Inscripciones_Final", sqlconexion)
        Dim flag_correcto As Boolean = False
        Dim ciclosEscolaresFacade As New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(sqlconexion.ConnectionString)
        sqlComm.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlComm.SelectCommand.Parameters.Add(New SqlParameter("@claveUnica", SqlDbType.Int, 7))
        sqlComm.SelectCommand.Parameters("@claveUnica").Value = clave_unica
        sqlComm.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlComm.SelectCommand.Parameters("@carrera").Value = clave_carrera
        sqlComm.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlComm.SelectCommand.Parameters("@plan").Value = plan
        sqlComm.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlComm.SelectCommand.Parameters("@generacion").Value = generacion
        Try
            ' The connection is opened here and closed right after the fill, before any result is
            ' read.
            sqlconexion.Open()
            sqlComm.Fill(ds_ciclos)
            sqlComm.Dispose()
            sqlconexion.Close()
            ' The result counts as correct once at least one table came back, even if neither
            ' cycle was set.
            If ds_ciclos.Tables.Count > 0 Then
                If ds_ciclos.Tables(0).Rows.Count > 0 Then
                    ' "0000" in the first column means no cycle, and the caller's ByRef value is
                    ' left unchanged. Otherwise the facade builds the cycle from the cycle key and
                    ' the period in the first two columns.
                    If ds_ciclos.Tables(0).Rows(0)(0) <> "0000" Then
                        cicloEscolarPre = ciclosEscolaresFacade.Crear(ds_ciclos.Tables(0).Rows(0)(0), ds_ciclos.Tables(0).Rows(0)(1))
                    End If
                End If
                If ds_ciclos.Tables(1).Rows.Count > 0 Then
                    If ds_ciclos.Tables(1).Rows(0)(0) <> "0000" Then
                        cicloEscolarIns = ciclosEscolaresFacade.Crear(ds_ciclos.Tables(1).Rows(0)(0), ds_ciclos.Tables(1).Rows(0)(1))
                    End If
                End If
                flag_correcto = True
            End If
            ds_ciclos = Nothing
        Catch ex As SqlException
            ' Only a SqlException is handled here: it sets the error text and leaves the result
            ' False.
            [error] = "Ocurrió una excepción..."
            ds_ciclos = Nothing
        End Try
        ' Closes the connection on every path, whether or not the Try block ended normally.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlComm.Dispose()
        sqlconexion.Close()
        Return flag_correcto
    End Function

    ''' <summary>
    ''' Succeeds only for pre-registration calendar rows (process ids "02" or "16") with type
    ''' AUTORIZACION, and only when no process has been chosen yet. In that case it sets the
    ''' registration cycle from the row, the AUTORIZAR period flag and the matching pre-registration
    ''' process.
    ''' </summary>
    Public Function Prioridad_Autorizacion_PreInscribir(ByVal row_calendario As DataRow, ByRef obj_proceso_realizar As PROCESO_REALIZAR, ByRef obj_tipo_proceso As TIPOS_PROCESOS, _
                                                        ByRef cicloEscolarInscripcion As Calcular_Ciclo_Periodo.CicloEscolar, ByVal connectionString As String, _
                                                        ByRef bandera_periodo_preinscripcion As TIPO_PERIODO_PREINSCRIPCION) As Boolean
        Dim obj_proceso As PROCESOS = Valida_Proceso_PreInscripcion(row_calendario)
        ' The process type is written back through ByRef even when the function returns False.
        obj_tipo_proceso = Regresa_Tipo_Proceso(row_calendario)
        If obj_proceso = PROCESOS.PRE_INSCRIPCIONES OrElse obj_proceso = PROCESOS.PRE_INSCRIPCIONES_POSGRADO Then
            If obj_proceso_realizar = PROCESO_REALIZAR.SIN_ESPECIFICAR Then
                If obj_tipo_proceso = TIPOS_PROCESOS.AUTORIZACION Then
                    ' Regresa los cilos inscripcion y pre inscripcion
                    Regresa_Ciclo_Periodo_Encontrado(cicloEscolarInscripcion, row_calendario, connectionString)
                    bandera_periodo_preinscripcion = TIPO_PERIODO_PREINSCRIPCION.AUTORIZAR
                    If obj_proceso = PROCESOS.PRE_INSCRIPCIONES Then
                        obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR
                    ElseIf obj_proceso = PROCESOS.PRE_INSCRIPCIONES_POSGRADO Then
                        obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO
                    End If
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Succeeds only for process id "18" with type SOLICITUD_AUTORIZACION when no process has been
    ''' chosen yet. It sets the cycle and the AUTORIZAR flag.
    ''' </summary>
    Public Function Prioridad_Solicitudes(ByVal row_calendario As DataRow, ByRef obj_proceso_realizar As PROCESO_REALIZAR, ByRef obj_tipo_proceso As TIPOS_PROCESOS, _
                                          ByRef cicloEscolarInscripcion As Calcular_Ciclo_Periodo.CicloEscolar, _
                                          ByRef bandera_periodo_preinscripcion As TIPO_PERIODO_PREINSCRIPCION, ByVal connectionString As String) As Boolean
        Dim obj_proceso As PROCESOS = Valida_Proceso_SOLICTUDES(row_calendario)
        obj_tipo_proceso = Regresa_Tipo_Proceso(row_calendario)
        If obj_proceso = PROCESOS.SOLCITUDES_AUTORIZACION Then
            If obj_proceso_realizar = PROCESO_REALIZAR.SIN_ESPECIFICAR Then
                If obj_tipo_proceso = TIPOS_PROCESOS.SOLICITUD_AUTORIZACION Then
                    ' Regresa los cilos inscripcion y pre inscripcion
                    Regresa_Ciclo_Periodo_Encontrado(cicloEscolarInscripcion, row_calendario, connectionString)
                    bandera_periodo_preinscripcion = TIPO_PERIODO_PREINSCRIPCION.AUTORIZAR
                    ' The process to run stays SIN_ESPECIFICAR, so this rule does not pick a
                    ' pre-registration process.
                    obj_proceso_realizar = PROCESO_REALIZAR.SIN_ESPECIFICAR
                    Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' The id_proceso value is compared as text: "02" gives ordinary pre-registration, "16" gives
    ''' graduate pre-registration, and anything else gives NO_ESPECIFICADO.
    ''' </summary>
    Public Function Valida_Proceso_PreInscripcion(ByVal row_procesos As DataRow) As PROCESOS
        If row_procesos("id_proceso") = "02" Then
            Return PROCESOS.PRE_INSCRIPCIONES
        ElseIf row_procesos("id_proceso") = "16" Then
            Return PROCESOS.PRE_INSCRIPCIONES_POSGRADO
        End If
        Return PROCESOS.NO_ESPECIFICADO
    End Function
    Public Function Valida_Proceso_SOLICTUDES(ByVal row_procesos As DataRow) As PROCESOS
        If row_procesos("id_proceso") = "18" Then
            Return PROCESOS.SOLCITUDES_AUTORIZACION
        End If
        Return PROCESOS.NO_ESPECIFICADO
    End Function

    ''' <summary>
    ''' Maps the numeric id_tipo_proceso to an enum. Code 9 and every unlisted code both give OTRO,
    ''' so the two cases cannot be told apart afterwards.
    ''' </summary>
    Public Function Regresa_Tipo_Proceso(ByVal row_procesos As DataRow) As TIPOS_PROCESOS
        Select Case row_procesos("id_tipo_proceso")
            Case 1
                Return TIPOS_PROCESOS.ALTAS
            Case 2
                Return TIPOS_PROCESOS.BAJAS
            Case 5
                Return TIPOS_PROCESOS.ALTAS_BAJAS
            Case 7
                Return TIPOS_PROCESOS.AUTORIZACION
            Case 8
                Return TIPOS_PROCESOS.VISUALIZAR
            Case 9
                Return TIPOS_PROCESOS.OTRO
            Case 10
                Return TIPOS_PROCESOS.SOLICITUD_EXTEM
            Case 11
                Return TIPOS_PROCESOS.SOLICITUD_EXTRA
            Case 35
                Return TIPOS_PROCESOS.ALTAS_DUI
            Case 36
                Return TIPOS_PROCESOS.BAJAS_DUI
            Case 37
                Return TIPOS_PROCESOS.SOLICITUD_AUTORIZACION
            Case 39
                Return TIPOS_PROCESOS.ALTAS_BAJAS_DUI
            Case Else
                Return TIPOS_PROCESOS.OTRO
        End Select
    End Function

    ''' <summary>
    ''' Builds the cycle from the row's "clave_ciclo_escolar" and "periodo" columns and returns it
    ''' through ByRef.
    ''' </summary>
    Public Sub Regresa_Ciclo_Periodo_Encontrado(ByRef cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal row As DataRow, ByVal connectionString As String)
        Dim ciclosEscolaresFacade As New Calcular_Ciclo_Periodo.CiclosEscolaresFacade(connectionString)
        cicloEscolar = ciclosEscolaresFacade.Crear(row("clave_ciclo_escolar"), row("periodo"))
    End Sub

    ''' <summary>
    ''' Works like Prioridad_Autorizacion_PreInscribir but also accepts type VISUALIZAR, which sets
    ''' the VISUALIZAR period flag instead of AUTORIZAR.
    ''' </summary>
    Public Function Regresa_Proceso_Valido_PreInscribir(ByVal row_calendario As DataRow, ByRef obj_proceso_realizar As PROCESO_REALIZAR, _
                                                        ByVal obj_tipo_proceso As TIPOS_PROCESOS, ByRef cicloEscolarInscripcion As Calcular_Ciclo_Periodo.CicloEscolar, _
                                                        ByRef bandera_periodo_preinscripcion As TIPO_PERIODO_PREINSCRIPCION, ByVal connectionString As String) As Boolean
        Dim obj_proceso As PROCESOS = Valida_Proceso_PreInscripcion(row_calendario)
        ' The type is recomputed from the row. Because the parameter is ByVal, the value passed in
        ' is ignored and the caller's variable is not changed.
        obj_tipo_proceso = Regresa_Tipo_Proceso(row_calendario)
        If obj_proceso = PROCESOS.PRE_INSCRIPCIONES OrElse obj_proceso = PROCESOS.PRE_INSCRIPCIONES_POSGRADO Then
            ' This OTRO check has no effect of its own on the result, because only AUTORIZACION
            ' and VISUALIZAR lead to True below.
            If obj_tipo_proceso <> TIPOS_PROCESOS.OTRO Then
                If obj_proceso_realizar = PROCESO_REALIZAR.SIN_ESPECIFICAR Then
                    If obj_tipo_proceso = TIPOS_PROCESOS.AUTORIZACION Then
                        ' Regresa los cilos inscripcion y pre inscripcion
                        Regresa_Ciclo_Periodo_Encontrado(cicloEscolarInscripcion, row_calendario, connectionString)
                        bandera_periodo_preinscripcion = TIPO_PERIODO_PREINSCRIPCION.AUTORIZAR
                        If obj_proceso = PROCESOS.PRE_INSCRIPCIONES Then
                            obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR
                        ElseIf obj_proceso = PROCESOS.PRE_INSCRIPCIONES_POSGRADO Then
                            obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO
                        End If
                        Return True
                    ElseIf obj_tipo_proceso = TIPOS_PROCESOS.VISUALIZAR Then
                        ' Regresa los cilos inscripcion y pre inscripcion
                        Regresa_Ciclo_Periodo_Encontrado(cicloEscolarInscripcion, row_calendario, connectionString)
                        ' The VISUALIZAR case picks the same pre-registration process as the
                        ' authorization case; only the period flag differs.
                        bandera_periodo_preinscripcion = TIPO_PERIODO_PREINSCRIPCION.VISUALIZAR
                        If obj_proceso = PROCESOS.PRE_INSCRIPCIONES Then
                            obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR
                        ElseIf obj_proceso = PROCESOS.PRE_INSCRIPCIONES_POSGRADO Then
                            obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO
                        End If
                        Return True
                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Lists, by name and separated by ", ", each subject in DT_Materias_2SD that has no kardex row
    ''' with the same key and state "A". If the kardex or the subject table is Nothing or empty, it
    ''' returns an empty string.
    ''' </summary>
    Public Function ExistenMaterias_2SD(ByVal DS_Kardex As DataSet, ByVal DT_Materias_2SD As DataTable) As String
        Dim flag_existe As Boolean = False
        Dim materias As String = ""
        If DS_Kardex IsNot Nothing Then
            If DS_Kardex.Tables(0) IsNot Nothing Then
                If DS_Kardex.Tables(0).Rows.Count > 0 Then
                    If DT_Materias_2SD IsNot Nothing Then
                        If DT_Materias_2SD.Rows.Count > 0 Then
                            For i_2sd As Int16 = 0 To DT_Materias_2SD.Rows.Count - 1
                                ' Resets the flag for each required subject, so a match found for
                                ' one subject does not carry over to the next.
                                flag_existe = False
                                For i_Kardex As Int16 = 0 To DS_Kardex.Tables(0).Rows.Count - 1
                                    If DS_Kardex.Tables(0).Rows(i_Kardex).Item("clave_materia") = DT_Materias_2SD.Rows(i_2sd).Item("clave_materia") Then
                                        ' The state is trimmed before comparing, so padded values
                                        ' still match. A row for the same subject in any other
                                        ' state does not count as approved.
                                        If DS_Kardex.Tables(0).Rows(i_Kardex).Item("estado_materia").ToString.Trim = "A" Then
                                            flag_existe = True
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' For example, if X is approved, Y is missing from the kardex and
                                ' Z has another state, the result is the names of Y and Z, as "Y,
                                ' Z".
                                If Not flag_existe Then
                                    If materias = "" Then
                                        materias = DT_Materias_2SD.Rows(i_2sd).Item("materia")
                                    Else
                                        materias = materias & (", " & DT_Materias_2SD.Rows(i_2sd).Item("materia"))
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
        End If
        Return materias
    End Function
End Class
