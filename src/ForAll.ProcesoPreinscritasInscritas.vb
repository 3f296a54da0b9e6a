' Builds and adjusts the lists of enrolled and pre-enrolled subjects for an enrollment run. It
' also finds a career's latest plan of study and builds prerequisite lists.
' Regresa_Lista_Materias_Inscritas turns the enrolled-subject DataTable into MAT_INSCRITAA
' entries. It then walks them through Actualiza_Revalidadas_lista_Materias_Inscritas, which calls
' Modifica_lMaterias once per index. Last, it extracts the entries whose enrollment state is
' SOLICITA_ALTA. The steps share a ByRef error string, and each loop stops as soon as it is
' non-empty. Before a list is rebuilt, every entry of the old ArrayList passed in is set to
' Nothing, so callers must not reuse it.
Imports System.Data.SqlClient
Imports Calcular_Ciclo_Periodo
Imports Generar_Nivel_Actual

Partial Public Class ForAll


#Region "PROCESO DE MATERIAS PREINSCRITAS E INSCRITAS"
    ''' <summary>
    ''' Takes the entry at indice out of lista, adjusts it, and puts it back at the same position so
    ''' the caller's index stays valid. The INSCRITAS branch may leave the entry out, which shrinks
    ''' the list by one. Both branches look up the plan-of-study key with
    ''' Busca_Clave_Materia_Inscribir, but only for the modalities REV_NORMAL, ADELANTADA,
    ''' CONDICIONADA, _3RA_VEZ and REV_TEMPORAL. Any other list type leaves lista untouched.
    ''' </summary>
    Public Function Modifica_lMaterias(ByVal tipo_lista As LMATERIAS, ByVal lista As ArrayList, ByVal indice As Short, ByVal int_ultimo_plan As Short, ByVal str_carrera As String, ByVal DS_Kardex As DataSet, ByVal list_mat_electivas_opcion As ArrayList, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal plan As Short, ByVal generacion As Short, ByVal DT As DataTable, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal str_clave As String, ByVal cicloEscolarinscripcion As CicloEscolar, ByVal list_matrevalidadas As ArrayList, ByVal SqlConnection As SqlConnection, ByVal obj_proceso_realizar As PROCESO_REALIZAR, ByVal esWin As Boolean) As ArrayList
        Dim miEstado As EDOMATERIAS
        Try

            Select Case tipo_lista

                Case LMATERIAS.INSCRITAS
                    Dim clave_materiaplan As String = ""
                    Dim esta_aprobada As Boolean = False
                    If Not lista Is Nothing Then
                        Dim mat_inscrita As MAT_INSCRITAA
                        Dim clave_tipo_autorizacion As Short = 0
                        ' lista is an untyped ArrayList, so the entry at indice must be a
                        ' MAT_INSCRITAA or the assignment throws, which the Catch below turns into
                        ' the error text.
                        mat_inscrita = lista(indice)
                        lista.RemoveAt(indice)
                        If mat_inscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.REV_NORMAL OrElse mat_inscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.ADELANTADA OrElse mat_inscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.CONDICIONADA OrElse mat_inscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE._3RA_VEZ OrElse mat_inscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.REV_TEMPORAL Then

                            clave_materiaplan = Busca_Clave_Materia_Inscribir(tipo_lista, mat_inscrita.RegresaMateriaRevalidada, mat_inscrita.RegresaTipoModalidad, int_ultimo_plan, str_carrera, EDOMATERIAS.CUR, clave_tipo_autorizacion, DT_MateriasxPlanEstudios, plan, generacion, DT, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, DS_Kardex, mat_inscrita.Regresa_ClaveTipoMateria)

                            If [error] <> "" Then Return lista
                            ' OrElse short-circuits here. For INSCRIBIR or INSCRIBIR_POSGRADO with
                            ' esWin True, the entry is always put back and the kardex is not
                            ' consulted. Otherwise it is put back only if Esta_materia_Aprobada
                            ' returns False, so a subject already approved in DS_Kardex drops out
                            ' of the list.
                            If ((obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR_POSGRADO) AndAlso esWin) OrElse Esta_materia_Aprobada(DS_Kardex, clave_materiaplan, miEstado, esta_aprobada) = False Then
                                mat_inscrita.AgregaMateriaPlanEstudio(clave_materiaplan)
                                lista.Insert(indice, mat_inscrita)
                            End If
                            ' Only a lookup that left clave_tipo_autorizacion at
                            ' ELECTIVA_COMPLEMENTARIA passes the revalidated subject key to
                            ' Actualiza_List_Mat_Electivas_Opcion.
                            If clave_tipo_autorizacion = TIPO_AUTORIZA.ELECTIVA_COMPLEMENTARIA Then list_mat_electivas_opcion = Actualiza_List_Mat_Electivas_Opcion(list_mat_electivas_opcion, mat_inscrita.RegresaMateriaRevalidada, False, True)
                        Else
                            ' Entries with other modalities, such as NORMAL, go back unchanged,
                            ' with no lookup and no kardex check.
                            lista.Insert(indice, mat_inscrita)
                        End If
                    End If


                Case LMATERIAS.PRE_INSCRITAS, LMATERIAS.LPREINSCRITAS
                    Dim clave_materiaplan As String = ""
                    If Not lista Is Nothing Then
                        Dim mat_preinscrita As MAT_PRE_INSCRITAA
                        Dim clave_tipo_autorizacion As Short = 0
                        mat_preinscrita = lista(indice)
                        lista.RemoveAt(indice)
                        If mat_preinscrita.ModalidadPreinscripcion = TIPO_MODALIDAD_PRE.REV_NORMAL OrElse mat_preinscrita.ModalidadPreinscripcion = TIPO_MODALIDAD_PRE.ADELANTADA OrElse mat_preinscrita.ModalidadPreinscripcion = TIPO_MODALIDAD_PRE.CONDICIONADA OrElse mat_preinscrita.ModalidadPreinscripcion = TIPO_MODALIDAD_PRE._3RA_VEZ OrElse mat_preinscrita.ModalidadPreinscripcion = TIPO_MODALIDAD_PRE.REV_TEMPORAL Then
                            clave_materiaplan = Busca_Clave_Materia_Inscribir(tipo_lista, mat_preinscrita.ClaveMateria, mat_preinscrita.ModalidadPreinscripcion, int_ultimo_plan, str_carrera, EDOMATERIAS.PRE, clave_tipo_autorizacion, DT_MateriasxPlanEstudios, plan, generacion, DT, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, DS_Kardex, mat_preinscrita.TipoMateriaRevalidacionNormal)

                            If [error] <> "" Then Return lista
                            ' Only REV_NORMAL and REV_TEMPORAL entries take their level from the
                            ' resolved plan key in DT_MateriasxPlanEstudios. ADELANTADA,
                            ' CONDICIONADA and _3RA_VEZ keep the level they already had.
                            If mat_preinscrita.ModalidadPreinscripcion = TIPO_MODALIDAD_PRE.REV_NORMAL OrElse mat_preinscrita.ModalidadPreinscripcion = TIPO_MODALIDAD_PRE.REV_TEMPORAL Then
                                Dim nivel_materia As Short = Busca_Nivel_Materia(clave_materiaplan, DT_MateriasxPlanEstudios)
                                mat_preinscrita.Nivel(nivel_materia)
                            End If
                            mat_preinscrita.ClaveMateriaPlan(clave_materiaplan)
                            If clave_tipo_autorizacion = TIPO_AUTORIZA.ELECTIVA_COMPLEMENTARIA Then list_mat_electivas_opcion = Actualiza_List_Mat_Electivas_Opcion(list_mat_electivas_opcion, mat_preinscrita.ClaveMateria, False, True)
                        End If
                        lista.Insert(indice, mat_preinscrita)
                    End If
            End Select


        Catch ex As Exception
            ' Any exception is reported only through this text. The callers' loops stop on a
            ' non-empty error, and the list built so far is returned.
            [error] = "Ocurrió un error al actualizar la lista"
        End Try

        Return lista
    End Function

    ''' <summary>
    ''' Resolves plan keys for every pre-enrolled entry in order. The upper bound is read once,
    ''' which works because the PRE_INSCRITAS branch keeps the length constant. An empty or Nothing
    ''' list is returned as it is.
    ''' </summary>
    Public Function Actualiza_Revalidadas_lista_Materias_PreInscritas(ByVal list_mat_preinscritas As ArrayList, ByVal int_ultimo_plan As Short, ByVal str_carrera As String, ByVal DS_Kardex As DataSet, ByVal list_mat_electivas_opcion As ArrayList, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal plan As Short, ByVal generacion As Short, ByVal DT As DataTable, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal str_clave As String, ByVal cicloEscolarinscripcion As CicloEscolar, ByVal list_matrevalidadas As ArrayList, ByVal SqlConnection As SqlConnection, ByVal obj_proceso_realizar As PROCESO_REALIZAR, ByVal esWin As Boolean) As ArrayList
        Dim i As Short
        If Not list_mat_preinscritas Is Nothing Then
            If list_mat_preinscritas.Count > 0 Then
                ' i is a Short, so a list of more than 32767 entries would overflow the counter.
                For i = 0 To list_mat_preinscritas.Count - 1
                    list_mat_preinscritas = Modifica_lMaterias(LMATERIAS.PRE_INSCRITAS, list_mat_preinscritas, i, int_ultimo_plan, str_carrera, DS_Kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan, generacion, DT, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, obj_proceso_realizar, esWin)
                    If [error] <> "" Then Exit For
                Next
            End If
        End If
        Return list_mat_preinscritas
    End Function
    ''' <summary>
    ''' Resolves plan keys for every enrolled entry, dropping those that Modifica_lMaterias finds
    ''' already approved. It returns the shortened list, or the partial list once error is set.
    ''' </summary>
    Public Function Actualiza_Revalidadas_lista_Materias_Inscritas(ByVal list_matinscritas As ArrayList, ByVal int_ultimo_plan As Short, ByVal str_carrera As String, ByVal DS_Kardex As DataSet, ByVal list_mat_electivas_opcion As ArrayList, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal plan As Short, ByVal generacion As Short, ByVal DT As DataTable, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal str_clave As String, ByVal cicloEscolarinscripcion As CicloEscolar, ByVal list_matrevalidadas As ArrayList, ByVal SqlConnection As SqlConnection, ByVal obj_proceso_realizar As PROCESO_REALIZAR, ByVal esWin As Boolean) As ArrayList
        Dim i As Short
        Dim rows As Short
        If Not list_matinscritas Is Nothing Then
            If list_matinscritas.Count > 0 Then
                i = 0
                rows = list_matinscritas.Count
                ' Count is re-read on every pass because Modifica_lMaterias can drop an INSCRITAS
                ' entry and shrink the list; i then stays on the entry moved into its place.
                While (Not i > rows - 1)
                    list_matinscritas = Modifica_lMaterias(LMATERIAS.INSCRITAS, list_matinscritas, i, int_ultimo_plan, str_carrera, DS_Kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan, generacion, DT, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, obj_proceso_realizar, esWin)
                    If [error] <> "" Then Exit While
                    ' Worked case: with 3 entries where entry 1 is approved, the count falls from
                    ' 3 to 2 and i stays at 1. rows becomes 2, the former entry 2 is processed
                    ' next at index 1, and then i reaches 2 and the loop ends.
                    If list_matinscritas.Count = rows Then i += 1
                    rows = list_matinscritas.Count
                End While
            End If
        End If
        Return list_matinscritas
    End Function
    ''' <summary>
    ''' Returns Nothing when DT is Nothing. Otherwise it returns the rebuilt enrolled list. For the
    ''' listed process kinds it also resolves revalidated keys and replaces list_mat_solicita_alta
    ''' with the SOLICITA_ALTA entries. For any other process kind the list comes back straight from
    ''' the table, and list_mat_solicita_alta is left as it was.
    ''' </summary>
    Public Function Regresa_Lista_Materias_Inscritas(ByVal DT As DataTable, ByRef list_mat_solicita_alta As ArrayList, ByVal ultimo_plan As Short, ByVal carrera As String, ByVal DS_Kardex As DataSet, ByVal list_mat_electivas_opcion As ArrayList, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal plan As Short, ByVal generacion As Short, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal lista1 As ArrayList, ByVal str_clave As String, ByVal cicloEscolarinscripcion As CicloEscolar, ByVal list_matrevalidadas As ArrayList, ByVal SqlConnection As SqlConnection, ByVal list_matinscritas As ArrayList, ByVal obj_proceso_realizar As PROCESO_REALIZAR, ByVal procesoWEB As Boolean) As ArrayList

        If DT Is Nothing = False Then
            Dim lista As ArrayList = Genera_lista_mat_inscritas(DT, lista1)
            ' Outside the web path, only INSCRIBIR, INSERTAR_KARDEX and INSCRIBIR_POSGRADO trigger
            ' the revalidation pass. The web path also accepts PREINSCRIBIR and
            ' PREINSCRIBIR_POSGRADO.
            If Not procesoWEB Then
                If obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.INSERTAR_KARDEX OrElse obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR_POSGRADO Then
                    ' IIf(procesoWEB, False, True) is Not procesoWEB, so esWin is True in this
                    ' branch. With INSCRIBIR, every revalidated entry is kept. With
                    ' INSERTAR_KARDEX, approved ones are dropped.
                    lista = Actualiza_Revalidadas_lista_Materias_Inscritas(lista, ultimo_plan, carrera, DS_Kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan, generacion, DT, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, obj_proceso_realizar, IIf(procesoWEB, False, True))
                    If [error] <> "" Then Return lista
                    ' The request list is built from the lista built above: list_matinscritas may be
                    ' the old list Genera_lista_mat_inscritas has just emptied.
                    list_mat_solicita_alta = Genera_lista_mat_solicitadas_inscribir(list_mat_solicita_alta, lista)

                End If
            Else
                ' Here esWin comes out False, so every revalidated entry already approved in the
                ' kardex is dropped, whatever the process kind.
                If obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.INSERTAR_KARDEX OrElse obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO OrElse obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR_POSGRADO Then
                    lista = Actualiza_Revalidadas_lista_Materias_Inscritas(lista, ultimo_plan, carrera, DS_Kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan, generacion, DT, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, obj_proceso_realizar, IIf(procesoWEB, False, True))
                    If [error] <> "" Then Return lista
                    list_mat_solicita_alta = Genera_lista_mat_solicitadas_inscribir(list_mat_solicita_alta, lista)

                End If
            End If
            ' The caller's DataTable is disposed on this path, so the caller must not use DT after
            ' a successful call. The error returns above leave it undisposed.
            If Not DT Is Nothing Then
                DT.Dispose()
                DT = Nothing
            End If
            Return lista
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Sets each entry of the old request list to Nothing, then returns a new list of MAT_SOL_ALTAS
    ''' holding the plan key, revalidated key and state of each SOLICITA_ALTA entry. When
    ''' list_matinscritas is Nothing or empty, the result is Nothing rather than an empty list.
    ''' </summary>
    Private Function Genera_lista_mat_solicitadas_inscribir(ByVal list_mat_solicita_alta As ArrayList, ByVal list_matinscritas As ArrayList) As ArrayList
        Dim i As Short
        Dim rows As Short
        If Not list_mat_solicita_alta Is Nothing Then
            rows = list_mat_solicita_alta.Count - 1
            For i = 0 To rows
                list_mat_solicita_alta(i) = Nothing
            Next
            list_mat_solicita_alta = Nothing
        End If
        If Not list_matinscritas Is Nothing Then
            If list_matinscritas.Count > 0 Then
                list_mat_solicita_alta = New ArrayList
                For Each materia As MAT_INSCRITAA In list_matinscritas
                    ' Every element must be a MAT_INSCRITAA, because For Each casts each one and
                    ' throws on any other type.
                    If materia.Regresa_Edo_Inscripcion = EDO_INSCRIPCION.SOLICITA_ALTA Then list_mat_solicita_alta.Add(New MAT_SOL_ALTAS(materia.RegresaMateriaPlanEstudio, materia.RegresaMateriaRevalidada, materia.Regresa_Edo_Inscripcion))
                Next
            End If
        End If
        Return list_mat_solicita_alta
    End Function
    ''' <summary>
    ''' Empties the passed list by setting its entries to Nothing (its Count is unchanged), then
    ''' builds one MAT_INSCRITAA per table row. No row is skipped. The first constructor argument is
    ''' the plan-of-study key, which InsertaIngles_list_matinscritas fills with materiaPlan. It is
    ''' left empty for modalities whose key Modifica_lMaterias resolves later.
    ''' </summary>
    Private Function Genera_lista_mat_inscritas(ByVal DT_Inscritas As DataTable, ByVal list_matinscritas As ArrayList) As ArrayList
        Dim i As Short

        Dim rows As Short
        If Not list_matinscritas Is Nothing Then
            rows = list_matinscritas.Count - 1
            For i = 0 To rows
                list_matinscritas(i) = Nothing
            Next
            list_matinscritas = Nothing
        End If
        list_matinscritas = New ArrayList
        Dim mat_inscrita As MAT_INSCRITAA
        ' rows is a Short, so a table with more than 32768 rows would overflow here.
        rows = DT_Inscritas.Rows.Count - 1
        For i = 0 To rows
            If DT_Inscritas.Rows(i)("id_tipo_modalidad") Is DBNull.Value = False Then

                ' NORMAL subjects already are plan subjects, so clave_materia serves as both the
                ' plan key and the revalidated key.
                If CInt(DT_Inscritas.Rows(i)("id_tipo_modalidad")) = TIPO_MODALIDAD_PRE.NORMAL Then
                    mat_inscrita = New MAT_INSCRITAA(CInt(DT_Inscritas.Rows(i)("clave_materia")), CInt(DT_Inscritas.Rows(i)("num_oportunidad")), CInt(DT_Inscritas.Rows(i)("clave_materia")), DT_Inscritas.Rows(i)("id_tipo_modalidad"), 0, TIPOMATERIAS.NO_VALIDO, DT_Inscritas.Rows(i)("id_edo_inscripcion"), DT_Inscritas.Rows(i)("clave_paquete"), DT_Inscritas.Rows(i)("clave_grupo"), DT_Inscritas.Rows(i)("clave_tipo"))
                ElseIf CInt(DT_Inscritas.Rows(i)("id_tipo_modalidad")) = TIPO_MODALIDAD_PRE.CONDICIONADA OrElse CInt(DT_Inscritas.Rows(i)("id_tipo_modalidad")) = TIPO_MODALIDAD_PRE.ADELANTADA OrElse CInt(DT_Inscritas.Rows(i)("id_tipo_modalidad")) = TIPO_MODALIDAD_PRE._3RA_VEZ Then
                    mat_inscrita = New MAT_INSCRITAA(DT_Inscritas.Rows(i)("clave_materia"), CInt(DT_Inscritas.Rows(i)("num_oportunidad")), CInt(DT_Inscritas.Rows(i)("clave_materia")), DT_Inscritas.Rows(i)("id_tipo_modalidad"), 0, TIPOMATERIAS.NO_VALIDO, DT_Inscritas.Rows(i)("id_edo_inscripcion"), DT_Inscritas.Rows(i)("clave_paquete"), DT_Inscritas.Rows(i)("clave_grupo"), DT_Inscritas.Rows(i)("clave_tipo"))
                Else
                    ' Every other modality, REV_NORMAL and REV_TEMPORAL among them, starts with an
                    ' empty plan key, which only the revalidation pass in Modifica_lMaterias fills
                    ' in.
                    mat_inscrita = New MAT_INSCRITAA("", CInt(DT_Inscritas.Rows(i)("num_oportunidad")), CInt(DT_Inscritas.Rows(i)("clave_materia")), DT_Inscritas.Rows(i)("id_tipo_modalidad"), 0, TIPOMATERIAS.NO_VALIDO, DT_Inscritas.Rows(i)("id_edo_inscripcion"), DT_Inscritas.Rows(i)("clave_paquete"), DT_Inscritas.Rows(i)("clave_grupo"), DT_Inscritas.Rows(i)("clave_tipo"))
                End If
            Else
                ' A DBNull modality becomes NO_ESPECIFICADO and is keyed like a NORMAL row.
                ' Modifica_lMaterias later puts such entries back unchanged. A DBNull in
                ' clave_materia makes CInt throw.
                mat_inscrita = New MAT_INSCRITAA(CInt(DT_Inscritas.Rows(i)("clave_materia")), DT_Inscritas.Rows(i)("num_oportunidad"), CInt(DT_Inscritas.Rows(i)("clave_materia")), TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, 0, TIPOMATERIAS.NO_VALIDO, DT_Inscritas.Rows(i)("id_edo_inscripcion"), DT_Inscritas.Rows(i)("clave_paquete"), DT_Inscritas.Rows(i)("clave_grupo"), DT_Inscritas.Rows(i)("clave_tipo"))
            End If

            list_matinscritas.Add(mat_inscrita)
        Next
        Return list_matinscritas
    End Function
    ''' <summary>
    ''' Linear search comparing trimmed, upper-cased names. It returns the first match's
    ''' clave_materia, and with no match the Integer 0 converts to the string "0". Every element
    ''' must be a MATERIAS, and lista and materia must not be Nothing.
    ''' </summary>
    Public Function Regresa_CLave_Materia(ByVal lista As ArrayList, ByVal materia As String) As String
        Dim rows As Short = lista.Count - 1
        Dim i As Short
        For i = 0 To rows
            If CType(lista(i), MATERIAS).nombre.Trim.ToUpper = materia.Trim.ToUpper Then
                Return CType(lista(i), MATERIAS).clave_materia
            End If
        Next
        Return 0
    End Function
    ''' <summary>
    ''' Appends one English-course entry to the end of list_matinscritas, which must not be Nothing.
    ''' The entry is added even when the plan lookup reports an error. In that case the error text
    ''' is copied to errore, and the entry is added anyway.
    ''' </summary>
    Public Function InsertaIngles_list_matinscritas(ByVal list_matinscritas As ArrayList, ByVal idIngles As Int64, ByVal claveMateria As Integer, ByVal lista_materia As ArrayList, ByVal claveCarrera As String, ByVal plan As Short, ByVal sqlconexion As SqlClient.SqlConnection, ByRef errore As String, ByVal clave_tipo_materia As Short) As ArrayList
        Dim id_tipo_modalidad As Short = TIPO_MODALIDAD_PRE.NORMAL
        Dim materiaPlan As Integer
        Dim error1 As String = ""

        ' A result of -1 means the plan has no own key for this English subject, so the entry
        ' falls back to claveMateria.
        materiaPlan = ConsultaClaveMateriaInglesxPlanEstudio_BD(claveCarrera, plan, sqlconexion, claveMateria, error1)
        If error1 <> "" Then errore = error1

        If materiaPlan = -1 Then
            materiaPlan = claveMateria
        End If
        ' id_tipo_modalidad becomes 5 only when the plan key differs from claveMateria. For example,
        ' 120 mapped to 120 keeps 4, while 120 mapped to 345 gives 5.
        If claveMateria <> materiaPlan Then
            id_tipo_modalidad = TIPO_MODALIDAD_PRE.REV_NORMAL
        End If

        ' The entry is built with attempt number 1, subject type OBLI_COM, state INSCRITA and
        ' package "XXX", and idIngles becomes the group key. It therefore never counts as a
        ' SOLICITA_ALTA request.
        Dim mat_ingles As New MAT_INSCRITAA(materiaPlan, 1, claveMateria, id_tipo_modalidad, 0, TIPOMATERIAS.OBLI_COM, EDO_INSCRIPCION.INSCRITA, "XXX", idIngles.ToString, clave_tipo_materia)

        list_matinscritas.Add(mat_ingles)

        Return list_matinscritas
    End Function
#End Region

#Region "PROCESO DE OBTENER ULTIMO PLAN DE ESTUDIOS DE UNA CARRERA"

    ''' <summary>
    ''' Returns the latest plan of study from Regresa_Ultimo_Plan. It returns -1 with error set when
    ''' the grade is not accepted or the lookup fails. It returns 0 when DT_PlanesEstudiosCarreras
    ''' is Nothing or has no rows.
    ''' </summary>
    Public Function Busca_Ultimo_PlanEstudioxCarrera(ByVal clave_unica As String, ByVal DT_PlanesEstudiosCarreras As DataTable, ByVal planEstudios As String, ByVal cicloEscolarInscribir As Calcular_Ciclo_Periodo.CicloEscolar, _
                                       ByVal str_clave_grado As String, ByRef bandera_ultimo_plan As Boolean, ByVal DT_PlanEstudios As DataTable, ByVal clave_carrera As String, _
                                       ByVal DT_Plan_14 As DataTable, ByVal periodo_lectivo As Char, ByVal generacion As Short, ByVal str_facultad As String, _
                                       ByVal sqlconexion As SqlConnection, ByRef [error] As String, ByVal tipoIngreso As Short, ByVal semestreActual As Short, ByRef nivelxGeneracion As Short, ByVal areaEspecializacion As Short) As Integer
        Dim ultimo_plan As Integer = 0
        Dim nivel_actual As Short = 0
        Dim existeerror As Boolean = False
        Dim error_mensaje As String = ""
        ' The flag is reset before any check, so every early return leaves it False unless
        ' Regresa_Ultimo_Plan sets it.
        bandera_ultimo_plan = False
        If Not DT_PlanesEstudiosCarreras Is Nothing Then
            If DT_PlanesEstudiosCarreras.Rows.Count > 0 Then
                ' Only these five grade codes get past this check. nivelxGeneracion is assigned
                ' only on this path and keeps the caller's value otherwise.
                If str_clave_grado = "L" OrElse str_clave_grado = "M" OrElse str_clave_grado = "E" OrElse str_clave_grado = "D" OrElse str_clave_grado = "T" Then

                    Dim nivelesFacade As New NivelesFacade(sqlconexion.ConnectionString, str_facultad)
                    nivel_actual = nivelesFacade.GetNivelActual(clave_unica, clave_carrera, planEstudios, generacion, areaEspecializacion, cicloEscolarInscribir)

                    nivelxGeneracion = nivelesFacade.GetNivelGeneracion(clave_carrera, planEstudios, areaEspecializacion, generacion, cicloEscolarInscribir)

                    ' The first row's clave_plan_estudios is passed as the reference plan. CShort
                    ' narrows the result, so a plan number outside the Short range throws instead
                    ' of returning.
                    ultimo_plan = CShort(Regresa_Ultimo_Plan(DT_PlanesEstudiosCarreras, planEstudios, DT_PlanesEstudiosCarreras.Rows(0)("clave_plan_estudios"), nivel_actual, bandera_ultimo_plan, clave_carrera, cicloEscolarInscribir, existeerror, error_mensaje, sqlconexion, str_facultad, str_clave_grado, DT_PlanEstudios))
                    If existeerror Then
                        [error] = error_mensaje
                        Return -1 'Regresa -1 cuando se va a mostrar solo el mensaje que esta guardado en error
                    Else
                        Return ultimo_plan
                    End If
                Else
                    [error] = "El Grado del Alumno, no esta validado"
                    Return -1 'Regresa -1 cuando se va a mostrar solo el mensaje que esta guardado en error
                End If
            End If
        End If
        ' Reached only when the plans table is Nothing or empty. Callers see 0, not -1, so no
        ' message is expected in error.
        Return 0
    End Function

