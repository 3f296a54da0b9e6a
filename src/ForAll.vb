' ForAll holds enrollment constants and helpers that keep a student's in-memory ArrayLists up to
' date: enrolled subjects (MAT_INSCRITAA), enrollment requests (MAT_SOL_ALTAS) and revalidation
' pairs (MAT_REV_USADAA) linking a subject key to a revalidated key with a state. Most helpers
' search a list by subject key. When they change an entry, they take it out, modify it and insert
' it back at the same index, so list order never changes. Existe_Materia_lmaterias_revalidadas2 is
' the shared matcher for insert, remove and state changes: it treats an enrolled entry as matching
' a key when a revalidation pair in state CUR or REV_CUR links that key to the entry's plan key.
' Other helpers check English subjects, prerequisite lists and per-level totals from DataTables.
Partial Public Class ForAll
    Public Const GPO_SUP_ESC_VIS As String = "supervisoresescolarvisual"
    Public Const GPO_COMP As String = "grupo-computacion"
    Public Const GPO_COORD_LIC As String = "coordinadores-licenciatura"
    Public Const GPO_COORD_POSG As String = "coordinadoresposgrado"
    Public Const JEFE_DEP_ESC As String = "jefedepartamentoescolar"
    Public Const DIR_ESC_VIS As String = "direccionescolarvisual"
    Public Const GRUPO_ALUMNOS As String = "alumnos-habitat"

    Public Const AVISO_NO_ABRIRA_PLAN As String = "La Materia no se puede PRE-INSCRIBIR porque la materia no se abrirá para el plan de estudios"
    ''' <summary>
    ''' Three-digit codes are kept as strings so leading zeros survive comparison; HABITAT is
    ''' compared with the faculty code in Tiene_Listas_Requisito_Completas.
    ''' </summary>
    Public Const CARHS As String = "824"
    Public Const CONTADURIA As String = "018"
    Public Const DERECHO As String = "020"
    Public Const ECONOMIA As String = "019"
    Public Const ENFERMERIA As String = "010"
    Public Const ESTOMA As String = "011"
    Public Const CIENCIAS_INFORMACION As String = "081"
    Public Const FEPZH As String = "092"
    Public Const HABITAT As String = "015"
    Public Const MEDICINA As String = "009"
    Public Const PSICOLOGIA As String = "021"
    Public Const UAMRA As String = "795"
    Public Const NIVELES_INGLES_NECESARIOS As Short = 3
    Public Const LIMITE_MATERIAS_TOTAL As Short = 9
    Public Const LIMITE_MATERIAS_ADELANTAR As Short = 2
    Public Const NIVEL_PARA_ADELANTAR_ELEC_SIN_PROM As Short = 5
    Public Const NIVEL_PERMITIDO_ADELANTAR As Short = 5
    Public Const MAX_MATERIAS_ECONOMIA As Integer = 8
    ''' <summary>
    ''' The two-argument If falls back to the default only when the key is absent; a value that is
    ''' present is converted to Integer, so it must be numeric or the field initializer throws.
    ''' </summary>
    Private ReadOnly PORT As Integer = If(System.Configuration.ConfigurationManager.AppSettings("PuertoSMTP"), "587")
    Private ReadOnly HOST As String = If(System.Configuration.ConfigurationManager.AppSettings("ServidorSMTP"), "smtp-mail.outlook.com")
    Private Const CORREO_ENVIO As String = "notificaciones@escuela.example"
    Private Const REG_ERRORES As String = "SIAE_log.txt"

#Region "Funciones Inscripciones"

