' Checks whether a student may pre-enroll or enroll a subject from a level above the one they are
' on, and works out the state each planned subject shows against the pre-enrolled, enrolled and
' revalidated lists. The Busca_ functions find a subject by key in the pre-enrolled or enrolled
' list and pass it to an Actualiza_ helper, which writes the state back into the shared ArrayLists
' by replacing entries at their index. The Valida_Caso_ functions pick a list from the cadena
' text, apply the total-count limit and the level rules, and, for pre-enrolled subjects, hand off
' to a Verificar_ function for the database-backed requirements. Each validator reports through a
' ByRef error text and a CASOS_2013 value; an empty error text means the subject is allowed.
Partial Public Class ForAll

    ''' <summary>
    ''' Resolves the state of a pre-enrolled subject from the revalidated list. Matching revalidated
    ''' entries keep an approved or in-course state, and the returned state is that one. Any other
    ''' state is turned into PRE in both the revalidated entry and the returned value. When no
    ''' revalidated entry matches, the result is PRE whatever state came in. i must be the position
    ''' of obj_pre_inscrita inside list_mat_preinscritas, because that slot is overwritten.
    ''' </summary>
    Private Function Actualiza_EdoMateria_y_Regresarlo(ByVal clave_materia_plan As String, ByVal edo_materia As EDOMATERIAS, ByVal i As Int16, ByVal obj_pre_inscrita As MAT_PRE_INSCRITAA,
                                                       ByRef esta_autorizada_actual As Int16, ByRef tipo_electiva_libre As ELECTIVA_LIBRE,
                                                       ByRef list_mat_revalidadas_encontrada As ArrayList, ByRef list_mat_preinscritas As ArrayList) As EDOMATERIAS

        Dim obj_revalidada As MAT_REV_USADAA
        Dim obj_tmp As MAT_REV_USADAA
        Dim existe_en_revalidadas As Boolean = False

        ' A missing or empty revalidated list skips the loop and falls to the Else below, so the
        ' subject is reported as PRE.
        If list_mat_revalidadas_encontrada IsNot Nothing AndAlso list_mat_revalidadas_encontrada.Count > 0 Then
            For j As Int16 = 0 To list_mat_revalidadas_encontrada.Count - 1
                obj_revalidada = DirectCast(list_mat_revalidadas_encontrada.Item(j), MAT_REV_USADAA)
                ' The loop has no Exit For, so every revalidated entry with this key is updated,
                ' not just the first one.
                If obj_revalidada.CLaveRevalidada() = clave_materia_plan Then
                    existe_en_revalidadas = True
                    Select Case edo_materia
                        ' AP1, AP2, AP3, CUR and REV_CUR are kept as they are: the revalidated
                        ' entry takes the incoming state and the returned state does not change.
                        Case EDOMATERIAS.AP1, EDOMATERIAS.AP2, EDOMATERIAS.AP3, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR
                            obj_tmp = obj_revalidada
                            obj_tmp.Estado(edo_materia)
                            ' RemoveAt followed by Insert at the same j puts the updated entry
                            ' back in its own slot. The list's count and order stay the same, so
                            ' the running index stays valid.
                            list_mat_revalidadas_encontrada.RemoveAt(j)
                            list_mat_revalidadas_encontrada.Insert(j, obj_tmp)
                        ' Every other incoming state marks the revalidated entry PRE and also
                        ' flags the pre-enrolled entry as changed.
                        Case Else
                            obj_tmp = obj_revalidada
                            obj_tmp.Estado(EDOMATERIAS.PRE)
                            list_mat_revalidadas_encontrada.RemoveAt(j)
                            list_mat_revalidadas_encontrada.Insert(j, obj_tmp)

                            ' Cambio is set only once. A second matching revalidated entry finds
                            ' it already True and leaves the pre-enrolled list alone. The entry at
                            ' i is swapped for the updated object.
                            If obj_pre_inscrita.Cambio = False Then
                                obj_pre_inscrita.Cambio(True)
                                list_mat_preinscritas.RemoveAt(i)
                                list_mat_preinscritas.Insert(i, obj_pre_inscrita)
                            End If

                            ' From here on, edo_materia is PRE. Any later match with the same key
                            ' therefore takes this Case Else branch again.
                            edo_materia = EDOMATERIAS.PRE
                    End Select
                End If
            Next

            ' Only the no-match case needs work here. A matched subject's state was already set
            ' inside the loop.
            If existe_en_revalidadas Then
                'En la lista de revalidadas la actualizan
            Else
                edo_materia = EDOMATERIAS.PRE
            End If
        Else
            edo_materia = EDOMATERIAS.PRE
        End If

        ' The authorization flag and elective-free type come from the pre-enrolled entry on every
        ' path, whether or not a revalidated entry matched.
        esta_autorizada_actual = obj_pre_inscrita.Autorizada()
        tipo_electiva_libre = obj_pre_inscrita.ElectivaLibre

        Return edo_materia
    End Function

    ''' <summary>
    ''' Counterpart of Actualiza_EdoMateria_y_Regresarlo for enrolled subjects. Matching revalidated
    ''' entries keep an approved or in-course state, and any other state becomes REV_CUR. A subject
    ''' with no revalidated match, or an empty list, comes back as CUR. Unlike the pre-enrolled
    ''' version, it does not change the enrolled list.
    ''' </summary>
    Private Function Actualiza_EdoMateria_y_Regresarlo2(ByVal clave_materia_plan As String, ByVal edo_materia As EDOMATERIAS,
                                                        ByVal i As Int16, ByVal obj_inscrita As MAT_INSCRITAA,
                                                        ByRef list_mat_revalidadas_encontrada As ArrayList,
                                                        ByRef list_matinscritas As ArrayList) As EDOMATERIAS

        Dim obj_revalidada As MAT_REV_USADAA
        Dim obj_tmp As MAT_REV_USADAA
        Dim existe_en_revalidadas As Boolean = False

        If list_mat_revalidadas_encontrada IsNot Nothing AndAlso list_mat_revalidadas_encontrada.Count > 0 Then
            For j As Int16 = 0 To list_mat_revalidadas_encontrada.Count - 1
                obj_revalidada = DirectCast(list_mat_revalidadas_encontrada.Item(j), MAT_REV_USADAA)
                If obj_revalidada.CLaveRevalidada() = clave_materia_plan Then
                    existe_en_revalidadas = True
                    Select Case edo_materia
                        Case EDOMATERIAS.AP1, EDOMATERIAS.AP2, EDOMATERIAS.AP3, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR
                            obj_tmp = obj_revalidada
                            obj_tmp.Estado(edo_materia)
                            list_mat_revalidadas_encontrada.RemoveAt(j)
                            list_mat_revalidadas_encontrada.Insert(j, obj_tmp)
                        Case Else
                            obj_tmp = obj_revalidada
                            ' Where the pre-enrolled path uses PRE, an enrolled subject that
                            ' matches a revalidation is set to REV_CUR, both in the list and in
                            ' the returned value.
                            obj_tmp.Estado(EDOMATERIAS.REV_CUR)
                            list_mat_revalidadas_encontrada.RemoveAt(j)
                            list_mat_revalidadas_encontrada.Insert(j, obj_tmp)

                            edo_materia = EDOMATERIAS.REV_CUR

                    End Select
                End If
            Next

            If existe_en_revalidadas Then
                'En la lista de revalidadas la actualizan
            Else
                ' An enrolled subject without a revalidated counterpart counts as in course (CUR).
                edo_materia = EDOMATERIAS.CUR
            End If
        Else
            edo_materia = EDOMATERIAS.CUR
        End If

        Return edo_materia
    End Function

    ''' <summary>
    ''' Looks up the row's clave_materia among the pre-enrolled subjects. The first entry with the
    ''' same plan key wins, and its state is resolved through Actualiza_EdoMateria_y_Regresarlo.
    ''' That call can also rewrite entries in both lists and set the authorization and elective
    ''' outputs.
    ''' </summary>
    Public Function Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(ByRef list_mat_preinscritas As ArrayList, ByVal dr_columna As DataRow,
                                                        ByVal esta_preinscrita As Boolean, ByRef edo_materia As EDOMATERIAS,
                                                        ByRef esta_autorizada_actual As Int16, ByRef tipo_electiva_libre As ELECTIVA_LIBRE,
                                                        ByRef list_mat_revalidadas_encontrada As ArrayList) As Boolean


        Dim obj_MAT_PRE_INSCRITAA As MAT_PRE_INSCRITAA

        For j As Int16 = 0 To list_mat_preinscritas.Count - 1
            obj_MAT_PRE_INSCRITAA = DirectCast(list_mat_preinscritas.Item(j), MAT_PRE_INSCRITAA)

            ' The column value is compared as text against ClaveMateriaPlan. For example, a row
            ' holding "1234" matches an entry whose plan key is "1234".
            If obj_MAT_PRE_INSCRITAA.ClaveMateriaPlan = dr_columna("clave_materia").ToString Then
                esta_preinscrita = True
                edo_materia = Actualiza_EdoMateria_y_Regresarlo(dr_columna("clave_materia"), edo_materia, j, obj_MAT_PRE_INSCRITAA, esta_autorizada_actual, tipo_electiva_libre, list_mat_revalidadas_encontrada, list_mat_preinscritas)
                Exit For
            End If
        Next

        ' With no match, the esta_preinscrita value passed in is returned unchanged, and
        ' edo_materia and the other ByRef outputs are left as the caller set them.
        Return esta_preinscrita
    End Function

    ''' <summary>
    ''' Same lookup as the DataRow overload, with the key given directly as a string. A Nothing list
    ''' is skipped, and the flag passed in comes back untouched.
    ''' </summary>
    Public Function Busca_Esta_PreInscrita_y_Regresa_Edo_Materia(ByRef list_mat_preinscritas As ArrayList, ByVal claveMateria As String,
                                                        ByVal esta_preinscrita As Boolean, ByRef edo_materia As EDOMATERIAS,
                                                        ByRef esta_autorizada_actual As Int16, ByRef tipo_electiva_libre As ELECTIVA_LIBRE,
                                                        ByRef list_mat_revalidadas_encontrada As ArrayList) As Boolean


        Dim obj_MAT_PRE_INSCRITAA As MAT_PRE_INSCRITAA

        If list_mat_preinscritas IsNot Nothing Then
            For j As Int16 = 0 To list_mat_preinscritas.Count - 1
                obj_MAT_PRE_INSCRITAA = DirectCast(list_mat_preinscritas.Item(j), MAT_PRE_INSCRITAA)

                If obj_MAT_PRE_INSCRITAA.ClaveMateriaPlan = claveMateria Then
                    esta_preinscrita = True
                    edo_materia = Actualiza_EdoMateria_y_Regresarlo(claveMateria, edo_materia, j, obj_MAT_PRE_INSCRITAA, esta_autorizada_actual, tipo_electiva_libre, list_mat_revalidadas_encontrada, list_mat_preinscritas)
                    Exit For
                End If
            Next
        End If


        Return esta_preinscrita
    End Function


    ''' <summary>
    ''' Looks up the row's subject among the enrolled entries by their study-plan key. The first
    ''' match stops the search, and its state is resolved through
    ''' Actualiza_EdoMateria_y_Regresarlo2, which yields CUR, REV_CUR or a kept approved state.
    ''' </summary>
    Public Function Busca_Esta_Inscrita_y_Regresa_Edo_Materia(ByRef list_matinscritas As ArrayList, ByVal dr_columna As DataRow,
                                                        ByVal esta_inscrita As Boolean, ByRef edo_materia As EDOMATERIAS,
                                                        ByRef esta_autorizada_actual As Int16, ByRef tipo_electiva_libre As ELECTIVA_LIBRE,
                                                        ByRef list_mat_revalidadas_encontrada As ArrayList) As Boolean


        Dim obj_MAT_INSCRITAA As MAT_INSCRITAA

        For j As Int16 = 0 To list_matinscritas.Count - 1
            obj_MAT_INSCRITAA = DirectCast(list_matinscritas.Item(j), MAT_INSCRITAA)

            ' The key compared here comes from RegresaMateriaPlanEstudio, not from a
            ' ClaveMateriaPlan property as in the pre-enrolled lookup.
            If obj_MAT_INSCRITAA.RegresaMateriaPlanEstudio = dr_columna("clave_materia") Then
                esta_inscrita = True
                edo_materia = Actualiza_EdoMateria_y_Regresarlo2(dr_columna("clave_materia"), edo_materia, j, obj_MAT_INSCRITAA, list_mat_revalidadas_encontrada, list_matinscritas)

                Exit For
            End If
        Next

        Return esta_inscrita
    End Function