#End Region

#Region "REGRESA LISTA DE MATERIAS REQUISITO"


    ''' <summary>
    ''' Queries the requirement rows and returns the new list, or Nothing when the query returns
    ''' Nothing. The ByRef list_matrequisito still points at its old ArrayList, now filled with
    ''' Nothing entries, because the new list comes back only as the return value.
    ''' </summary>
    Public Function Regresa_lMateriasREQUISITO(ByVal clave_alumno As String, ByVal SqlConnection As SqlConnection, ByVal plan_estudios As Short, ByVal carrera As String, ByRef list_matrequisito As ArrayList, ByVal TABLA_1 As DataTable) As ArrayList
        Dim DT As DataTable = Nothing, lmatrequisito As ArrayList = Nothing
        DT = Consulta_Materias_Requisito_BD(clave_alumno, SqlConnection, carrera, plan_estudios)
        If Not DT Is Nothing Then
            lmatrequisito = Genera_lista_mat_requisito(DT, list_matrequisito, TABLA_1)
            If Not DT Is Nothing Then
                DT.Dispose()
                DT = Nothing
            End If
        End If
        Return lmatrequisito

    End Function
    ''' <summary>
    ''' Sets the old list's entries to Nothing, then builds one MAT_REQUISITO per requirement row
    ''' with state NOC and the row's Cursada_o_Aprobada text. TABLA_1 must not be Nothing.
    ''' </summary>
    Public Function Genera_lista_mat_requisito(ByVal DT_Requisito As DataTable, ByVal list_matrequisito As ArrayList, ByVal TABLA_1 As DataTable) As ArrayList
        Dim i As Short

        Dim rows As Short
        If Not list_matrequisito Is Nothing Then
            rows = list_matrequisito.Count - 1
            For i = 0 To rows
                list_matrequisito(i) = Nothing
            Next
            list_matrequisito = Nothing
        End If


        list_matrequisito = New ArrayList
        Dim mat_requisito As MAT_REQUISITO
        Dim nivel As NIVELES = NIVELES.ENC
        Dim j As Short
        rows = DT_Requisito.Rows.Count - 1
        For i = 0 To rows
            nivel = NIVELES.ENC
            ' The level comes from the first TABLA_1 row whose clave_materia equals the row's
            ' clave_materia_r, and it stays NIVELES.ENC when none matches. For example,
            ' clave_materia_r 120 and a TABLA_1 row with clave_materia 120 and nivel 3 give level
            ' 3. The scan is repeated for every requirement row.
            For j = 0 To TABLA_1.Rows.Count - 1
                If TABLA_1.Rows(j)("clave_materia") = CInt(DT_Requisito.Rows(i)("clave_materia_r")) Then
                    nivel = CInt(TABLA_1.Rows(j)("nivel"))
                    Exit For
                End If
            Next
            ' clave_materia_r goes first and clave_materia second. A DBNull in either column, or
            ' in Cursada_o_Aprobada, makes the conversion throw.
            mat_requisito = New MAT_REQUISITO(CInt(DT_Requisito.Rows(i)("clave_materia_r")), CInt(DT_Requisito.Rows(i)("clave_materia")), nivel, EDOMATERIAS.NOC, CStr(DT_Requisito.Rows(i)("Cursada_o_Aprobada")), "")
            list_matrequisito.Add(mat_requisito)
        Next
        Return list_matrequisito
    End Function


#End Region


End Class