#Region "Listas Materias Inscritas"
    ''' <summary>
    ''' Returns True only when a new enrolled entry is appended, and False when the subject was
    ''' already enrolled (its state is then refreshed) or an exception occurred. The entry is built
    ''' from the preinscription whose plan key or key equals clave_materia. If none matches, a
    ''' default MAT_PRE_INSCRITAA supplies the fields.
    ''' </summary>
    Public Function Inserta_materia_lMaterias_Inscritas(ByVal clave_materia As String, ByRef lista_inscritas As ArrayList, ByVal lista_preinscritas As ArrayList, ByVal obj_tipo_proceso As TIPOS_PROCESOS, ByVal lmaterias_revalidadas_encontradas As ArrayList, ByVal clave_paquete As String, ByVal clave_grupo As String) As Boolean

        Dim obj_mat_preinscrita As MAT_PRE_INSCRITAA = New MAT_PRE_INSCRITAA
        Dim obj_aux_mat_pre As MAT_PRE_INSCRITAA
        Dim obj_mat_inscrita As MAT_INSCRITAA
        Dim obj_aux_mat_inscrita As MAT_INSCRITAA

        ' The first preinscription matching on either key wins; later duplicates are ignored.
        For Each obj_aux_mat_pre In lista_preinscritas
            If obj_aux_mat_pre.ClaveMateriaPlan = clave_materia OrElse obj_aux_mat_pre.ClaveMateria = clave_materia Then
                obj_mat_preinscrita = obj_aux_mat_pre
                Exit For
            End If
        Next

        Try
            If Not lista_inscritas Is Nothing Then
                obj_mat_inscrita = New MAT_INSCRITAA
                obj_aux_mat_inscrita = New MAT_INSCRITAA

                For i_cont As Integer = 0 To lista_inscritas.Count - 1
                    obj_aux_mat_inscrita = CType(lista_inscritas(i_cont), MAT_INSCRITAA)
                    ' An entry counts as already enrolled when its plan key equals the key, or
                    ' when a CUR/REV_CUR revalidation pair links clave_materia to this entry's
                    ' plan key.
                    If obj_aux_mat_inscrita.RegresaMateriaPlanEstudio = clave_materia OrElse Me.Existe_Materia_lmaterias_revalidadas2(clave_materia, lmaterias_revalidadas_encontradas, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, obj_aux_mat_inscrita) Then
                        ' MAT_INSCRITAA is a value type (it is used as Nullable elsewhere), so
                        ' CType yields a copy; the modified copy must be written back into the
                        ' same slot or the new state is lost.
                        Dim temp As MAT_INSCRITAA = CType(lista_inscritas(i_cont), MAT_INSCRITAA)
                        lista_inscritas.RemoveAt(i_cont)
                        temp.Asigna_Edo_Inscripcion(Regresa_Edo_Inscripcion_vs_Edo_Proceso(obj_tipo_proceso))
                        lista_inscritas.Insert(i_cont, temp)
                        ' Only the first matching entry is updated, and nothing is appended in
                        ' this case.
                        Return False
                    End If
                Next

                ' The plan key and the other attributes come from the preinscription, while
                ' clave_materia is stored as the third argument; the enrollment state is derived
                ' from the process type.
                obj_mat_inscrita = New MAT_INSCRITAA(obj_mat_preinscrita.ClaveMateriaPlan, obj_mat_preinscrita.NumOportunidad, clave_materia, obj_mat_preinscrita.ModalidadPreinscripcion, obj_mat_preinscrita.Nivel, obj_mat_preinscrita.TipoMateria, Regresa_Edo_Inscripcion_vs_Edo_Proceso(obj_tipo_proceso), clave_paquete, clave_grupo, obj_mat_preinscrita.TipoMateriaRevalidacionNormal)

                lista_inscritas.Add(obj_mat_inscrita)

                Return True
            Else
                ' lista_inscritas is ByRef, so the caller receives the newly created list holding
                ' the single entry.
                lista_inscritas = New ArrayList
                Dim obj_mat_inscritaN As MAT_INSCRITAA = New MAT_INSCRITAA(obj_mat_preinscrita.ClaveMateriaPlan, obj_mat_preinscrita.NumOportunidad, clave_materia, obj_mat_preinscrita.ModalidadPreinscripcion, obj_mat_preinscrita.Nivel, obj_mat_preinscrita.TipoMateria, Regresa_Edo_Inscripcion_vs_Edo_Proceso(obj_tipo_proceso), clave_paquete, clave_grupo, obj_mat_preinscrita.TipoMateriaRevalidacionNormal)
                lista_inscritas.Add(obj_mat_inscritaN)
                Return True
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary> Elimina una materia de una lista de materia inscritas </summary>
    ''' <param name="clave">Clave de la materiaq ue se va a eliminar</param>
    ''' <param name="lista_inscritas">Lista de las materias inscritas de un alumno</param>
    ''' <param name="lmaterias_revalidadas_encontradas">Lista de materias revalidadas de la materia que se están eliminando</param>
    ''' <returns>Regresa la lista de materias inscritas (quitando la materia que se está eliminado)</returns>
    Public Function Elimina_materias_lMaterias_Inscritas(ByVal clave As String, ByVal lista_inscritas As ArrayList, ByVal lmaterias_revalidadas_encontradas As ArrayList) As ArrayList
        ' Removes only the first entry that matches and mutates the caller's list in place; the
        ' return value is the same instance, or Nothing if Nothing was passed in.
        Try
            If Not lista_inscritas Is Nothing Then
                Dim obj_aux_mat_inscrita As MAT_INSCRITAA
                For i_cont As Integer = 0 To lista_inscritas.Count - 1
                    obj_aux_mat_inscrita = CType(lista_inscritas(i_cont), MAT_INSCRITAA)
                    ' A subject matches on its plan key, on its revalidated key, or when it is
                    ' paired with clave among the revalidations found, in state CUR or REV_CUR.
                    If obj_aux_mat_inscrita.RegresaMateriaPlanEstudio = clave OrElse obj_aux_mat_inscrita.RegresaMateriaRevalidada = clave OrElse Me.Existe_Materia_lmaterias_revalidadas2(clave, lmaterias_revalidadas_encontradas, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, obj_aux_mat_inscrita) Then
                        ' Returning right after RemoveAt keeps the loop from indexing past the end
                        ' of the list, which is now one item shorter.
                        lista_inscritas.RemoveAt(i_cont)
                        Return lista_inscritas
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        ' Exceptions are swallowed, so a failure returns the list as it stood, possibly unchanged.
        Return lista_inscritas
    End Function
    '-- Elimina de la memoria la lista de materias inscritas
    Public Function Elimina_lMaterias_Inscritas(ByVal lista_inscritas As ArrayList) As ArrayList
        ' Each slot is set to Nothing, but the list itself is passed ByVal. The caller's list
        ' therefore keeps its Count, with every entry Nothing, and the function returns Nothing.
        ' Example: a list with 3 items comes back as Nothing, while the caller's object still
        ' holds 3 Nothing slots unless the caller assigns the result.
        Try
            If Not lista_inscritas Is Nothing Then
                For i As Integer = 0 To lista_inscritas.Count - 1
                    lista_inscritas(i) = Nothing
                Next
                lista_inscritas = Nothing
            End If
        Catch ex As Exception
        End Try
        Return lista_inscritas
    End Function

    ''' <summary>
    ''' ALTAS_BAJAS maps straight to INSCRITA, while plain or DUI high/low processes map to request
    ''' states; any other process yields DESCONOCIDO.
    ''' </summary>
    Private Function Regresa_Edo_Inscripcion_vs_Edo_Proceso(ByVal obj_tipo_proceso As TIPOS_PROCESOS) As EDO_INSCRIPCION
        Select Case obj_tipo_proceso
            Case TIPOS_PROCESOS.ALTAS, TIPOS_PROCESOS.ALTAS_DUI
                Return EDO_INSCRIPCION.SOLICITA_ALTA
            Case TIPOS_PROCESOS.BAJAS, TIPOS_PROCESOS.BAJAS_DUI
                Return EDO_INSCRIPCION.SOLICITA_BAJA
            Case TIPOS_PROCESOS.ALTAS_BAJAS
                Return EDO_INSCRIPCION.INSCRITA
            Case Else
                Return EDO_INSCRIPCION.DESCONOCIDO
        End Select
    End Function
