' Decides, for one subject a student is pre-registering, whether a revalidation or a staff
' authorization covers it and which pre-registration mode applies. RegresaCadenaRevalidar reads
' the tables of an authorization DataSet and builds a display text. Table 0 holds revalidation
' rows, table 1 authorization rows, table 2 third-time-plus-revalidation cases and table 3 pending
' conditional subjects. It reports its results through ByRef flags, a list filled by
' Inserta_lMatRevalidadas_Encontradas, and the caller's INSCRIPCIONXCONSEJO list. The helpers look
' up subject data in a MATERIAS list, map a revalidated key to the subject actually taken, test
' the latest plan through a NivelesFacade, pick the plan year, and split matching revalidations
' into a regular list and an "_electiva" list.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Collections
Imports System.Data.SqlClient

Partial Public Class ForAll
#Region "Revalidar"
    ''' <summary>
    ''' Returns only the detailed text, and every other result goes out ByRef. encontro_materia,
    ''' encontroAutorizacion, encontroRevalidacion and bandera_caso_3avez_revalidacion are only ever
    ''' set to True here, so whatever the caller passes in still counts. cadena_autorizada_mostrar
    ''' is appended to and never cleared.
    ''' </summary>
    Public Function RegresaCadenaRevalidar(ByVal DS_Materias_Autorizadas As DataSet, ByVal clave_materia As String, ByRef encontro_materia As Boolean, ByRef obj_tipo_modalidad_pre As TIPO_MODALIDAD_PRE, ByRef list_mat_revalidadas_encontrada As ArrayList, _
                        ByVal list_matrevalidadas As ArrayList, ByVal caso_3avez_revalidacion As Boolean, ByRef bandera_caso_3avez_revalidacion As Boolean, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal clave_carrera As String, ByVal nivel_preinscrita As Short, ByVal DT_PlanesEstudiosCarreras As DataTable, ByRef encontroAutorizacion As Boolean, ByRef encontroRevalidacion As Boolean, ByRef cadena_autorizada_mostrar As String, ByVal DT_Ingles As DataTable, _
                        ByVal str_plan As Short, ByVal str_carrera As String, ByVal int_ultimo_plan As Short, ByVal list_materias As ArrayList, ByVal str_facultad As String, ByVal tipoIngreso As Short, ByRef nivelxGeneracion As Short, ByVal generacion As Short, ByRef lInscripcionXConsejoLocal As ArrayList, ByVal claveUnica As String, ByVal periodoLectivo As Char, ByVal conexion As String, _
                        ByVal areaEspecializacion As Short) As String
        Dim cadena_mostrar As String = ""

        ' The found-revalidations list is rebuilt on every call, so any list the caller passed in
        ' is dropped.
        list_mat_revalidadas_encontrada = New ArrayList

        If caso_3avez_revalidacion = True Then
            ' Indexing Tables(2) assumes the DataSet carries at least three tables; table 1 is
            ' read later and table 3 only once an authorization row matches.
            If DS_Materias_Autorizadas IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(2) IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(2).Rows.Count > 0 Then
                If Existe_Materia_Caso_3ra_Vez_y_Revalidacion(DS_Materias_Autorizadas.Tables(2), clave_materia) = True Then
                    ' Once this flag is True, the plan check and the mode assignment for
                    ' authorization rows further down are skipped.
                    bandera_caso_3avez_revalidacion = True
                    encontro_materia = True
                End If
            End If
        End If

        ' A subject can be revalidated by more than one subject taken, so every matching row adds
        ' its own text and its own list entry.
        If DS_Materias_Autorizadas IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(0) IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(0).Rows.Count > 0 Then
            'leer todas las materias revalidadas, porque pueden ser mas de 1 a la misma materia
            For Each row As DataRow In DS_Materias_Autorizadas.Tables(0).Rows
                'Revalida aportando, cuando se le autoriza y revalidan materias en su preinscripcion
                If CStr(row.Item("clave_materia_inscribir")) = clave_materia Then
                    ' The full line with professor, subject, cycle, period and date goes to the
                    ' returned text, and a short dated line goes to cadena_autorizada_mostrar.
                    cadena_mostrar &= vbCrLf & CStr(row.Item("profesor")) & " autorizó PRE-INSCRIBIR la  Materia: " & CStr(row.Item("materia")) & " de clave " & CStr(row.Item("clave_materia_inscribir")) & " por REVALIDACION  en el ciclo escolar " & CStr(row.Item("clave_ciclo_escolar")) & " y periodo " & CStr(row.Item("periodo")) & " con fecha " & CStr(row.Item("fecha_autorizacion")) & vbCrLf
                    cadena_autorizada_mostrar &= vbCrLf & " REVALIDACION   registrada el:   " & CStr(row.Item("fecha_autorizacion")) & vbCrLf
                    If Busca_Revalida_Electiva(row.Item("clave_materia_inscribir"), str_plan, str_carrera, list_matrevalidadas, int_ultimo_plan, list_materias) = False OrElse Busca_Revalida_Electiva(row.Item("clave_materia_inscribir"), str_plan, str_carrera, list_matrevalidadas, int_ultimo_plan, list_materias) = True Then
                        ' The entry stores the revalidated key, the key being enrolled, state PRE,
                        ' the type code of the revalidated subject, the latest plan and False for
                        ' the last argument. The list is reassigned from the return value because
                        ' the helper may create it.
                        list_mat_revalidadas_encontrada = Inserta_lMatRevalidadas_Encontradas(row.Item("clave_materia_revalidada"), row.Item("clave_materia_inscribir"), EDOMATERIAS.PRE, list_mat_revalidadas_encontrada, Busca_ClaveTipoMateria(row.Item("clave_materia_revalidada"), list_materias), int_ultimo_plan, False) 'VERIFICAR SI LA MATERIA QUE LE AUTORIZARON ES UNA RAZON DE LAS QUE REVALIDO
                        encontro_materia = True
                        encontroRevalidacion = True
                        ' REV_TEMPORAL set here can be replaced at the mode assignment for
                        ' authorization rows when a matching authorization row reaches it.
                        obj_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.REV_TEMPORAL
                    End If
                End If
            Next
        End If

        If DS_Materias_Autorizadas IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(1) IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(1).Rows.Count > 0 Then
            Dim List_mat_condicionales As ArrayList = New ArrayList
            ' Adds a blank line between any text already present, including text passed in, and
            ' the authorization lines that follow.
            If cadena_autorizada_mostrar <> "" Then
                cadena_autorizada_mostrar = cadena_autorizada_mostrar & vbCrLf
            End If

            'manda a traer lista de materias revalidadas
            Dim existeClave As Boolean = False
            For Each row As DataRow In DS_Materias_Autorizadas.Tables(1).Rows
                ' Table 1 rows carry an authorization to take the subject without having taken the
                ' revalidating one; every matching row is processed.
                If CStr(row.Item("clave_materia")) = clave_materia Then

                    'aqui tambien encuentra las materias autorizadas a inscribir
                    'Revalida sin aportar, cuando se le autoriza una materia sin que la haya llevado
                    existeClave = True
                    cadena_mostrar &= vbCrLf & CStr(row.Item("profesor")) & " autorizó PRE-INSCRIBIR la Materia: " & CStr(row.Item("materia")) & " de clave " & CStr(row.Item("clave_materia")) & "  " & CStr(row.Item("nombre")).ToUpper & " en el ciclo escolar " & CStr(row.Item("clave_ciclo_escolar")) & " y periodo " & CStr(row.Item("periodo")) & " con fecha " & CStr(row.Item("fecha_autorizacion")) & vbCrLf
                    cadena_autorizada_mostrar &= vbCrLf & CStr(row.Item("nombre")).ToUpper & "   registrada el:   " & CStr(row.Item("fecha_autorizacion")) & vbCrLf

                    ' This block is skipped both when the third-time case was found above and when
                    ' the caller passed the flag in as True.
                    If bandera_caso_3avez_revalidacion = False Then

                        ' Besides its result, this call writes nivelxGeneracion back to the
                        ' caller.
                        Dim bandera_aplica_ultimo_plan As Boolean = Valida_Aplica_Ultimo_Plan(claveUnica, cicloEscolar, clave_carrera, nivel_preinscrita, clave_materia, DT_PlanesEstudiosCarreras, DT_Ingles, str_facultad, nivelxGeneracion, generacion, conexion, areaEspecializacion)
                        If bandera_aplica_ultimo_plan = True Then
                            'existe una materia revalidada para la autorizada
                            Dim bandera_encontro_materia_autorizada As Boolean = False '  se utiliza para saber si existe la clave de materia en el dataset (DS_Materias_Autorizadas.Tables(0).Rows)
                            Dim bandera_materia_fue_usada_para_revalidar_materia As Boolean = False 'se utiliza para saber si la clave materia ya fue usada para revalidar a otra (no se le inserta como autorizada)
                            ' Kept as Object so the comparisons below with table 0 keys and list
                            ' entries use late-bound VB equality.
                            Dim row_clave_materia_inscribir As Object = row.Item("clave_materia")
                            Dim clave_materia_revalidada_para_insertar As String = ""
                            'preguntar si si llevo la materia que la revalido, se le da de alta como booleana
                            If DS_Materias_Autorizadas.Tables(0).Rows.Count > 0 Then
                                ' Only the first table 0 row whose first column equals the
                                ' authorized key is considered, because of the Exit For further
                                ' down.
                                For Each row_revalidadas As Object In DS_Materias_Autorizadas.Tables(0).Rows
                                    If row_revalidadas.item(0) = row_clave_materia_inscribir Then
                                        ' Yields the key of the subject taken if a revalidation on
                                        ' int_ultimo_plan targets this key; otherwise the
                                        ' authorized key comes back unchanged.
                                        clave_materia_revalidada_para_insertar = BuscaMateriaRevalidada_MateriaAutorizada(list_matrevalidadas, row_clave_materia_inscribir, int_ultimo_plan, str_carrera)

                                        ' If the revalidation loop above already added an entry
                                        ' whose CLaveRevalidada equals this key, no second entry
                                        ' is inserted.
                                        For Each mat_revalidadaa As MAT_REV_USADAA In list_mat_revalidadas_encontrada
                                            If mat_revalidadaa.CLaveRevalidada = row_clave_materia_inscribir Then
                                                bandera_materia_fue_usada_para_revalidar_materia = True
                                                Exit For
                                            End If
                                        Next
                                        bandera_encontro_materia_autorizada = True
                                        Exit For
                                    End If
                                Next
                            End If

                            If bandera_encontro_materia_autorizada = True Then
                                If bandera_materia_fue_usada_para_revalidar_materia = False Then
                                    ' Unlike the revalidation insert, the type code here comes
                                    ' from clave_materia, the subject being enrolled.
                                    list_mat_revalidadas_encontrada = Inserta_lMatRevalidadas_Encontradas(clave_materia_revalidada_para_insertar, row_clave_materia_inscribir, EDOMATERIAS.PRE, list_mat_revalidadas_encontrada, Busca_ClaveTipoMateria(clave_materia, list_materias), int_ultimo_plan, False) 'SE INSERTA LA MATERIA REVALIDADA AUTORIZADA 
                                    encontro_materia = True
                                End If
                            End If
                        End If
                        ' Runs whether or not the plan check passed. With several matching rows
                        ' the last one decides, and it replaces a REV_TEMPORAL set earlier.
                        obj_tipo_modalidad_pre = row.Item("clave_tipo_autorizacion")

                    End If

                    ' Marked for every matching authorization row, including rows where the
                    ' third-time flag skipped the block above.
                    encontroAutorizacion = True
                End If
            Next

            ' VERIFICA SI EXISTE LA MATERIA A Buscar en el dataset de condicionales
            If existeClave = True Then

                'si trae info en la tabla de materias condicionadas
                If DS_Materias_Autorizadas.Tables(3) IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(3).Rows.Count > 0 Then
                    ' Counts the table 3 rows for this subject. Exactly one row uses the
                    ' single-row constructor; more rows build one object and add each pending key
                    ' to it.
                    Dim totalRows As Short = 0
                    'revisar que si la materia se autorizó 2 o mas veces revisar si cada vez autorizó condicionales o no.

                    'Creo que hay que revisar si se le autorizaron materias condicionales
                    'si su materia a inscribir tiene condiciones y se le autorizaron hay que revisar que materias le autorizaron.
                    For i As Short = 0 To DS_Materias_Autorizadas.Tables(3).Rows.Count - 1
                        If CStr(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("clave_materia")) = clave_materia Then
                            totalRows += 1
                        End If
                    Next


                    'si existe materia
                    If totalRows > 0 Then

                        ' i_ marks whether the shared object has been created yet. totalRows > 0
                        ' guarantees a matching row, so inscripcionCondicional is assigned before
                        ' the merge at the end.
                        Dim i_ As Short = 0
                        Dim inscripcionCondicional As INSCRIPCIONXCONSEJO

                        For i As Short = 0 To DS_Materias_Autorizadas.Tables(3).Rows.Count - 1
                            If CStr(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("clave_materia")) = clave_materia Then

                                If totalRows = 1 Then
                                    ' With a single row, its pending subject key goes straight
                                    ' into the constructor.
                                    inscripcionCondicional = New INSCRIPCIONXCONSEJO(clave_materia, CStr(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("id_inscripcionxConsejoTecnico")), CStr(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("id_tipoCondicional")), DS_Materias_Autorizadas.Tables(3).Rows(i).Item("clave_materia_pendiente"), 0) 'En el caso de la CEA se cambio el llenado automatico 147bis por 147BIS en todo el sistema una opcion subirlo las claves de estas matreias a mayusculas en Columbus son solo CEA y no se estan dando de alta sus condiciones en otros semestre.
                                Else
                                    If i_ = 0 Then
                                        ' Example with two rows whose pending keys are A and B:
                                        ' the first row builds the object with an empty pending
                                        ' key and its ids, then A and B are added. Ids from later
                                        ' rows are not used.
                                        inscripcionCondicional = New INSCRIPCIONXCONSEJO(clave_materia, CStr(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("id_inscripcionxConsejoTecnico")), CStr(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("id_tipoCondicional")), "", 0)
                                        i_ += 1
                                        inscripcionCondicional.InsertalMateriasCondicionales(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("clave_materia_pendiente")) 'DEVUELVE EL OBJETO COMPLETO
                                    Else
                                        inscripcionCondicional.InsertalMateriasCondicionales(DS_Materias_Autorizadas.Tables(3).Rows(i).Item("clave_materia_pendiente")) 'DEVUELVE EL OBJETO COMPLETO
                                    End If
                                End If

                            End If
                        Next
                        ' Merges the collected pending subjects into the caller's list of
                        ' INSCRIPCIONXCONSEJO entries.
                        inscripcionCondicional.Inserta_Actualiza_lInscripcionxConsejo(lInscripcionXConsejoLocal, inscripcionCondicional.Regresa_lMateriasCondicionales())
                    End If
                End If
            End If

        End If

        ' Final mode for the third-time case: REV_TEMPORAL if table 2 lists the subject, otherwise
        ' only when both an authorization and a revalidation flag are True.
        If caso_3avez_revalidacion = True Then
            ' No row-count test is needed here, since the lookup helper returns False on an empty
            ' table.
            If DS_Materias_Autorizadas IsNot Nothing AndAlso DS_Materias_Autorizadas.Tables(2) IsNot Nothing Then
                If Existe_Materia_Caso_3ra_Vez_y_Revalidacion(DS_Materias_Autorizadas.Tables(2), clave_materia) = True Then
                    obj_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.REV_TEMPORAL
                Else
                    If encontroAutorizacion = True AndAlso encontroRevalidacion = True Then
                        obj_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.REV_TEMPORAL
                    End If
                End If
            Else
                If encontroAutorizacion = True AndAlso encontroRevalidacion = True Then
                    obj_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.REV_TEMPORAL
                End If
            End If
        End If

        ' The short dated text reaches the caller only through cadena_autorizada_mostrar.
        Return cadena_mostrar
    End Function


    'verifica si la materia con la que revalida es una electiva
    Public Function Busca_Revalida_Electiva(ByVal clave_materia As String, ByVal plan As Short, ByVal carrera As String, ByVal list_matrevalidadas As ArrayList, ByVal int_ultimo_plan As Short, ByVal list_materias As ArrayList) As Boolean
        ' Returns True at the first revalidation on int_ultimo_plan for this key whose subject
        ' taken has type code "6". A missing or empty list gives False.
        If list_matrevalidadas IsNot Nothing AndAlso list_matrevalidadas.Count > 0 Then
            Dim matRevalidadaa As MAT_REVALIDADAA
            For i As Short = 0 To list_matrevalidadas.Count - 1
                matRevalidadaa = list_matrevalidadas(i)
                If matRevalidadaa.MateriaRevalidada = clave_materia AndAlso matRevalidadaa.Plan = int_ultimo_plan Then
                    If Busca_ClaveTipoMateria(matRevalidadaa.MateriaLlevada, list_materias) = "6" AndAlso Not Busca_ClaveTipoMateria(matRevalidadaa.MateriaLlevada, list_materias) = "7" Then
                        'si se encuentra la materia revalidada, no tiene caso buscar todas
                        Return True
                    End If
                End If
            Next
        End If
        Return False
    End Function
    Public Function Busca_Nombre_Materia2(ByVal clave_materia As String, ByVal list_materias As ArrayList) As String
        If list_materias IsNot Nothing AndAlso list_materias.Count > 0 Then
            ' OfType skips elements that are not MATERIAS. The name of the first match comes back,
            ' and "" comes back when there is no match or the name is Nothing.
            Dim nombre_materia As String = (From m As MATERIAS In list_materias.OfType(Of MATERIAS)() Where m.clave_materia.ToString = clave_materia).Select(Function(m) m.nombre).FirstOrDefault()
            Return If(nombre_materia, "")
        End If
        Return ""
    End Function
    Public Function Busca_ClaveTipoMateria(ByVal clave_materia As String, ByVal list_materias As ArrayList) As String
        If list_materias IsNot Nothing AndAlso list_materias.Count > 0 Then
            Dim materia As MATERIAS
            ' The typed loop variable casts each element, so every element must be a MATERIAS. The
            ' first match wins.
            For Each materia In list_materias
                If materia.clave_materia.ToString = clave_materia Then
                    Return materia.tipo_materia
                End If
            Next
        End If
        ' An empty string means the key was not found or the list was empty, so comparisons with
        ' "4", "6" or "7" then fail.
        Return ""
    End Function

    ''' <summary>
    ''' El método verifica que el Dataset contenga datos, a su vez si hay información, buscar si dentro del primer objeto DataTable se encuentra la 'clave_materia'
    ''' </summary>
    ''' <param name="DT_Materias_Autorizadas">Objeto DataTable donde verificara si existe la clave de la materia</param>
    ''' <param name="clave_materia">A buscar si se encuentra en el DataTable</param>
    ''' <returns>'Verdadero' Si la materia existe en el DataTable / 'Falso' Si la materia no se encuentra dentro del DataTable</returns>
    Private Function Existe_Materia_Caso_3ra_Vez_y_Revalidacion(ByVal DT_Materias_Autorizadas As DataTable, ByVal clave_materia As String) As Boolean
        ' Receives the table itself; callers pass Tables(2). The comparison with
        ' clave_materia_inscribir is late-bound, and an empty table returns False.
        If DT_Materias_Autorizadas.Rows.Count > 0 Then
            For i As Short = 0 To DT_Materias_Autorizadas.Rows.Count - 1
                If DT_Materias_Autorizadas.Rows(i).Item("clave_materia_inscribir") = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function


    Public Function Valida_Aplica_Ultimo_Plan(ByVal clave_unica As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal clave_carrera As String, ByVal nivel_preinscrita As Short, ByVal clave_materia As String, ByVal DT_PlanesEstudiosCarreras As DataTable, ByVal DT_Ingles As DataTable, _
                                              ByVal str_facultad As String, ByRef nivelxGeneracion As Short, ByVal generacion As Short, ByVal conexion As String, ByVal areaEspecializacion As Short) As Boolean
        ' Row 0 of DT_PlanesEstudiosCarreras is taken as the newest plan, so the table needs at
        ' least one row.
        Dim clave_plan_nuevo As Short = CInt(DT_PlanesEstudiosCarreras.Rows(0).Item("clave_plan_estudios"))
        Dim nivelesFacade As New Generar_Nivel_Actual.NivelesFacade(conexion, str_facultad)
        ' Writes the generation level back to the caller as a side effect of this check.
        nivelxGeneracion = nivelesFacade.GetNivelGeneracion(clave_carrera, clave_plan_nuevo, areaEspecializacion, generacion, cicloEscolar)
        ' clave_unica is converted with CLng, so it must be a numeric string.
        Dim nivel_inscribir_ultimo_plan As Integer = nivelesFacade.GetNivelLlevar(CLng(clave_unica), clave_carrera, clave_plan_nuevo, generacion, areaEspecializacion, cicloEscolar)
        ' Example: pre-registered at level 5 while the newest plan places the student at level 3,
        ' so this returns True unless Valida_Clave_Ingles matches the subject. Equal or lower
        ' levels give False.
        If nivel_preinscrita > nivel_inscribir_ultimo_plan Then
            If Valida_Clave_Ingles(clave_materia, DT_Ingles) = False Then
                Return True
            End If
        End If
        Return False
    End Function
    Public Function Inserta_lMatRevalidadas_Encontradas(ByVal cve_revalidada As String, ByVal cve_encontrada As String, ByVal edo As EDOMATERIAS, ByVal list_mat_revalidadas_encontrada As ArrayList, ByVal clave_tipo_materia As TIPOS_MATERIAS, ByVal ultimoPlan As Short, ByVal incluyente As Boolean) As ArrayList
        ' Creates the list when given Nothing, so callers must keep the returned reference rather
        ' than rely on the argument.
        If list_mat_revalidadas_encontrada Is Nothing Then list_mat_revalidadas_encontrada = New ArrayList
        Dim mat_rev_usada As New MAT_REV_USADAA(cve_revalidada, cve_encontrada, edo, clave_tipo_materia, incluyente)

        ' Sets the plan on the new entry before it is added.
        mat_rev_usada.Plan(ultimoPlan)
        list_mat_revalidadas_encontrada.Add(mat_rev_usada)
        Return list_mat_revalidadas_encontrada
    End Function

    ''' <summary>
    ''' Busca en list_Revalidadas la materia revalidada de la clave de materia autorizada en una preinscripcion para regresarla si se encuentra en la lista (sin importar la carrera), si la registro en su plan o en otro 
    ''' si no devuelve la misma materia que se autorizo
    ''' </summary>
    ''' <param name="list_matrevalidadas"></param>
    ''' <param name="clave_materia_buscar"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function BuscaMateriaRevalidada_MateriaAutorizada(ByVal list_matrevalidadas As ArrayList, ByVal clave_materia_buscar As String, ByVal ultimo_plan As Integer, ByVal carrera As String) As String
        ' Defaults to the key searched. For example, an entry with MateriaRevalidada A,
        ' MateriaLlevada B and Plan equal to ultimo_plan makes this return B, and only the first
        ' such entry counts.
        Dim clave_retorno As String = clave_materia_buscar
        If list_matrevalidadas IsNot Nothing Then
            For Each matrev As Object In list_matrevalidadas
                Dim materiarev As MAT_REVALIDADAA = matrev
                If materiarev.MateriaRevalidada() = clave_materia_buscar AndAlso _
                    materiarev.Plan = ultimo_plan Then
                    clave_retorno = materiarev.MateriaLlevada
                    Exit For
                End If
            Next
        End If
        Return clave_retorno

    End Function
    Public Function Regresa_Ultimo_Plan(ByVal DT_PlanesEstudiosCarreras As DataTable, ByVal plan_estudios_alumno As String, ByVal ultimo_plan As Integer, ByVal nivel_materias_ultimo_plan As Short, ByRef bandera_ultimo_plan As Boolean, ByVal clave_carrera As String, _
                                        ByVal cicloEscolarInscribir As Calcular_Ciclo_Periodo.CicloEscolar, ByRef hubo_error As Boolean, ByRef [error] As String, ByVal sqlconexion As SqlConnection, ByVal str_facultad As String, ByVal str_clave_grado As String, ByVal DT_PLANES_3 As DataTable) As Integer
        ' Plan keys are compared with the cycle's start year here. When the cycle starts earlier
        ' than ultimo_plan, the latest plan of the career not above that year is used instead, and
        ' that lookup returns 0 on no row or on error.
        If cicloEscolarInscribir.AnioInicio < ultimo_plan Then
            ultimo_plan = Buscar_PlanxAnioCiclo_TE(cicloEscolarInscribir.AnioInicio, clave_carrera, hubo_error, [error], sqlconexion)
        End If

        'obteniendo si el plan mas alto tiene nivel. 1 sin nivel 2 con nivel
        Dim nivel_final As NIVELES = Regresa_Nivel_Final(str_facultad, str_clave_grado, DT_PLANES_3)

        ' Only an exact match with the student's plan sets bandera_ultimo_plan; the flag is never
        ' cleared here.
        If ultimo_plan = plan_estudios_alumno Then
            bandera_ultimo_plan = True
            Return ultimo_plan
        Else
            ' Returns the latest plan when its subjects reach a level beyond the final level
            ' parsed from DT_PLANES_3.
            If nivel_materias_ultimo_plan > nivel_final Then 'el nivel maximo en ese plan es mayor que el ultimo nivel registrado
                Return ultimo_plan
            Else
                ' Every exit below returns ultimo_plan; the loop only decides at which row the
                ' method stops.
                For m As Short = 0 To DT_PlanesEstudiosCarreras.Rows.Count - 1
                    If CStr(DT_PlanesEstudiosCarreras.Rows(m).Item("clave_plan_estudios")) = plan_estudios_alumno Then
                        If m = 1 Then
                            Return ultimo_plan 'lo encontro en el plan nuevo
                        End If
                    Else
                        If m > 1 Then
                            Return ultimo_plan 'el plan siguiente es mas alto que el alumno, se regresa al ultimo
                        End If
                    End If
                Next
                Return ultimo_plan
            End If
        End If
    End Function
    Private Function Buscar_PlanxAnioCiclo_TE(ByVal anio_ciclo_inscribir As Integer, ByVal carrera As String, ByRef hubo_error As Boolean, ByRef [error] As String, ByVal sqlconection As SqlConnection) As Integer
        Dim DT_PlanxAnioCiclo As New DataTable
        ' Takes the highest plan key not above the given year for the career; the values go in as
        ' parameters, not as concatenated text.
        Dim Select_Comando2 As String = " select top 1 clave_plan_estudios   from PlanesEstudios where clave_carrera = @clave_carrera and clave_plan_estudios <= " & _
                                    "@anio_ciclo_inscribir  order by clave_plan_estudios desc "
        Dim DA_PlanxAnioCiclo As SqlDataAdapter = New SqlDataAdapter(Select_Comando2, sqlconection)

        DA_PlanxAnioCiclo.SelectCommand.CommandType = CommandType.Text
        ' A career of Nothing is sent as an empty string.
        DA_PlanxAnioCiclo.SelectCommand.Parameters.AddWithValue("@clave_carrera", If(carrera, ""))
        DA_PlanxAnioCiclo.SelectCommand.Parameters.AddWithValue("@anio_ciclo_inscribir", anio_ciclo_inscribir)
        Try
            ' Opens the caller's connection, so it must be closed on entry.
            sqlconection.Open()

            DA_PlanxAnioCiclo.Fill(DT_PlanxAnioCiclo)
            If DT_PlanxAnioCiclo IsNot Nothing AndAlso DT_PlanxAnioCiclo.Rows.Count > 0 Then
                ' On a found row the connection is closed and the adapter disposed before the plan
                ' is returned.
                sqlconection.Close()
                If DA_PlanxAnioCiclo IsNot Nothing Then
                    DA_PlanxAnioCiclo.Dispose()
                    DA_PlanxAnioCiclo = Nothing
                End If
                Return CInt(DT_PlanxAnioCiclo.Rows(0).Item(0))
            End If
        Catch ex As Exception
            ' Any failure is reported through hubo_error and the message, and the method then
            ' falls through to return 0.
            hubo_error = True
            [error] = "Ocurrió un error al buscar el plan de estudios"
        End Try
        ' Closes the connection on the no-row and error paths.
        If sqlconection.State = ConnectionState.Open Then
            sqlconection.Close()
        End If

        Return 0
    End Function
    Public Function Regresa_Nivel_Final(ByVal facultad As String, ByVal clave_grado As String, ByVal DT_Plan_estudios As DataTable) As NIVELES
        ' Reads the number after the dash in orden_niveles of row 0. Example: "1-8" gives 8, or 9
        ' for HABITAT with grade "L". Without a dash, IndexOf returns -1, so the whole string is
        ' parsed.
        If facultad = ForAll.HABITAT Then
            If clave_grado = "L" Then
                Return CInt(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).Substring(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).IndexOf("-") + 1)) + 1
            Else
                Return CInt(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).Substring(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).IndexOf("-") + 1))
            End If
        Else
            Return CInt(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).Substring(CStr(DT_Plan_estudios.Rows(0).Item("orden_niveles")).IndexOf("-") + 1))
        End If
    End Function
    Public Sub BuscaMateriaRevalidada(ByVal list_matrevalidadas As ArrayList, ByVal clave_materia_buscar As String, ByVal plan_alumno As Integer, ByVal carrera As String, ByRef encontro_materia As Boolean, ByRef obj_tipo_modalidad_pre As TIPO_MODALIDAD_PRE, _
                                      ByVal edo As EDOMATERIAS, ByRef list_mat_revalidadas_encontrada As ArrayList, ByVal lplanes As ArrayList, _
                                      ByRef list_mat_revalidadas_encontrada_electiva As ArrayList, ByVal DT_TABLES_1 As DataTable, ByVal list_materias As ArrayList, ByVal opcionPreinscripcion As OPCION_PREINSCRIPCION)
        ' The subject's level is read from DT_TABLES_1 and used below to filter revalidations by
        ' plan level.
        Dim niveldemateria As Short = Regresa_Nivel_Materia(clave_materia_buscar, DT_TABLES_1)
        ' Reset before the early returns, so a Nothing list or no match leaves the flag False.
        encontro_materia = False
        If list_matrevalidadas Is Nothing Then Return

        ' Keeps entries that revalidate this key, except those whose plan is the student's plan,
        ' or the option is one of the three listed cases, and whose plan's nivelEstatico equals
        ' the subject level. lplanes is indexed by the plan value and read only when the first
        ' part is True.
        Dim matrevalidadas_revalidan As HashSet(Of MAT_REVALIDADAA) = New HashSet(Of MAT_REVALIDADAA)(From mat As MAT_REVALIDADAA In list_matrevalidadas Where (Not ((mat.Plan = plan_alumno OrElse opcionPreinscripcion = OPCION_PREINSCRIPCION.CASO_RECEPTOR_AMBOS OrElse opcionPreinscripcion = OPCION_PREINSCRIPCION.CASO_RECEPTOR_COMPLETO OrElse opcionPreinscripcion = OPCION_PREINSCRIPCION.CASO_JUBILADO) AndAlso CInt(lplanes.Item(CInt(mat.Plan)).item("nivelEstatico")) = niveldemateria) AndAlso mat.MateriaRevalidada = clave_materia_buscar) Select mat)
        ' The set is never Nothing; an empty set returns with the flag False and both lists
        ' untouched.
        If matrevalidadas_revalidan Is Nothing OrElse matrevalidadas_revalidan.Count = 0 Then Return
        For Each matrevutilizada As MAT_REVALIDADAA In matrevalidadas_revalidan
            ' Type codes "4" or "7" of the subject taken send the entry to the _electiva list, and
            ' any other code to the main list. Both lists are ByRef and replaced by the returned
            ' reference.
            If Busca_ClaveTipoMateria(matrevutilizada.MateriaLlevada, list_materias) = "4" OrElse Busca_ClaveTipoMateria(matrevutilizada.MateriaLlevada, list_materias) = "7" Then
                ' The entry stores MateriaLlevada in the first key slot and MateriaRevalidada in
                ' the second, with the entry's own plan and Incluyente value.
                list_mat_revalidadas_encontrada_electiva = Inserta_lMatRevalidadas_Encontradas(matrevutilizada.MateriaLlevada, matrevutilizada.MateriaRevalidada, edo, list_mat_revalidadas_encontrada_electiva, Busca_ClaveTipoMateria(matrevutilizada.MateriaLlevada, list_materias), CShort(matrevutilizada.Plan), matrevutilizada.Incluyente())
                InsertaPlanMateriaRevalidada(list_mat_revalidadas_encontrada_electiva, matrevutilizada)
            Else
                list_mat_revalidadas_encontrada = Inserta_lMatRevalidadas_Encontradas(matrevutilizada.MateriaLlevada, matrevutilizada.MateriaRevalidada, edo, list_mat_revalidadas_encontrada, Busca_ClaveTipoMateria(matrevutilizada.MateriaLlevada, list_materias), CShort(matrevutilizada.Plan), matrevutilizada.Incluyente())
                InsertaPlanMateriaRevalidada(list_mat_revalidadas_encontrada, matrevutilizada)
            End If
        Next
        ' Reached only when at least one entry matched, and it always sets REV_NORMAL.
        encontro_materia = True
        obj_tipo_modalidad_pre = TIPO_MODALIDAD_PRE.REV_NORMAL
    End Sub
#End Region

End Class