#Region "Apartir_Nivel_3"

    ''' <summary>
    ''' Runs the requirement checks for pre-enrolling a subject in the from-level-3 case and returns
    ''' an error message, or "" when allowed. An advanced subject must be non-English, sit at a
    ''' nivel_adelantar of at least NIVEL_PERMITIDO_ADELANTAR, and have an average of 8 or more. The
    ''' student must also have no disallowed pending subjects, a complete previous level, and fewer
    ''' than LIMITE_MATERIAS_ADELANTAR subjects already pre-enrolled at nivel_adelantar. A subject
    ''' that is not advanced only goes through that count.
    ''' </summary>
    Public Function Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_3(ByVal nombre_materia_tmp As String, ByVal clave_materia As String, ByVal nivel_materia As Int16,
                                                                ByVal nivel_adelantar As Int16, ByVal total_materiasxnivel As Int16,
                                                                ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable,
                                                                ByVal DT_KARDEX As DataTable, ByVal list_mat_preinscritas As ArrayList, ByVal plan As Int16, ByVal generacion As Int16,
                                                                ByVal carrera As String, ByVal claveUnica As String,
                                                                sqlconexion As SqlClient.SqlConnection, ByVal esWEB As Boolean, ByVal facultad As String,
                                                                ByVal semestreActual As Int16, ByVal ciclo As String, ByVal periodo As String,
                                                                ByVal obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO, ByVal nivelxGeneracion As Int16,
                                                                ByVal tipo_ingreso As TINGRESO) As String

        Dim obj_MAT_PRE_INSCRITAA As MAT_PRE_INSCRITAA
        Dim num_pre_inscritas_x_nivel As Int16 = 0


        Try
            ' Advanced means nivel_materia is at or above nivel_adelantar. Every return inside
            ' this branch leaves the method directly and skips the count evaluation after the Try.
            If Es_Materia_Adelantada(nivel_materia, nivel_adelantar, nombre_materia_tmp) Then

                Dim err As String = ""

                'Validando si es ingles
                If Valida_Clave_Ingles(clave_materia, DT_Ingles) Then
                    ' English subjects are exempt from every rule below, including the per-level
                    ' limit, and are allowed at once.
                    Return ""
                End If

                If nivel_adelantar >= NIVEL_PERMITIDO_ADELANTAR Then
                    Dim DT As DataTable
                    ' Only the first cell of the first row is read, as the average. If the query
                    ' returns a table with no rows, Rows(0) throws, and the Catch turns that into
                    ' "Error al validar los requisitos".
                    DT = Regresa_Promedio_TE(claveUnica, carrera, plan, generacion, sqlconexion)

                    If DT IsNot Nothing Then
                        ' An average of exactly 8 passes. 7.99 is rejected with ERROR.
                        If CDbl(DT.Rows(0).Item(0)) >= 8 Then
                        Else
                            obj_casos_2013 = CASOS_2013.ERROR
                            Return "No cumples los requisitos para adelantar materias."
                        End If
                    Else
                        obj_casos_2013 = CASOS_2013.ERROR
                        Return "Error al validar los requisitos"
                    End If

                    Dim DT_PENDIENTES As DataTable = Nothing
                    ' A Nothing result or an empty table counts as having no pending subjects, and
                    ' the checks go on.
                    DT_PENDIENTES = Consulta_Materias_Pendientes_BD(claveUnica, carrera, plan, generacion, sqlconexion, nivelxGeneracion, ciclo, periodo, obj_caso_alumno_adelantado)

                    If DT_PENDIENTES IsNot Nothing Then
                        If DT_PENDIENTES.Rows.Count > 0 Then
                            ' A first cell of -1 is treated as no pending subjects. Any other
                            ' value means the rows list pending subjects, and the ingress type
                            ' decides what happens.
                            If DT_PENDIENTES.Rows(0).Item(0) <> -1 Then
                                Select Case tipo_ingreso
                                    ' Only students who entered through a change of career,
                                    ' university or plan may advance while subjects are pending.
                                    ' Every other ingress type is rejected by the Case Else.
                                    Case TINGRESO.CAMBIO_CARRERA_I, TINGRESO.CAMBIO_CARRERA_U, TINGRESO.CAMBIO_UNIV, TINGRESO.CAMBIO_PLAN
                                        If obj_caso_alumno_adelantado = CASO_ALUMNO_ADELANTADO.NIVEL_CASI_9 OrElse obj_caso_alumno_adelantado = CASO_ALUMNO_ADELANTADO.APARTIR_NIVEL_3 Then
                                            ' For the NIVEL_CASI_9 and APARTIR_NIVEL_3 cases, a
                                            ' generation level of 9 rules out advancing whenever
                                            ' anything is pending.
                                            If nivelxGeneracion = 9 Then
                                                obj_casos_2013 = CASOS_2013.ERROR
                                                Return "Tienes materias pendientes. No puedes adelantar materias."
                                            End If
                                        End If

                                        ' Pending subjects at or below nivelxGeneracion are
                                        ' tolerated. One row with a nivel above it rejects. For
                                        ' example, with nivelxGeneracion 6, a pending subject at
                                        ' level 7 fails and one at level 6 passes.
                                        For index2 As Int16 = 0 To DT_PENDIENTES.Rows.Count - 1
                                            If DT_PENDIENTES.Rows(index2).Item("nivel") > nivelxGeneracion Then
                                                obj_casos_2013 = CASOS_2013.ERROR
                                                Return "Tienes materias pendientes. No puedes adelantar materias."
                                            End If
                                        Next
                                    ' Regular ingress types may not advance at all while any
                                    ' subject is pending.
                                    Case Else
                                        obj_casos_2013 = CASOS_2013.ERROR
                                        Return "Tienes materias pendientes. No puedes adelantar materias."
                                End Select
                            End If
                        End If
                    End If

                    ' The level before the one being advanced must be fully covered. Advancing at
                    ' level 5 checks level 4's total against total_materiasxnivel.
                    err = Valida_Materias_Totales_Nivel_llevar(list_mat_preinscritas, nivel_adelantar - 1, total_materiasxnivel, obj_casos_2013, DT_Ingles, DT_KARDEX)

                    If err = "" Then
                        ' The count is taken only when the full-level check passed. Otherwise that
                        ' check's message is returned below without counting.
                        For j As Int16 = 0 To list_mat_preinscritas.Count - 1
                            obj_MAT_PRE_INSCRITAA = DirectCast(list_mat_preinscritas.Item(j), MAT_PRE_INSCRITAA)
                            If obj_MAT_PRE_INSCRITAA.Nivel = nivel_adelantar Then
                                num_pre_inscritas_x_nivel = num_pre_inscritas_x_nivel + 1
                            End If
                        Next

                        ' The count covers subjects already in the list at nivel_adelantar, so
                        ' reaching the limit blocks one more. If the limit were 2, two already
                        ' listed at that level would reject a third.
                        If num_pre_inscritas_x_nivel >= LIMITE_MATERIAS_ADELANTAR Then
                            obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
                            Return "No es posible adelantar mas de " & LIMITE_MATERIAS_ADELANTAR & " materias."
                        End If
                    End If
                Else
                    ' Below NIVEL_PERMITIDO_ADELANTAR no subject may be advanced at all, and this
                    ' is reported with EXCEDE_LIM_MATERIAS rather than ERROR.
                    obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
                    Return "No es posible adelantar materias."
                End If

                Return err
            Else
                ' A subject that is not advanced only has to respect the per-level limit, which is
                ' judged after the Try.
                For j As Int16 = 0 To list_mat_preinscritas.Count - 1
                    obj_MAT_PRE_INSCRITAA = DirectCast(list_mat_preinscritas.Item(j), MAT_PRE_INSCRITAA)
                    If obj_MAT_PRE_INSCRITAA.Nivel = nivel_adelantar Then
                        num_pre_inscritas_x_nivel = num_pre_inscritas_x_nivel + 1
                    End If
                Next
            End If
        Catch ex As Exception
            ' -1 is used as a marker so that any exception above, including database or cast
            ' failures, ends as the generic requirements error instead of propagating.
            num_pre_inscritas_x_nivel = -1
        End Try

        ' Only the non-advanced path, or a caught exception, gets here, because the advanced path
        ' always returns inside the Try.
        If num_pre_inscritas_x_nivel = -1 Then
            obj_casos_2013 = CASOS_2013.ERROR
            Return "Error al validar los requisitos"
        ElseIf num_pre_inscritas_x_nivel >= LIMITE_MATERIAS_ADELANTAR Then
            obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
            Return "No es posible adelantar mas de " & LIMITE_MATERIAS_ADELANTAR & " materias."
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns True when the subject's level is at or above the level the student is taking. For
    ''' example, nivel_materia 5 with nivel_materia_llevar 5 or 4 is True, and with 6 it is False.
    ''' </summary>
    Public Function Es_Materia_Adelantada(ByVal nivel_materia As Int16, ByVal nivel_materia_llevar As Int16,
                                      ByVal nombre_materia_tmp As String) As Boolean

        'Si es verdadero es porque quieren adelantar materias
        If nivel_materia >= nivel_materia_llevar Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Validation for the case where the student may not advance at all. It returns True only when
    ''' error is still empty at the end, so callers must pass an empty string in. It sets error and
    ''' obj_casos_2013 on the first rule that fails: the total subject limit, then the level rule,
    ''' which differs for elective-free subjects.
    ''' </summary>
    Public Function Valida_Caso_Ninguno(ByVal list_materias_pre As ArrayList, ByRef [error] As String, ByVal nombre_materia_tmp As String,
                                        ByVal clave_materia As String, ByVal nivel_materia As Int16,
                                        ByVal nivel_adelantar As Int16, ByVal cadena As String, ByVal list_matinscritas As ArrayList,
                                        ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable,
                                        ByVal clave_tipo_materia As TIPOS_MATERIAS) As Boolean

        'Valida que ya no existan mas materias preinscritas en el nivel, por donde va
        Dim list_materias_obtener As ArrayList

        ' Only the exact text "preinscritas" selects the pre-enrolled list. Any other value uses
        ' the enrolled list and also appears inside the limit message.
        If cadena = "preinscritas" Then
            list_materias_obtener = list_materias_pre
        Else
            list_materias_obtener = list_matinscritas
        End If

        If list_materias_obtener IsNot Nothing Then
            'Valida cuantas materias desea llevar en el nivel
            If list_materias_obtener.Count >= LIMITE_MATERIAS_TOTAL Then
                ' The limit is reached when the list already holds LIMITE_MATERIAS_TOTAL entries,
                ' so the check stops one more from being added.
                [error] = "Excede el límite de " & LIMITE_MATERIAS_TOTAL & " materias " & cadena & " por semestre."
                obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
            Else
                ' Ordinary subjects at or above the current level are blocked unless they are
                ' English, which may be taken ahead.
                If clave_tipo_materia <> TIPOS_MATERIAS.E_LIBRE Then
                    If nivel_materia >= nivel_adelantar AndAlso Valida_Clave_Ingles(clave_materia, DT_Ingles) = False Then
                        [error] = "No es posible adelantar materias, de este nivel. "
                        obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                    End If
                Else
                    ' Elective-free subjects are blocked both above and at nivel_adelantar, with
                    ' two different messages, so only lower levels pass. English is not exempt
                    ' here.
                    If nivel_materia > nivel_adelantar Then
                        [error] = "No es posible adelantar materias electivas libres, de este nivel."
                        obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                    ElseIf nivel_materia = nivel_adelantar Then
                        [error] = "No es posible adelantar electiva libre, de este nivel."
                        obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                    End If
                End If
            End If
        Else
            ' With no list at all, the total limit cannot be checked. Only the ordinary-subject
            ' level rule applies, and elective-free subjects pass.
            If clave_tipo_materia <> TIPOS_MATERIAS.E_LIBRE Then
                If nivel_materia >= nivel_adelantar AndAlso Valida_Clave_Ingles(clave_materia, DT_Ingles) = False Then
                    [error] = "No es posible adelantar materias."
                    obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                End If
            End If
        End If

        ' Any text left in error, whether set here or passed in by the caller, makes the result
        ' False.
        If [error] = "" Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Validation for the from-level-3 case. It uses the same list choice and total limit as
    ''' Valida_Caso_Ninguno, but only a level strictly above nivel_adelantar is refused outright. A
    ''' subject at the current level goes to Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_3 for
    ''' the requirement checks when validating pre-enrolled subjects. As before, True means error is
    ''' still empty.
    ''' </summary>
    Public Function Valida_Caso_Apartir_Nivel_3(ByVal list_mat_preinscritas As ArrayList, ByRef [error] As String, ByVal nombre_materia_tmp As String,
                                                ByVal clave_materia As String, ByVal nivel_materia As Int16, ByVal nivel_adelantar As Int16,
                                                ByVal total_materiasxnivel As Int16, ByVal cadena As String, ByVal list_matinscritas As ArrayList,
                                                ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable, ByVal DT_KARDEX As DataTable,
                                                ByVal claveUnica As String, ByVal carrera As String, ByVal plan As Int16, ByVal generacion As Int16,
                                                sqlconexion As SqlClient.SqlConnection, ByVal facultad As String, ByVal ciclo As String, ByVal periodo As String,
                                                ByVal obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO, ByVal nivelxGeneracion As Int16,
                                                ByVal tipo_ingreso As TINGRESO, ByVal clave_tipo_materia As TIPOS_MATERIAS) As Boolean

        'Valida que ya no existan mas materias preinscritas en el nivel, por donde va
        Dim list_materias_obtener As ArrayList

        If cadena = "preinscritas" Then
            list_materias_obtener = list_mat_preinscritas
        Else
            list_materias_obtener = list_matinscritas
        End If

        If list_materias_obtener IsNot Nothing Then
            'Valida cuantas materias desea llevar en el nivel
            If list_materias_obtener.Count >= LIMITE_MATERIAS_TOTAL Then
                [error] = "Excede el límite de " & LIMITE_MATERIAS_TOTAL & " materias " & cadena & " por semestre."
                obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
            Else
                If clave_tipo_materia <> TIPOS_MATERIAS.E_LIBRE Then
                    ' An English subject above the level is not refused here, so it falls to the
                    ' Else. For pre-enrolled subjects, Verificar then lets it pass through its
                    ' English check.
                    If nivel_materia > nivel_adelantar AndAlso Valida_Clave_Ingles(clave_materia, DT_Ingles) = False Then
                        [error] = "No es posible adelantar materias, de este nivel."
                        obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                    Else
                        ' Enrolled subjects at or below the level get no further check, so error
                        ' keeps whatever the caller passed. The web flag is sent as False and the
                        ' current semester as 0.
                        If cadena = "preinscritas" Then
                            [error] = Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_3(nombre_materia_tmp, clave_materia, nivel_materia,
                                                                                       nivel_adelantar, total_materiasxnivel,
                                                                                       obj_casos_2013, DT_Ingles, DT_KARDEX,
                                                                                       list_mat_preinscritas, plan, generacion, carrera, claveUnica,
                                                                                       sqlconexion, False, facultad, 0, ciclo, periodo,
                                                                                       obj_caso_alumno_adelantado, nivelxGeneracion, tipo_ingreso)
                        End If
                    End If
                Else
                    If nivel_materia > nivel_adelantar Then
                        [error] = "No es posible adelantar materias electivas libres, de este nivel."
                        obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                    Else
                        If cadena = "preinscritas" Then
                            [error] = Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_3(nombre_materia_tmp, clave_materia, nivel_materia,
                                                                                       nivel_adelantar, total_materiasxnivel,
                                                                                       obj_casos_2013, DT_Ingles, DT_KARDEX,
                                                                                       list_mat_preinscritas, plan, generacion, carrera, claveUnica,
                                                                                       sqlconexion, False, facultad, 0, ciclo, periodo,
                                                                                       obj_caso_alumno_adelantado, nivelxGeneracion, tipo_ingreso)
                        End If
                    End If

                End If
            End If
        Else
            ' With no pre-enrolled list, an ordinary subject at or above the level is refused
            ' because the whole level has not been pre-enrolled. Elective-free subjects and the
            ' enrolled case pass.
            If cadena = "preinscritas" Then
                If clave_tipo_materia <> TIPOS_MATERIAS.E_LIBRE Then
                    If nivel_materia >= nivel_adelantar Then
                        [error] = "Es necesario que preinscriba todas las materias de su nivel, para poder adelantar materias."
                        obj_casos_2013 = CASOS_2013.REQUISITO_TODAS_NIVEL
                    End If
                End If
            End If
        End If


        If [error] = "" Then
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Apartir_Nivel_9"
    ''' <summary>
    ''' Validation for the from-level-9 case, with the same structure as
    ''' Valida_Caso_Apartir_Nivel_3. Subjects above nivel_adelantar are refused, and for
    ''' pre-enrolled subjects the others are checked by
    ''' Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_9, which adds the level-9 academic
    ''' requirements. True means error is still empty.
    ''' </summary>
    Public Function Valida_Caso_Apartir_Nivel_9(ByVal list_mat_preinscritas As ArrayList, ByRef [error] As String, ByVal nombre_materia_tmp As String,
                                                ByVal clave_materia As String, ByVal nivel_materia As Int16, ByVal nivel_adelantar As Int16,
                                                ByVal total_materiasxnivel As Int16, ByVal cadena As String, ByVal list_matinscritas As ArrayList,
                                                ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable,
                                                ByVal clave_unica As String, ByVal carrera As String, ByVal plan As Int16,
                                                ByVal ciclo_inscripcion As String, ByVal periodo_inscripcion As String, ByVal generacion As Int16,
                                                ByVal DT_KARDEX As DataTable, ByVal sqlconexion As SqlClient.SqlConnection,
                                                ByVal obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO, ByVal clave_tipo_materia As TIPOS_MATERIAS) As Boolean

        'Valida que ya no existan mas materias preinscritas en el nivel, por donde va
        Dim list_materias_obtener As ArrayList

        If cadena = "preinscritas" Then
            list_materias_obtener = list_mat_preinscritas
        Else
            list_materias_obtener = list_matinscritas
        End If

        If list_materias_obtener IsNot Nothing Then
            'Valida cuantas materias desea llevar en el nivel
            If list_materias_obtener.Count >= LIMITE_MATERIAS_TOTAL Then
                [error] = "Excede el límite de " & LIMITE_MATERIAS_TOTAL & " materias " & cadena & " por semestre."
                obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
            Else
                If clave_tipo_materia <> TIPOS_MATERIAS.E_LIBRE Then
                    ' English subjects above the level are not refused here. For pre-enrolled
                    ' subjects they go to the level-9 checks like any subject at the current
                    ' level, because that function has no English exemption.
                    If nivel_materia > nivel_adelantar AndAlso Valida_Clave_Ingles(clave_materia, DT_Ingles) = False Then
                        [error] = "No es posible adelantar materias, de este nivel."
                        obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                    Else
                        If cadena = "preinscritas" Then
                            [error] = Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_9(nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, list_mat_preinscritas,
                                                                                       obj_casos_2013, DT_Ingles, clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion,
                                                                                       DT_KARDEX, sqlconexion, obj_caso_alumno_adelantado)
                        End If
                    End If
                Else
                    If nivel_materia > nivel_adelantar Then
                        [error] = "No es posible adelantar materias electivas libres, de este nivel."
                        obj_casos_2013 = CASOS_2013.QUIERE_ADELANTAR
                    Else
                        If cadena = "preinscritas" Then
                            [error] = Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_9(nombre_materia_tmp, clave_materia, nivel_materia, nivel_adelantar, total_materiasxnivel, list_mat_preinscritas,
                                                                                       obj_casos_2013, DT_Ingles, clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion,
                                                                                       DT_KARDEX, sqlconexion, obj_caso_alumno_adelantado)
                        End If
                    End If
                End If
            End If
        Else
            ' Missing pre-enrolled list: an ordinary subject at or above the current level needs
            ' the whole level pre-enrolled first, which is reported as REQUISITO_TODAS_NIVEL.
            If cadena = "preinscritas" Then
                If clave_tipo_materia <> TIPOS_MATERIAS.E_LIBRE Then
                    If nivel_materia >= nivel_adelantar Then
                        [error] = "Es necesario que preinscriba todas las materias de su nivel, para poder adelantar materias."
                        obj_casos_2013 = CASOS_2013.REQUISITO_TODAS_NIVEL
                    End If
                End If
            End If
        End If


        If [error] = "" Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Requirement checks for pre-enrolling in the from-level-9 case, returning an error message or
    ''' "". An advanced subject must pass the previous-level completeness check, the per-level limit
    ''' and ValidaRequisitosAdelantarNivel9. A subject that is not advanced must pass the per-level
    ''' limit and ValidaRequisitosNivel9. Both requirement checks are called with a level of 9.
    ''' </summary>
    Private Function Verificar_Materias_Pre_Inscritas_x_Apartir_Nivel_9(ByVal nombre_materia_tmp As String, ByVal clave_materia As String, ByVal nivel_materia As Int16,
                                                                ByVal nivel_adelantar As Int16, ByVal total_materiasxnivel As Int16,
                                                                ByVal list_mat_preinscritas As ArrayList,
                                                                ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable,
                                                                ByVal clave_unica As String, ByVal carrera As String, ByVal plan As Int16,
                                                                ByVal ciclo_inscripcion As String, ByVal periodo_inscripcion As String, ByVal generacion As Int16,
                                                                ByVal DT_KARDEX As DataTable, ByVal sqlconexion As SqlClient.SqlConnection,
                                                                ByVal obj_caso_alumno_adelantado As CASO_ALUMNO_ADELANTADO) As String

        Dim obj_MAT_PRE_INSCRITAA As MAT_PRE_INSCRITAA
        Dim num_pre_inscritas_x_nivel As Int16 = 0

        Try
            If Es_Materia_Adelantada(nivel_materia, nivel_adelantar, nombre_materia_tmp) Then
                'Quieren adelantar materia(s), "APARTIR DE NIVEL 9".

                'Valida que preinscriba todas las materias del nivel.
                Dim err As String
                ' The previous level must be complete. Advancing at level 10 checks level 9's
                ' total against total_materiasxnivel. A non-empty result skips the count but is
                ' still returned after the requirement check.
                err = Valida_Materias_Totales_Nivel_llevar(list_mat_preinscritas, nivel_adelantar - 1, total_materiasxnivel, obj_casos_2013, DT_Ingles, DT_KARDEX)

                If err = "" Then
                    For j As Int16 = 0 To list_mat_preinscritas.Count - 1
                        obj_MAT_PRE_INSCRITAA = DirectCast(list_mat_preinscritas.Item(j), MAT_PRE_INSCRITAA)
                        If obj_MAT_PRE_INSCRITAA.Nivel = nivel_adelantar Then
                            num_pre_inscritas_x_nivel = num_pre_inscritas_x_nivel + 1
                        End If
                    Next

                    ' If the limit were 2, two subjects already pre-enrolled at nivel_adelantar
                    ' would reject this one before the requirements are queried.
                    If num_pre_inscritas_x_nivel >= LIMITE_MATERIAS_ADELANTAR Then
                        obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
                        Return "No es posible adelantar mas de " & LIMITE_MATERIAS_ADELANTAR & " materias."
                    End If
                End If

                Dim val_req_nivel_10_a_16 As Boolean
                ' This requirement check runs even when the completeness check above failed. Its
                ' failure replaces that message with ERROR and a requirements message.
                val_req_nivel_10_a_16 = ValidaRequisitosAdelantarNivel9(clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion, 9, sqlconexion, obj_caso_alumno_adelantado)

                If val_req_nivel_10_a_16 = False Then
                    obj_casos_2013 = CASOS_2013.ERROR
                    ' The message depends on the target level: 10 and up reports "despues del
                    ' NIVEL 9", and 9 or below reports "NIVEL 9".
                    If nivel_adelantar > 9 Then
                        Return "No cumples los requisitos para adelantar despues del NIVEL 9."
                    Else
                        Return "No cumples los requisitos para adelantar NIVEL 9."
                    End If
                End If

                ' With the requirements met, the answer is that of the full-level check.
                If val_req_nivel_10_a_16 = True Then
                    Return err
                End If
                Return err
            Else
                ' A subject that is not advanced is counted against the per-level limit here and
                ' judged after the Try.
                For j As Int16 = 0 To list_mat_preinscritas.Count - 1
                    obj_MAT_PRE_INSCRITAA = DirectCast(list_mat_preinscritas.Item(j), MAT_PRE_INSCRITAA)
                    If obj_MAT_PRE_INSCRITAA.Nivel = nivel_adelantar Then
                        num_pre_inscritas_x_nivel = num_pre_inscritas_x_nivel + 1
                    End If
                Next
            End If
        Catch ex As Exception
            ' -1 marks any exception inside the Try, including one raised by
            ' ValidaRequisitosAdelantarNivel9, so that it ends as the generic requirements error.
            num_pre_inscritas_x_nivel = -1
        End Try



        ' Only the non-advanced path or a caught exception reaches this point. The advanced path
        ' returns inside the Try.
        If num_pre_inscritas_x_nivel = -1 Then
            obj_casos_2013 = CASOS_2013.ERROR
            Return "Error al validar los requisitos"
        ElseIf num_pre_inscritas_x_nivel >= LIMITE_MATERIAS_ADELANTAR Then
            obj_casos_2013 = CASOS_2013.EXCEDE_LIM_MATERIAS
            Return "No es posible adelantar mas de " & LIMITE_MATERIAS_ADELANTAR & " materias."
        Else
            Dim val_req_nivel_10_a_16 As Boolean
            ' This call sits outside the Try, so an exception here reaches the caller instead of
            ' becoming the generic error. It uses ValidaRequisitosNivel9, not the advanced-subject
            ' variant.
            val_req_nivel_10_a_16 = ValidaRequisitosNivel9(clave_unica, carrera, plan, ciclo_inscripcion, periodo_inscripcion, generacion, 9, sqlconexion, obj_caso_alumno_adelantado)

            If val_req_nivel_10_a_16 = False Then
                obj_casos_2013 = CASOS_2013.ERROR
                ' The message names the subject's own level. For nivel_materia 10 it reads "No
                ' cumples los requisitos para llevar NIVEL 10." followed by the note about prior
                ' levels.
                Return "No cumples los requisitos para llevar NIVEL " & nivel_materia.ToString() & "." & vbCrLf & vbCrLf & "(Es necesario tener aprobadas todas las materias anteriores al nivel)."
            End If
            Return ""
        End If
    End Function
#End Region

End Class