#End Region
#Region "Solicitud de altas"
    ''' <summary>
    ''' Linear search on the request key; a Nothing or empty list gives False.
    ''' </summary>
    Public Function Existe_Materia_Lista_Solicitadas(ByVal list_mat_solicita_alta As ArrayList, ByVal clave_materia As String) As Boolean
        If Not list_mat_solicita_alta Is Nothing AndAlso list_mat_solicita_alta.Count > 0 Then
            Dim obj_aux_sol_alta As MAT_SOL_ALTAS
            Dim i_cont As Short
            ' The index is a Short, so a list with more than 32768 items overflows in the CType
            ' conversion.
            For i_cont = 0 To CType(list_mat_solicita_alta.Count - 1, Short)
                obj_aux_sol_alta = CType(list_mat_solicita_alta(i_cont), MAT_SOL_ALTAS)
                If obj_aux_sol_alta.RegresaClaveMateria = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Only the first request with the key is marked. The entry is removed and reinserted at the
    ''' same index after AsignaUsada, the same write-back pattern used for enrolled entries. The
    ''' same list instance is returned.
    ''' </summary>
    Public Function MarcarUsada_Lista_Mat_Solicita_Altas(ByVal list_mat_solicita_alta As ArrayList, ByVal clave_materia As String, ByVal usada As Boolean) As ArrayList
        If Not list_mat_solicita_alta Is Nothing AndAlso list_mat_solicita_alta.Count > 0 Then
            Dim obj_aux_sol_alta As MAT_SOL_ALTAS
            Dim obj_mat_sol_alta As MAT_SOL_ALTAS
            Dim i_cont As Short
            For i_cont = 0 To CType(list_mat_solicita_alta.Count - 1, Short)
                obj_aux_sol_alta = CType(list_mat_solicita_alta(i_cont), MAT_SOL_ALTAS)
                If obj_aux_sol_alta.RegresaClaveMateria = clave_materia Then
                    obj_mat_sol_alta = CType(list_mat_solicita_alta(i_cont), MAT_SOL_ALTAS)
                    list_mat_solicita_alta.RemoveAt(i_cont)
                    obj_mat_sol_alta.AsignaUsada(usada)
                    list_mat_solicita_alta.Insert(i_cont, obj_mat_sol_alta)
                    Exit For
                End If
            Next
        End If
        Return list_mat_solicita_alta
    End Function
