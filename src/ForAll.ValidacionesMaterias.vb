' Helpers for checking whether a student may pre-enroll or enroll in a subject. They compare
' credit or subject counts against plan requirements, map process and level enums to display text,
' and collect unmet prerequisites into a council-authorization list. Most methods search an
' ArrayList of enrollment, pre-enrollment or revalidation records by key and return False or an
' empty result when the list is Nothing or empty. State changes happen only through ByRef
' arguments: message strings, the pre-enrolled list, the electives list and the council list.
Imports System.Data.SqlClient
Imports System.Data.DataRow

Partial Public Class ForAll

    ''' <summary>
    ''' Builds a shortfall message for elective and for required credits, then reports True only
    ''' when neither message is set. Messages are only assigned, never cleared, so callers must pass
    ''' empty strings. A non-empty incoming message makes the result False even when the credits are
    ''' enough.
    ''' </summary>
    Private Function Valida_Creditos(creditos_op_necesarios As Short, creditos_ob_necesarios As Short, creditos_op_actuales As Short, creditos_ob_actuales As Short, creditos_ultimo_nivel As Short, creditos_pre_insc_ob As Short, creditos_pre_insc_op As Short, _
                                    creditos_materia As Short, ByRef mensaje_optativos As String, ByRef mensaje_obligatorios As String, modalidad_plan As Short) As Boolean

        ' Electives count current plus pre-enrolled credits. Example: 10 needed, 4 current and 3
        ' pre-enrolled gives 10 > 7, so the message reads "Tienes: 7 de 10 ...". Plan mode 1 words
        ' it as electives and any other mode as subjects.
        If creditos_op_necesarios > (creditos_pre_insc_op + creditos_op_actuales) Then
            If modalidad_plan = 1 Then
                mensaje_optativos = "Tienes: " & CInt(creditos_op_actuales + creditos_pre_insc_op).ToString & " de " & creditos_op_necesarios.ToString & " optativos necesarios."
            Else
                mensaje_optativos = "Tienes: " & CInt(creditos_op_actuales + creditos_pre_insc_op).ToString & " de " & creditos_op_necesarios.ToString & " Materias necesarias."
            End If
        End If

        ' In plan mode 2 with a zero-credit subject, the requirement excludes the last level's
        ' count and allows one unit less. The message still prints the figure without that
        ' one-unit allowance. Example: 40 needed and 5 in the last level compares against 34 but
        ' displays 35.
        If modalidad_plan = 2 AndAlso creditos_materia = 0 Then
            If ((creditos_ob_necesarios - creditos_ultimo_nivel) - 1) > (creditos_pre_insc_ob + creditos_ob_actuales) Then
                mensaje_obligatorios = "Tienes: " & (creditos_ob_actuales + creditos_pre_insc_ob).ToString & " de " & ((creditos_ob_necesarios - creditos_ultimo_nivel) - creditos_materia).ToString & " Materias necesarias."
            End If
        Else
            ' Here the credits of the subject being evaluated are also subtracted from the
            ' requirement. Example: 300 needed, 40 in the last level and 8 for the subject gives
            ' 252. With 200 current and 30 pre-enrolled, 252 > 230 sets "Tienes: 230 de 252
            ' obligatorios necesarios."
            If ((creditos_ob_necesarios - creditos_ultimo_nivel) - creditos_materia) > (creditos_pre_insc_ob + creditos_ob_actuales) Then
                mensaje_obligatorios = "Tienes: " & (creditos_ob_actuales + creditos_pre_insc_ob).ToString & " de " & ((creditos_ob_necesarios - creditos_ultimo_nivel) - creditos_materia).ToString & " obligatorios necesarios."
            End If
        End If


        If mensaje_obligatorios <> "" OrElse mensaje_optativos <> "" Then
            Return False
        End If

        Return True

    End Function


    '/// <summary>
    '/// Metodo que regresa el texto que se usara como botonque indica el proceso final a realizar
    '/// </summary>
    Public Function Regresa_Texto_Obj_Proceso_Final(obj_proceso_final_realizar As PROCESO_FINAL_REALIZAR, tipo As Short) As String
        ' Tipo 1 yields the noun form used as a process title, and any other tipo yields the verb
        ' form. Process values other than the two pre-enrollment and enrollment cases fall through
        ' to the empty string.
        If tipo = 1 Then
            Select Case obj_proceso_final_realizar
                Case PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION
                    Return "Pre-Inscripción"
                Case PROCESO_FINAL_REALIZAR.I_INSCRIPCION
                    Return "Inscripción"
            End Select
        Else
            Select Case obj_proceso_final_realizar
                Case PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION
                    Return "Pre-Inscribir"
                Case PROCESO_FINAL_REALIZAR.I_INSCRIPCION
                    Return "Inscribir"
            End Select
        End If
        Return ""
    End Function

    '/// <summary>
    '/// Regresa el ultimo nivel de un plan de estudios revisa si es de TRONCOS COMUNES los regresa en funcion del nombre
    '/// </summary>

    Public Function Regresa_Nivel_Final2(facultad As String, clave_grado As String, DT_Plan_estudios As DataTable, clave_carrera As String, str_plan As Short) As NIVELES
        ' The level is read from the first row's orden_niveles text, taking everything after the
        ' first hyphen as an integer. Example: "1-9" gives 9. With no hyphen, IndexOf returns -1,
        ' so the whole string is parsed. An empty table or non-numeric text throws.
        If facultad = Compartida.ForAll.HABITAT Then
            ' For the HABITAT faculty, grade L always parses the table. Grade M parses it only for
            ' the 2011 plan. Every other case is fixed at level VI.
            If clave_grado = "L" Then
                Return CInt(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).Substring(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).IndexOf("-") + 1))
            Else
                If clave_grado = "M" Then
                    If str_plan = 2011 Then
                        Return CInt(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).Substring(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).IndexOf("-") + 1))
                    Else
                        Return NIVELES.VI
                    End If
                Else
                    Return NIVELES.VI
                End If
            End If
        End If
        Return CInt(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).Substring(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).IndexOf("-") + 1))
    End Function

    ''' <summary>
    ''' Maps a level to the cutoff label of its band. CB gets a text label; I–III map to "3", IV–VI
    ''' to "6", VII–VIII to "8" and X to "10". Unlisted levels return "".
    ''' </summary>
    Public Function Regresa_Nivel_Linea_Corte(nivel_actual As NIVELES) As String
        If nivel_actual = NIVELES.CB Then
            Return "Curso Básico"
        End If
        If nivel_actual = NIVELES.I OrElse nivel_actual = NIVELES.II OrElse nivel_actual = NIVELES.III Then
            Return "3"
        End If
        If nivel_actual = NIVELES.IV OrElse nivel_actual = NIVELES.V OrElse nivel_actual = NIVELES.VI Then ''Abriendo la clasificacion de la tuticion en 6 en la fechas de inscripción del 1 y 2 semestre 2014
            Return "6"
        End If
        If nivel_actual = NIVELES.VII OrElse nivel_actual = NIVELES.VIII Then
            Return "8"
        End If
        ' VIII has already returned "8" above, so only IX reaches "9" here.
        If nivel_actual = NIVELES.VIII OrElse nivel_actual = NIVELES.IX Then
            Return "9"
        End If
        If nivel_actual = NIVELES.X Then
            Return "10"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns 1 for I_PRE_INSCRIPCION and E_INSCRIPCION and 0 for every other process value,
    ''' including I_INSCRIPCION.
    ''' </summary>
    Public Function Regresa_Tipo_Proceso_Final(obj_proceso_final_realizar As PROCESO_FINAL_REALIZAR) As Short
        Select Case obj_proceso_final_realizar
            Case PROCESO_FINAL_REALIZAR.I_PRE_INSCRIPCION, PROCESO_FINAL_REALIZAR.E_INSCRIPCION 'Se modifico para los usuarios de la SGSC REsposne el 08/11/2018
                Return 1
            Case PROCESO_FINAL_REALIZAR.I_INSCRIPCION
                Return 0
            Case Else
                Return 0
        End Select
    End Function
    ''' <summary>
    ''' Finds the unmet prerequisites of one subject, stores them in the ByRef output list and
    ''' records them as conditions in the shared council list. Returns True when at least one
    ''' prerequisite is missing.
    ''' </summary>
    Public Function Regresa_LMaterias_Requisito_Faltantes(list_matrequisito As ArrayList, clave_materia As String, ByRef list_matrequisito_faltantes As ArrayList, ByRef lInscripcionxConsejoLocal As ArrayList, list_materias As ArrayList) As Boolean
        ' The output list is replaced on every call, so earlier results held by the caller are
        ' discarded.
        list_matrequisito_faltantes = New ArrayList
        For Each pMAT_REQUISITO As MAT_REQUISITO In list_matrequisito
            ' The subject key is converted with CDbl for the comparison, so a non-numeric key
            ' throws.
            If pMAT_REQUISITO.mAcursar = CDbl(clave_materia) Then
                ' Prerequisites in any of the three approved states are satisfied and skipped.
                If pMAT_REQUISITO.edo_requisito <> EDOMATERIAS.AP1 AndAlso pMAT_REQUISITO.edo_requisito <> EDOMATERIAS.AP2 AndAlso pMAT_REQUISITO.edo_requisito <> EDOMATERIAS.AP3 Then
                    ' For type "A" prerequisites every non-approved state counts as missing. For
                    ' other types, a failed (REP, SDE) or RC2 state is tolerated and not reported.
                    If pMAT_REQUISITO.tipoRequisito = "A" OrElse New EDOMATERIAS() {EDOMATERIAS.REP, EDOMATERIAS.SDE, EDOMATERIAS.RC2}.Contains(pMAT_REQUISITO.edo_requisito) = False Then
                        ' Each missing entry stores the prerequisite key, the subject key and a
                        ' reason text: the state message followed by the prerequisite's name from
                        ' list_materias.
                        list_matrequisito_faltantes.Add(New MAT_REQUISITO(pMAT_REQUISITO.mrequisito, CInt(clave_materia), pMAT_REQUISITO.nivel_requisito, pMAT_REQUISITO.edo_requisito, pMAT_REQUISITO.tipoRequisito, Regresa_Mensaje_Estado_Materia(pMAT_REQUISITO.edo_requisito) & Busca_Nombre_Materia2(CStr(pMAT_REQUISITO.mrequisito), list_materias)))
                    End If
                End If
            End If
        Next
        If Not list_matrequisito_faltantes Is Nothing AndAlso list_matrequisito_faltantes.Count > 0 Then
            Dim objInscripcionxConsejo As INSCRIPCIONXCONSEJO
            ' A single missing prerequisite becomes the condition key itself. With several, the
            ' key is left empty and each prerequisite is added to the condition's subject list
            ' instead.
            If list_matrequisito_faltantes.Count = 1 Then
                objInscripcionxConsejo = New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.REQUISITOS_MATERIAS, CType(list_matrequisito_faltantes(0), MAT_REQUISITO).mrequisito, 0)
            Else
                objInscripcionxConsejo = New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.REQUISITOS_MATERIAS, "", 0)
                For i As Short = 0 To list_matrequisito_faltantes.Count - 1
                    objInscripcionxConsejo.InsertalMateriasCondicionales(CType(list_matrequisito_faltantes(i), MAT_REQUISITO).mrequisito)
                Next
            End If
            ' Merges this condition, with its subject list, into the council list passed by
            ' reference.
            objInscripcionxConsejo.Inserta_Actualiza_lInscripcionxConsejo(lInscripcionxConsejoLocal, objInscripcionxConsejo.Regresa_lMateriasCondicionales)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the reason prefix shown before a prerequisite's name. Each text ends in padding
    ''' spaces so the appended name stays separated, and any state not listed falls back to the
    ''' generic "missing" text.
    ''' </summary>
    Private Function Regresa_Mensaje_Estado_Materia(edo_requisito As EDOMATERIAS) As String
        Select Case edo_requisito
            Case EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR
                Return "porque esta CURSANDO la materia requisito:    "

            Case EDOMATERIAS.PRE
                Return "porque esta PRE-INSCRITA la materia requisito:    "

            Case EDOMATERIAS.RC2
                Return "porque esta CURSANDO la materia requisito:    "

            Case EDOMATERIAS.SDE
                Return "porque esta tiene REPROBADA 2 VECES la materia requisito:    "

            Case EDOMATERIAS.REP
                Return "porque esta tiene REPROBADA la materia requisito:    "

            Case EDOMATERIAS.SIG, EDOMATERIAS.NOB, EDOMATERIAS.NOP, EDOMATERIAS.PCU
                Return "porque NO HA CURSADO la materia requisito:    "
        End Select
        Return "porque FALTA la materia requisito:    "
    End Function

    ''' <summary>
    ''' Only the "X" modality combined with es_servicio is turned into "C"; every other input is
    ''' returned unchanged.
    ''' </summary>
    Public Function Regresa_Modalidad_SS_con_Autorizacion(tipo_modalidad_ss As Char, es_servicio As Boolean) As Char
        If tipo_modalidad_ss = "X"c AndAlso es_servicio Then
            Return "C"c
        End If
        Return tipo_modalidad_ss
    End Function

    ''' <summary>
    ''' Matches the integer key against each record's ClaveMateriaRevalidacionNormal, not its plan
    ''' key.
    ''' </summary>
    Public Function Esta_PreInscrita(clave_materia As Integer, list_mat_preinscritas As ArrayList) As Boolean
        Dim obj_mat_pre_inscrita As MAT_PRE_INSCRITAA
        If Not list_mat_preinscritas Is Nothing AndAlso list_mat_preinscritas.Count > 0 Then
            For i As Short = 0 To list_mat_preinscritas.Count - 1
                obj_mat_pre_inscrita = CType(list_mat_preinscritas(i), MAT_PRE_INSCRITAA)
                If obj_mat_pre_inscrita.ClaveMateriaRevalidacionNormal = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks up the first record whose revalidated key equals clave_materia and marks the modality
    ''' as REV_NORMAL. The ByRef key is written only when the record's own key differs; otherwise
    ''' the caller's value is left as it was.
    ''' </summary>
    Public Function Buscar_Revalidada_list_mat_revalidadas_encontrada2(list_mat_revalidadas_encontrada As ArrayList, clave_materia As String, ByRef clave_materia_revalidada As String, ByRef obj_tipo_modalidad_pre As TIPO_MODALIDAD_PRE) As Boolean
        Dim pMAT_REV_USADA As MAT_REV_USADAA
        Dim bResultado As Boolean = False
        If Not list_mat_revalidadas_encontrada Is Nothing AndAlso list_mat_revalidadas_encontrada.Count > 0 Then
            For i As Short = 0 To list_mat_revalidadas_encontrada.Count - 1
                pMAT_REV_USADA = CType(list_mat_revalidadas_encontrada(i), MAT_REV_USADAA)
                If pMAT_REV_USADA.CLaveRevalidada = clave_materia Then
                    If CType(list_mat_revalidadas_encontrada(i), MAT_REV_USADAA).Clave <> clave_materia Then
                        clave_materia_revalidada = CType(list_mat_revalidadas_encontrada(i), MAT_REV_USADAA).Clave
                    End If
                    bResultado = True
                    obj_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.REV_NORMAL
                    Exit For
                End If
            Next

            If bResultado Then
                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Matches on CLaveRevalidada, while Existe_Materia_lmaterias_revalidadas_encontradas below
    ''' matches on Clave for the same record type.
    ''' </summary>
    Public Function Existe_Materia_lmaterias_revalidadas_encontradas2(clave_materia As String, lmaterias_revalidadas As ArrayList) As Boolean
        Dim pMAT_REV_USADA As MAT_REV_USADAA
        If Not lmaterias_revalidadas Is Nothing AndAlso lmaterias_revalidadas.Count > 0 Then
            For Each rUsada As Object In lmaterias_revalidadas
                pMAT_REV_USADA = DirectCast(rUsada, MAT_REV_USADAA)
                If pMAT_REV_USADA.CLaveRevalidada = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Inserta una materia en la lista segun el tipo de lista que se envie
    ''' </summary>
    Public Function Inserta_materia_lMaterias(tipo_lista As LMATERIAS, claveMateriaPreinscrita As String, ByRef lista As ArrayList, area_new As AREAS, claveMateriaPlan As String, claveMateriaIntermedia As String,
                                            obj_tipo_autorizacion_pre As TIPO_MODALIDAD_PRE, nivel As Short, tipo_materia_preinscrita As TIPOMATERIAS, esta_preinscrita_autorizada As Short, num_oportunidad As Short, ByRef lista_elect As ArrayList, tipoElectivaLibre As Short, str_grupos As String, str_usuario As String, list_mat_revalidadas_encontrada As ArrayList, clave_tipo_materia As TIPOS_MATERIAS, incluyente As Boolean, modular As Boolean, Optional ByVal lista_pre As ArrayList = Nothing, Optional ByRef lista_pre_todas As ArrayList = Nothing) As Boolean
        ' Only two list types are handled; any other tipo_lista returns False without touching the
        ' lists.
        Select Case tipo_lista
            Case LMATERIAS.PRE_INSCRITAS 'Lista de materias preinscritas
                Dim lista_mat_revalidadas As New ArrayList
                lista_mat_revalidadas.Add(New MAT_REV_PRE(claveMateriaPreinscrita, EDOMATERIAS.PRE))
                If Not lista Is Nothing Then
                    ' The new record is stamped with today's short date, a "groups user" label and
                    ' the fixed "X" modality.
                    Dim obj_tmp_mat_preinsc As New MAT_PRE_INSCRITAA(claveMateriaPreinscrita, Today.ToShortDateString(),
                              str_grupos & " " & str_usuario, area_new, claveMateriaPlan, obj_tipo_autorizacion_pre,
                              num_oportunidad,
                              nivel, tipo_materia_preinscrita, esta_preinscrita_autorizada, "X"c, tipoElectivaLibre, claveMateriaIntermedia, clave_tipo_materia, incluyente, modular)
                    Dim pMAT_PRE_INSCRITA As MAT_PRE_INSCRITAA = Nothing
                    For i As Integer = 0 To lista.Count - 1
                        pMAT_PRE_INSCRITA = CType(lista(i), MAT_PRE_INSCRITAA)
                        ' A non-inclusive subject already present under the same plan key is
                        ' rejected. Inclusive subjects skip this check, so several of them can
                        ' share a plan key. The electives list is updated even on rejection.
                        If pMAT_PRE_INSCRITA.ClaveMateriaPlan = claveMateriaPlan AndAlso incluyente = False Then
                            lista_elect = Actualiza_List_Mat_Electivas_Opcion(lista_elect, claveMateriaPreinscrita, False, True)
                            Return False
                        End If
                    Next
                    lista.Add(obj_tmp_mat_preinsc)
                Else
                    ' When lista is Nothing, a new list is created and lista_pre_todas is also
                    ' reset to a new empty list.
                    lista = New ArrayList
                    lista_pre_todas = New ArrayList
                    Dim obj_tmp_mat_preinsc As New MAT_PRE_INSCRITAA(claveMateriaPreinscrita, Today.ToShortDateString(),
                          str_grupos & " " & str_usuario, area_new, claveMateriaPlan, obj_tipo_autorizacion_pre,
                          num_oportunidad,
                          nivel, tipo_materia_preinscrita, esta_preinscrita_autorizada, "X"c, tipoElectivaLibre, claveMateriaIntermedia, clave_tipo_materia, incluyente, modular)
                    lista.Add(obj_tmp_mat_preinsc)
                End If
                ' Marks the pre-enrolled subject in the electives list with the same arguments
                ' used in the rejection path.
                lista_elect = Actualiza_List_Mat_Electivas_Opcion(lista_elect, claveMateriaPreinscrita, False, True)
                Return True
            ' Session mode re-adds only the session entries that match both the plan key and the
            ' subject key. The subject-type, inclusive and modular values are copied from the
            ' session entry instead of the parameters.
            Case LMATERIAS.PRE_INSCRITASxSESION
                If Not lista_pre Is Nothing AndAlso lista_pre.Count > 0 Then
                    For Each objMatInscritaaporsesion As MAT_PRE_INSCRITAA In lista_pre
                        If objMatInscritaaporsesion.ClaveMateriaPlan = claveMateriaPlan AndAlso objMatInscritaaporsesion.ClaveMateria = claveMateriaPreinscrita Then
                            If Not lista Is Nothing AndAlso lista.Count > 0 Then
                                Dim pObjMatpre As New MAT_PRE_INSCRITAA(claveMateriaPreinscrita, Today.ToShortDateString, str_grupos & " " & str_usuario, area_new, claveMateriaPlan, obj_tipo_autorizacion_pre,
                                                                 num_oportunidad, nivel, tipo_materia_preinscrita, esta_preinscrita_autorizada, "X"c, tipoElectivaLibre, claveMateriaIntermedia, objMatInscritaaporsesion.TipoMateriaRevalidacionNormal, objMatInscritaaporsesion.Incluyente, objMatInscritaaporsesion.Modular)
                                Dim pMAT_PRE_INSCRITA As MAT_PRE_INSCRITAA = Nothing
                                For i As Integer = 0 To lista.Count - 1
                                    pMAT_PRE_INSCRITA = CType(lista(i), MAT_PRE_INSCRITAA)
                                    ' This check does not depend on the current list entry. Any
                                    ' non-empty list rejects the subject when it is found in the
                                    ' revalidated list under the NOPREINSCRITA search mode.
                                    If Existe_Materia_lmaterias_revalidadas(claveMateriaPreinscrita, list_mat_revalidadas_encontrada, EDOBUSCAPRE.NOPREINSCRITA) Then

                                        lista_elect = Actualiza_List_Mat_Electivas_Opcion(lista_elect, claveMateriaPreinscrita, False, True)
                                        Return False
                                    End If
                                Next
                                lista.Add(pObjMatpre)
                            Else
                                lista = New ArrayList
                                Dim pObjMatpre As New MAT_PRE_INSCRITAA(claveMateriaPreinscrita, Today.ToShortDateString, str_grupos & " " & str_usuario, area_new, claveMateriaPlan, obj_tipo_autorizacion_pre,
                                                                 num_oportunidad, nivel, tipo_materia_preinscrita, esta_preinscrita_autorizada, "X"c, tipoElectivaLibre, claveMateriaIntermedia, objMatInscritaaporsesion.TipoMateriaRevalidacionNormal, objMatInscritaaporsesion.Incluyente, objMatInscritaaporsesion.Modular)
                                lista.Add(pObjMatpre)
                            End If
                            lista_elect = Actualiza_List_Mat_Electivas_Opcion(lista_elect, claveMateriaPreinscrita, False, True)
                        End If
                    Next
                End If
        End Select
        ' The session branch reaches this line even after adding records, so it never returns
        ' True.
        Return False
    End Function


    ''' <summary>
    ''' Regresa True si el nivel es largo
    ''' </summary>
    Public Function Es_Nivel_Largo(int_nivel As Short, lniveles As ArrayList) As Boolean
        ' The list holds Objects, so the equality is resolved at run time against the Short level.
        If Not lniveles Is Nothing AndAlso lniveles.Count > 0 Then
            For i As Short = 0 To lniveles.Count - 1
                If lniveles(i) = int_nivel Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' A student who meets the credit requirements keeps the given modality. Otherwise semester 7
    ''' forces "A", semester 8 forces "C", and any other semester keeps the given value.
    ''' </summary>
    Public Function Calcula_Nivel_Servicio_Social_Extra(semestre_actual As Short, cumple_requisitos_creditos As Boolean, tipo_modalidad_SS As Char) As Char
        If cumple_requisitos_creditos Then
            Return tipo_modalidad_SS
        Else
            If semestre_actual = 7 Then
                Return "A"c
            ElseIf semestre_actual = 8 Then
                Return "C"c
            Else
                Return tipo_modalidad_SS
            End If
        End If
    End Function

    Public Function Existe_Materia_lmaterias_revalidadas_encontradas(clave_materia As String, lmaterias_revalidadas As ArrayList) As Boolean
        Dim pMAT_REV_USADA As MAT_REV_USADAA
        If Not lmaterias_revalidadas Is Nothing AndAlso lmaterias_revalidadas.Count > 0 Then
            For Each rUsada As Object In lmaterias_revalidadas
                pMAT_REV_USADA = DirectCast(rUsada, MAT_REV_USADAA)
                If pMAT_REV_USADA.Clave() = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function



    ''' <summary>
    ''' Collects every pre-enrolled record whose plan key or own subject key equals claveMateria. A
    ''' new list is returned, empty when nothing matches.
    ''' </summary>
    Public Function Busca_Materias_PreInscritas(claveMateria As String, LMateriasPreinscritas As ArrayList) As List(Of MAT_PRE_INSCRITAA)
        Dim lMatpreMateriaselectas As New List(Of MAT_PRE_INSCRITAA)
        If Not LMateriasPreinscritas Is Nothing AndAlso LMateriasPreinscritas.Count > 0 Then
            For Each obj As Object In LMateriasPreinscritas
                Dim obj_mat_pre_encontrada As MAT_PRE_INSCRITAA = CType(obj, MAT_PRE_INSCRITAA)
                If obj_mat_pre_encontrada.ClaveMateriaPlan = claveMateria OrElse obj_mat_pre_encontrada.ClaveMateria = claveMateria Then
                    lMatpreMateriaselectas.Add(obj_mat_pre_encontrada)
                End If
            Next
        End If
        Return lMatpreMateriaselectas
    End Function


    ''' <summary>
    ''' Valida que una materia este inscrita
    ''' </summary>
    Public Function ValidarMateriaInscrita(list_matinscritas_preinscritas As ArrayList, clave_materia As String) As Boolean
        ' Every element is cast to MAT_INSCRITAA, so the list must hold only that type. A match on
        ' either the plan key or the revalidated key counts.
        If Not list_matinscritas_preinscritas Is Nothing AndAlso list_matinscritas_preinscritas.Count > 0 Then
            Dim pMatInscritaa As MAT_INSCRITAA
            For i As Short = 0 To list_matinscritas_preinscritas.Count - 1
                pMatInscritaa = CType(list_matinscritas_preinscritas(i), MAT_INSCRITAA)
                If clave_materia = pMatInscritaa.RegresaMateriaPlanEstudio OrElse clave_materia = CType(list_matinscritas_preinscritas(i), MAT_INSCRITAA).RegresaMateriaRevalidada Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function


    ''' <summary>
    ''' Valida que una materia este preinscrita
    ''' </summary>
    Public Function ValidarMateriaPreInscrita(list_preinscritas As ArrayList, clave_materia As String) As Boolean
        ' Matches either the plan key or the subject key of each pre-enrolled record.
        If Not list_preinscritas Is Nothing AndAlso list_preinscritas.Count > 0 Then
            Dim pMatPreInscritaa As MAT_PRE_INSCRITAA
            For i As Short = 0 To list_preinscritas.Count - 1
                pMatPreInscritaa = CType(list_preinscritas(i), MAT_PRE_INSCRITAA)
                If clave_materia = pMatPreInscritaa.ClaveMateriaPlan OrElse clave_materia = CType(list_preinscritas(i), MAT_PRE_INSCRITAA).ClaveMateria Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' No return type is declared, so the Boolean comes back as Object. Deletion is decided only
    ''' when the subject has a temporary revalidation or a revalidation authorization; otherwise the
    ''' result is False.
    ''' </summary>
    Public Function ParaBorrarDirecto(solo_rev_temp As Boolean, tieneRevalidacionAutorizacion As Boolean, clave_materia_preinscrita As String, str_plan As String, str_carrera As String, list_matrevalidadas As ArrayList, int_ultimo_plan As Integer, list_materias As ArrayList, ByRef vieneElectiva As Boolean, autorizaciones As String, clave_materia_revalidada_tmp As String, sqlconexion As SqlConnection)
        Dim bEliminarDirecto As Boolean = False
        If solo_rev_temp OrElse tieneRevalidacionAutorizacion Then
            ' The plan strings are converted with CShort, so non-numeric or out-of-range values
            ' throw.
            If Busca_Revalida_Electiva(clave_materia_preinscrita, CShort(str_plan), str_carrera, list_matrevalidadas, CShort(int_ultimo_plan), list_materias) Then
                bEliminarDirecto = True
                ' An elective revalidation is deleted directly, and the caller is told through
                ' vieneElectiva. That flag is left unchanged on every other path.
                vieneElectiva = True
            Else
                bEliminarDirecto = Es_Optativa_o_Complementaria_TE(sqlconexion, clave_materia_revalidada_tmp)
                ' An elective or complementary revalidated subject is not deleted directly. Any
                ' other subject is deleted directly only when there are no authorizations.
                If bEliminarDirecto Then bEliminarDirecto = False Else If autorizaciones = "" Then bEliminarDirecto = True
            End If
        End If
        Return bEliminarDirecto
    End Function
End Class