#End Region
#Region "Revalidadas usadas"
    ''' <summary>
    ''' Finds the first enrolled entry matching claveMateria, directly or through a CUR/REV_CUR
    ''' revalidation pair, and sets its enrollment state. When claveMateriaRevalidada is not empty,
    ''' it also records the pair (claveMateria, claveMateriaRevalidada) with the entry's subject
    ''' type. The ByRef list receives any new pair.
    ''' </summary>
    Public Function Cambiar_Edo_Inscripcion_List_Mat_Inscritas(ByVal lMatInscritas As ArrayList, ByVal claveMateria As String, ByVal estadoInscripcion As EDO_INSCRIPCION, ByVal claveMateriaRevalidada As String, ByRef lMateriasRevalidadadasEncontradas As ArrayList) As ArrayList
        If Not lMatInscritas Is Nothing AndAlso lMatInscritas.Count > 0 Then
            Dim obj_aux_mat_inscrita As MAT_INSCRITAA
            Dim obj_mat_inscrita As MAT_INSCRITAA
            Dim encontrado As Boolean = False
            ' The recorded state is CUR for a direct plan-key match and REV_CUR when the match
            ' came through a revalidation pair.
            Dim tipoEncontradaInicioSesion As EDOMATERIAS = EDOMATERIAS.CUR
            For i_cont As Short = 0 To CType(lMatInscritas.Count - 1, Short)
                obj_aux_mat_inscrita = CType(lMatInscritas(i_cont), MAT_INSCRITAA)
                If obj_aux_mat_inscrita.RegresaMateriaPlanEstudio = claveMateria Then
                    encontrado = True
                ElseIf Me.Existe_Materia_lmaterias_revalidadas2(claveMateria, lMateriasRevalidadadasEncontradas, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, obj_aux_mat_inscrita) Then
                    encontrado = True
                    tipoEncontradaInicioSesion = EDOMATERIAS.REV_CUR
                End If
                If encontrado Then
                    ' The flag is reset before processing, although Exit For ends the loop after
                    ' the first match anyway.
                    encontrado = False
                    obj_mat_inscrita = CType(lMatInscritas(i_cont), MAT_INSCRITAA)
                    lMatInscritas.RemoveAt(i_cont)
                    obj_mat_inscrita.Asigna_Edo_Inscripcion(estadoInscripcion)
                    If claveMateriaRevalidada <> "" Then
                        ' Inserta_Materia_lmaterias_revalidadas adds nothing when the list is
                        ' Nothing and skips a pair that is already present, so repeated calls do
                        ' not duplicate pairs.
                        lMateriasRevalidadadasEncontradas = Inserta_Materia_lmaterias_revalidadas(lMateriasRevalidadadasEncontradas, claveMateria, claveMateriaRevalidada, tipoEncontradaInicioSesion, CType(obj_mat_inscrita.Regresa_ClaveTipoMateria, TIPOS_MATERIAS), False)
                    End If
                    lMatInscritas.Insert(i_cont, obj_mat_inscrita)
                    Exit For
                End If
            Next
        End If
        Return lMatInscritas
    End Function

    ''' <summary>
    ''' A variant that changes the state of the first matching enrolled entry and reports its
    ''' position through indice, which stays untouched when nothing matches. It also resets every
    ''' revalidation pair keyed by clave_materia to CUR or REV_CUR; the pairs list is updated in
    ''' place, so the caller sees the change despite ByVal. clave_materia_revalidada is not read.
    ''' </summary>
    Public Function Cambiar_Edo_Inscripcion_List_Mat_Inscritas2(ByVal list_matinscritas As ArrayList, ByVal clave_materia As String, ByVal edo_inscripcion1 As EDO_INSCRIPCION, ByVal clave_materia_revalidada As String, ByRef indice As Short, ByVal lmaterias_revalidadas_encontradas As ArrayList) As ArrayList
        If Not list_matinscritas Is Nothing AndAlso list_matinscritas.Count > 0 Then
            Dim obj_aux_mat_inscrita As MAT_INSCRITAA
            Dim obj_mat_inscrita As MAT_INSCRITAA
            Dim encontrada As Boolean = False
            Dim edo_encontrada_ini As EDOMATERIAS = EDOMATERIAS.CUR
            For i_cont As Short = 0 To CType(list_matinscritas.Count - 1, Short)
                obj_aux_mat_inscrita = CType(list_matinscritas(i_cont), MAT_INSCRITAA)
                If obj_aux_mat_inscrita.RegresaMateriaPlanEstudio = clave_materia Then
                    encontrada = True
                ElseIf Me.Existe_Materia_lmaterias_revalidadas2(clave_materia, lmaterias_revalidadas_encontradas, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, obj_aux_mat_inscrita) Then
                    encontrada = True
                    ' REV_CUR records that the match came through a revalidation pair rather than
                    ' the plan key.
                    edo_encontrada_ini = EDOMATERIAS.REV_CUR
                End If
                If encontrada Then
                    encontrada = False
                    obj_mat_inscrita = CType(list_matinscritas(i_cont), MAT_INSCRITAA)
                    list_matinscritas.RemoveAt(i_cont)
                    obj_mat_inscrita.Asigna_Edo_Inscripcion(edo_inscripcion1)
                    ' Actualiza_edo_lmaterias_revalidadas matches pairs on either of their keys,
                    ' so pairs where clave_materia is the revalidated key are reset too.
                    lmaterias_revalidadas_encontradas = Actualiza_edo_lmaterias_revalidadas(lmaterias_revalidadas_encontradas, clave_materia, edo_encontrada_ini)
                    list_matinscritas.Insert(i_cont, obj_mat_inscrita)
                    indice = i_cont
                    Exit For
                End If
            Next
        End If
        Return list_matinscritas
    End Function

    ''' <summary>
    ''' A match needs the same key and either of the two given states. Passing the same state twice
    ''' tests a single state. Given an enrolled entry, the pair must also lead to its plan key.
    ''' </summary>
    Public Function Existe_Materia_lmaterias_revalidadas2(ByVal clave_materia As String, ByVal lmaterias_revalidadas As ArrayList, ByVal edo_materia As EDOMATERIAS, ByVal edo_materia2 As EDOMATERIAS, Optional ByVal inscrita As MAT_INSCRITAA? = Nothing) As Boolean
        ' The scan stops at the first entry that satisfies both the key filter and the state
        ' filter. An entry that matches the key but not the state does not end the search.
        Dim existe As Boolean = False
        If Not lmaterias_revalidadas Is Nothing AndAlso lmaterias_revalidadas.Count > 0 Then
            Dim aux_materia_rev As MAT_REV_USADAA
            For Each obj_materia_rev As MAT_REV_USADAA In lmaterias_revalidadas
                aux_materia_rev = obj_materia_rev
                If aux_materia_rev.Clave = clave_materia AndAlso (Not inscrita.HasValue OrElse aux_materia_rev.CLaveRevalidada = inscrita.Value.RegresaMateriaPlanEstudio) Then
                    If aux_materia_rev.Estado = edo_materia OrElse aux_materia_rev.Estado = edo_materia2 Then
                        existe = True
                        Exit For
                    End If
                End If
            Next
        End If
        Return existe
    End Function

    ''' <summary>
    ''' Unlike the other matcher, this one compares the pair's revalidated key (CLaveRevalidada)
    ''' with clave_materia, not Clave. PREINSCRITA looks for state PRE; NOPREINSCRITA looks for the
    ''' states listed below; any other tipo_uso returns False.
    ''' </summary>
    Public Function Existe_Materia_lmaterias_revalidadas(ByVal clave_materia As String, ByVal lmaterias_revalidadas_encontradas As ArrayList, ByVal tipo_uso As EDOBUSCAPRE) As Boolean
        Dim existe As Boolean = False
        Dim aux_materia_rev As MAT_REV_USADAA
        Select Case tipo_uso
            Case EDOBUSCAPRE.PREINSCRITA
                If Not lmaterias_revalidadas_encontradas Is Nothing AndAlso lmaterias_revalidadas_encontradas.Count > 0 Then
                    For Each obj_materia_rev As MAT_REV_USADAA In lmaterias_revalidadas_encontradas
                        aux_materia_rev = obj_materia_rev
                        If aux_materia_rev.CLaveRevalidada = clave_materia AndAlso aux_materia_rev.Estado = EDOMATERIAS.PRE Then
                            existe = True
                            Exit For
                        End If
                    Next
                End If
            Case EDOBUSCAPRE.NOPREINSCRITA
                Dim tmp_edo As EDOMATERIAS
                If Not lmaterias_revalidadas_encontradas Is Nothing AndAlso lmaterias_revalidadas_encontradas.Count > 0 Then
                    For Each obj_materia_rev As MAT_REV_USADAA In lmaterias_revalidadas_encontradas
                        tmp_edo = obj_materia_rev.Estado
                        ' The double negation reads as: the state equals one of NOB, NOC, NOP,
                        ' PCU, REP or SIG, or it is RC2. Example: state REP makes one inequality
                        ' false, so Not(...) is True and the pair matches; state PRE leaves every
                        ' inequality true, so it matches only if it were RC2.
                        If obj_materia_rev.CLaveRevalidada = clave_materia AndAlso (Not (tmp_edo <> EDOMATERIAS.NOB AndAlso tmp_edo <> EDOMATERIAS.NOC AndAlso tmp_edo <> EDOMATERIAS.NOP AndAlso tmp_edo <> EDOMATERIAS.PCU AndAlso tmp_edo <> EDOMATERIAS.REP AndAlso tmp_edo <> EDOMATERIAS.SIG AndAlso tmp_edo <> EDOMATERIAS.NOC) OrElse tmp_edo = EDOMATERIAS.RC2) Then
                            existe = True
                            Exit For
                        End If
                    Next
                End If
        End Select
        Return existe
    End Function

    ''' <summary>
    ''' Counts every pairing of an ini entry with a fin entry that has the same revalidated key, and
    ''' returns True when the count equals the ini count. Example: ini {A, B} and fin {B, A} give 2
    ''' = 2, so True. A Nothing or empty ini gives True; a non-empty ini with a Nothing or empty fin
    ''' gives 0 and therefore False.
    ''' </summary>
    Public Function Existen_Materias_lmaterias_revalidadas2(ByVal lmaterias_revalidadas_ini As ArrayList, ByVal lmaterias_revalidadas_fin As ArrayList) As Boolean
        Dim contador As Short = 0
        If Not lmaterias_revalidadas_ini Is Nothing AndAlso lmaterias_revalidadas_ini.Count > 0 AndAlso Not lmaterias_revalidadas_fin Is Nothing AndAlso lmaterias_revalidadas_fin.Count > 0 Then
            Dim aux_materia_rev_ini As MAT_REV_PRE
            Dim aux_materia_rev_fin As MAT_REV_PRE

            For Each obj_materia_rev_ini As MAT_REV_PRE In lmaterias_revalidadas_ini
                aux_materia_rev_ini = obj_materia_rev_ini
                For Each obj_materia_rev_fin As MAT_REV_PRE In lmaterias_revalidadas_fin
                    aux_materia_rev_fin = obj_materia_rev_fin
                    If aux_materia_rev_ini.Regresa_ClaveRevalidada = aux_materia_rev_fin.Regresa_ClaveRevalidada Then
                        contador += 1
                    End If
                Next
            Next
        End If
        If contador = If(lmaterias_revalidadas_ini Is Nothing, 0, lmaterias_revalidadas_ini.Count) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Every pair whose Clave or CLaveRevalidada equals clave_buscar receives the new state,
    ''' because there is no Exit For. Each pair is removed and reinserted at its own index, so order
    ''' and Count stay the same and the loop indices remain valid.
    ''' </summary>
    Public Function Actualiza_edo_lmaterias_revalidadas(ByVal lmaterias_revalidadas_encontradas As ArrayList, ByVal clave_buscar As String, ByVal edo As EDOMATERIAS) As ArrayList
        Dim i_cont As Short = 0
        If Not lmaterias_revalidadas_encontradas Is Nothing AndAlso lmaterias_revalidadas_encontradas.Count > 0 Then
            Dim obj_mat_rev_aux As MAT_REV_USADAA
            Dim obj_mat_rev As MAT_REV_USADAA
            For i_cont = 0 To CType(lmaterias_revalidadas_encontradas.Count - 1, Short)
                obj_mat_rev_aux = CType(lmaterias_revalidadas_encontradas.Item(i_cont), MAT_REV_USADAA)
                If obj_mat_rev_aux.Clave = clave_buscar OrElse obj_mat_rev_aux.CLaveRevalidada = clave_buscar Then
                    obj_mat_rev = obj_mat_rev_aux
                    obj_mat_rev.Estado(edo)
                    lmaterias_revalidadas_encontradas.RemoveAt(i_cont)
                    lmaterias_revalidadas_encontradas.Insert(i_cont, obj_mat_rev)
                End If
            Next
        End If
        Return lmaterias_revalidadas_encontradas
    End Function
    ''' <summary>
    ''' Appends the pair only when no existing entry has the same Clave and the same
    ''' CLaveRevalidada. A pair that differs in either key is added. Example: given (X, Y),
    ''' inserting (X, Z) adds a second entry. An empty list receives the new entry, while a Nothing
    ''' list stays Nothing and nothing is added.
    ''' </summary>
    Public Function Inserta_Materia_lmaterias_revalidadas(ByVal LMateriasRevalidadasEncontradas As ArrayList, ByVal clave As String, ByVal claveRevalidada As String, ByVal estado As EDOMATERIAS, ByVal tipoMateria As TIPOS_MATERIAS, ByVal incluyente As Boolean) As ArrayList
        Dim encontrada As Boolean = False
        If Not LMateriasRevalidadasEncontradas Is Nothing AndAlso LMateriasRevalidadasEncontradas.Count > 0 Then
            Dim obj_mat_rev_aux As MAT_REV_USADAA

            For i_cont As Short = 0 To CType(LMateriasRevalidadasEncontradas.Count - 1, Short)
                obj_mat_rev_aux = CType(LMateriasRevalidadasEncontradas.Item(i_cont), MAT_REV_USADAA)
                If Not (obj_mat_rev_aux.CLaveRevalidada <> claveRevalidada OrElse obj_mat_rev_aux.Clave <> clave) Then
                    encontrada = True
                    Exit For
                ElseIf obj_mat_rev_aux.Clave = clave AndAlso obj_mat_rev_aux.CLaveRevalidada = claveRevalidada Then
                    encontrada = True
                    Exit For
                End If
            Next
        End If
        If Not encontrada AndAlso Not LMateriasRevalidadasEncontradas Is Nothing Then
            LMateriasRevalidadasEncontradas.Add(New MAT_REV_USADAA(clave, claveRevalidada, estado, tipoMateria, incluyente))
        End If
        Return LMateriasRevalidadasEncontradas
    End Function

    ''' <summary>
    ''' True when any row's clave_materia equals the key. The column must be present, and a DBNull
    ''' value fails the String conversion.
    ''' </summary>
    Public Function Valida_Clave_Ingles(ByVal clave_materia As String, ByVal DT_Ingles As DataTable) As Boolean
        If Not DT_Ingles Is Nothing Then
            If DT_Ingles.Rows.Count > 0 Then
                Dim i_cont As Short
                For i_cont = 0 To CType(DT_Ingles.Rows.Count - 1, Short)
                    If CType(DT_Ingles.Rows(i_cont).Item("clave_materia"), String) = clave_materia Then

                        Return True
                    End If
                Next
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' With all four inputs present the lists count as complete. When any is Nothing, the result is
    ''' still True for grade "L" outside HABITAT, or for HABITAT grade "L" drawn by
    ''' LINEA_CONOCIMIENTO. Example: HABITAT, "L", another draw type and a missing table gives
    ''' False. str_plan is not read.
    ''' </summary>
    Public Function Tiene_Listas_Requisito_Completas(ByVal DT_ReqTaller As DataTable, ByVal list_matrequisito As ArrayList, ByVal list_matrevalidadas As ArrayList, ByVal list_matsiguientes As ArrayList, ByVal str_plan As Short, ByVal str_facultad As String, ByVal str_clave_grado As String, ByVal obj_tipoDibujaPlan As TIPO_DIBUJA_PLAN) As Boolean
        If DT_ReqTaller Is Nothing OrElse list_matrequisito Is Nothing OrElse list_matrevalidadas Is Nothing OrElse list_matsiguientes Is Nothing Then
            If obj_tipoDibujaPlan = TIPO_DIBUJA_PLAN.LINEA_CONOCIMIENTO AndAlso str_facultad = HABITAT And str_clave_grado = "L" Then
                Return True
            ElseIf str_facultad <> HABITAT AndAlso str_clave_grado = "L" Then
                Return True
            End If
            Return False
        Else
            Return True
        End If
    End Function
#End Region
#Region "Materias adelantar"
    ''' <summary>
    ''' Returns an empty string when the level is covered. Otherwise it sets obj_casos_2013 to
    ''' REQUISITO_TODAS_NIVEL and returns the message. Coverage means the preinscribed subjects at
    ''' nivel_llevar, minus English ones, plus the kardex rows with state "A" at that level, reach
    ''' total_materiasxnivel. Example: total 6, 4 preinscribed and 1 in the kardex gives 5 &lt; 6,
    ''' so the message is returned.
    ''' </summary>
    Public Function Valida_Materias_Totales_Nivel_llevar(ByVal list_mat_preinscritas As ArrayList, ByVal nivel_llevar As Short, ByVal total_materiasxnivel As Short, ByRef obj_casos_2013 As CASOS_2013, ByVal DT_Ingles As DataTable, ByVal DT_KARDEX As DataTable) As String
        Dim contadorNivel As Short = 0
        If Not list_mat_preinscritas Is Nothing AndAlso list_mat_preinscritas.Count > 0 Then
            Dim obj_aux_mat_pre As MAT_PRE_INSCRITAA
            For i_cont As Short = 0 To CType(list_mat_preinscritas.Count - 1, Short)
                obj_aux_mat_pre = CType(list_mat_preinscritas(i_cont), MAT_PRE_INSCRITAA)
                ' English subjects are identified by the preinscription's plan key against
                ' DT_Ingles and do not count toward the level total.
                If obj_aux_mat_pre.Nivel = nivel_llevar AndAlso Valida_Clave_Ingles(CType(list_mat_preinscritas(i_cont), MAT_PRE_INSCRITAA).ClaveMateriaPlan, DT_Ingles) = False Then _
                    contadorNivel += 1
            Next

            Dim contadorKardex As Short = 0
            If Not DT_KARDEX Is Nothing Then
                If DT_KARDEX.Rows.Count > 0 Then
                    For i_cont As Short = 0 To CType(DT_KARDEX.Rows.Count - 1, Short)
                        ' The kardex cells are compared late-bound, so the "nivel" value is
                        ' converted for comparison with the Short level.
                        If DT_KARDEX.Rows(i_cont).Item("estado_materia") = "A" AndAlso nivel_llevar = DT_KARDEX.Rows(i_cont).Item("nivel") Then
                            contadorKardex += 1
                        End If
                    Next
                End If
            End If
            'Se limita a que pueda preincribir mínimo todas las materias del nivel que le toca llevar
            If contadorNivel + contadorKardex < total_materiasxnivel Then
                obj_casos_2013 = CASOS_2013.REQUISITO_TODAS_NIVEL
                Return "Es requisito preinscribir el total de las materias del nivel que debe llevar, para poder adelantar materias."
            End If
        Else
            'Se limita a que pueda preincribir mínimo todas las materias del nivel que le toca llevar
            obj_casos_2013 = CASOS_2013.REQUISITO_TODAS_NIVEL
            Return "Es requisito preinscribir el total de las materias del nivel que debe llevar, para poder adelantar materias."
        End If
        Return ""
    End Function

#End Region
#End Region

End Class
