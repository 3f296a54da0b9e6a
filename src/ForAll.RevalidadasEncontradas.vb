' Helpers that reconcile a student's preinscribed, inscribed and found revalidated subjects before
' and during reinscription, and that update subject state lists. The list helpers mostly take
' untyped ArrayLists of MAT_PRE_INSCRITAA, MAT_INSCRITAA and MAT_REV_USADAA objects and compare
' their keys as strings. Most of them return the list they changed, and callers use that return
' value. Verifica_Dos_Materias_InscritasxUna first counts matches in memory and reaches the
' database through Hay_MateriasInscritas_Revalidadas_TE only when one preinscribed key is
' revalidated more than once. EliminaInscripcionEspecial_BD runs a stored procedure on its own and
' turns its numeric result into a True/False outcome plus a ByRef error text.
Imports System.Data.SqlClient
Partial Public Class ForAll


    ''' <summary>
    ''' Returns 0 unless clave_materia appears as the revalidated key of two or more found entries.
    ''' When it does, the result is the number of (found entry, preinscribed subject) pairs where
    ''' the preinscribed subject key equals the entry's Clave and its plan key equals clave_materia.
    ''' Example: entries A and B both revalidate "X", and one preinscription has subject key A.Clave
    ''' and plan key "X"; then cont is 2 and the result is 1.
    ''' </summary>
    Public Function Existe_Numero_lmaterias_revalidadas_encontradas(ByVal clave_materia As String, ByVal lmaterias_revalidadas As System.Collections.ArrayList, _
                         ByVal list_mat_preinscritas As System.Collections.ArrayList) As Short
        Dim mat_rev As New MAT_REV_USADAA()
        Dim cont As Short = 0
        Dim i As Short = 0
        Dim validar_doscursos_un_preinscrito As Boolean = False, hobj_mat_rev As MAT_REV_USADAA = Nothing

        'Obtengo el numero de veces que aparece MEX materia revalidada en las materia revalidadas encontradas
        If (Not (lmaterias_revalidadas) Is Nothing) AndAlso (lmaterias_revalidadas.Count > 0) Then
            ' This first pass only counts occurrences; no entry is changed.
            For Each hobj_mat_rev In lmaterias_revalidadas

                If hobj_mat_rev.CLaveRevalidada() = clave_materia Then
                    cont = cont + 1
                End If
            Next
        End If
        i = 0
        'Checo si aparece mas de una vez, entonces veo que no esten esas materias Preinscritas
        If (cont > 1) Then
            If Not (lmaterias_revalidadas Is Nothing) AndAlso (lmaterias_revalidadas.Count > 0) Then
                ' The second pass scans every found entry, including ones whose revalidated key is
                ' not clave_materia; the plan-key test on the preinscription is what ties each
                ' pair back to clave_materia.
                For Each hobj_mat_rev In lmaterias_revalidadas
                    mat_rev = hobj_mat_rev
                    ' The preinscribed list is read here without a Nothing check, so it is
                    ' expected to be a list whenever cont is above 1.
                    For ic As Short = 0 To list_mat_preinscritas.Count - 1
                        validar_doscursos_un_preinscrito = ((CType(list_mat_preinscritas(ic), MAT_PRE_INSCRITAA)).ClaveMateria() = mat_rev.Clave()) AndAlso (CType(list_mat_preinscritas(ic), MAT_PRE_INSCRITAA).ClaveMateriaPlan() = clave_materia)
                        If validar_doscursos_un_preinscrito = True Then
                            i = i + 1
                        End If
                    Next
                Next
            End If
            Return i

        End If
        Return i
    End Function
    ''' <summary>
    ''' For each inscribed subject, finds the preinscriptions it corresponds to and copies their
    ''' type, level, modality and, when missing, plan key onto it. It also updates the elective
    ''' options list (ByRef) through Actualiza_List_Mat_Electivas_Opcion. The inscribed list keeps
    ''' its order and count, and the same list is returned.
    ''' </summary>
    Public Function Actualiza_Campos_list_matinscritas(ByVal list_mat_preinscritas As System.Collections.ArrayList, _
                            ByVal list_matinscritas As System.Collections.ArrayList, _
                            ByRef list_mat_electivas_opcion As System.Collections.ArrayList) As System.Collections.ArrayList

        Dim objmatinscrita As New MAT_INSCRITAA()
        Dim siexistepre As Boolean
        If Not (list_matinscritas Is Nothing) AndAlso (list_matinscritas.Count > 0) Then

            ' Counters are Short, so these loops assume lists of at most 32767 entries.
            For il As Short = 0 To (list_matinscritas.Count - 1)
                objmatinscrita = list_matinscritas(il)
                For il2 As Short = 0 To list_mat_preinscritas.Count - 1
                    'Checo si fue cambiada por la revalidada
                    siexistepre = (objmatinscrita.RegresaMateriaPlanEstudio() = (CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA)).ClaveMateriaPlan()) _
                        OrElse (objmatinscrita.RegresaMateriaPlanEstudio() = (CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA)).ClaveMateria()) _
                        OrElse (objmatinscrita.RegresaMateriaRevalidada() = (CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA)).ClaveMateriaPlan()) _
                        OrElse (objmatinscrita.RegresaMateriaRevalidada() = (CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA)).ClaveMateria())
                    If siexistepre = True Then
                        ' The object is removed and then reinserted at index il after being
                        ' updated, so the changed value is what the list holds at the same
                        ' position.
                        list_matinscritas.RemoveAt(il)
                        objmatinscrita.Asigna_TipoMateria_PreInscrita(CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA).TipoMateria())
                        objmatinscrita.Asigna_Nivel(CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA).Nivel())
                        ' The plan key is filled only when empty. If several preinscriptions
                        ' match, the first one sets it, while type, level and modality end with
                        ' the values of the last match.
                        If objmatinscrita.RegresaMateriaPlanEstudio() Is Nothing OrElse objmatinscrita.RegresaMateriaPlanEstudio = "" Then
                            objmatinscrita.AgregaMateriaPlanEstudio((CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA)).ClaveMateriaPlan())
                        End If
                        objmatinscrita.AsignaTipoModalidad((CType(list_mat_preinscritas(il2), MAT_PRE_INSCRITAA)).ModalidadPreinscripcion())
                        list_matinscritas.Insert(il, objmatinscrita)
                        ' Every match on this inscribed subject triggers another electives update
                        ' with its revalidated key.
                        list_mat_electivas_opcion = Actualiza_List_Mat_Electivas_Opcion(list_mat_electivas_opcion, objmatinscrita.RegresaMateriaRevalidada(), True, True)

                    End If

                Next

            Next

        End If
        Return list_matinscritas
    End Function
    ''' <summary>
    ''' Marks found revalidated entries that correspond to an inscribed subject with a "being taken"
    ''' state and returns the same list. The state is REV_CUR for temporary or normal revalidation
    ''' modalities and CUR for any other modality.
    ''' </summary>
    Public Function Actualiza_Edo_lMateriasRevalidadasEncontradas_de_MateriasInscritas(ByVal list_mat_revalidadas_encontrada As System.Collections.ArrayList, _
                                    ByVal list_matinscritas As System.Collections.ArrayList) As System.Collections.ArrayList
        'Este no esta completo, es decir, lo debo de cambiar si hay otra modalidad de reinscripcio
        'revalidacion normal, revalidacion temporal, revalidacion especial con esto, varia donde estan las materias y a quien se deben
        'borrar. Pero son push, push, push son las mismas, por ahora , pues para revalidadas especiales talvez cambie
        Dim Mat_Ins As New MAT_INSCRITAA()
        Dim mat_rev_achecar As New MAT_REV_USADAA()
        Dim materia_no_coincide As Boolean = False
        Dim i As Short = 0
        If Not (list_matinscritas Is Nothing) AndAlso (list_matinscritas.Count > 0) Then

            If Not (list_mat_revalidadas_encontrada Is Nothing) AndAlso (list_mat_revalidadas_encontrada.Count > 0) Then
                ' Every inscribed subject is checked against every found entry, so one entry can
                ' be updated several times. Its final state comes from the last inscribed subject
                ' that matched it.
                For i = 0 To list_matinscritas.Count - 1
                    Mat_Ins = list_matinscritas(i)

                    For k As Short = 0 To list_mat_revalidadas_encontrada.Count - 1
                        mat_rev_achecar = list_mat_revalidadas_encontrada(k)
                        ' materia_no_coincide is True only when none of the three key pairs
                        ' match. The state is changed when any one of them matches, or when both
                        ' revalidated keys are equal.
                        materia_no_coincide = (mat_rev_achecar.Clave() <> Mat_Ins.RegresaMateriaPlanEstudio()) AndAlso (mat_rev_achecar.CLaveRevalidada() <> Mat_Ins.RegresaMateriaPlanEstudio()) AndAlso (mat_rev_achecar.Clave() <> Mat_Ins.RegresaMateriaRevalidada())

                        If materia_no_coincide = False OrElse mat_rev_achecar.CLaveRevalidada() = Mat_Ins.RegresaMateriaRevalidada() Then
                            'valido el que esta en lista_materia Revalidadas Encontradas y el que esta en la lista_materia Inscrita
                            'si tienen la misma clave entonces elimino la materia Revalidada la paso al fondo de toda la lista
                            list_mat_revalidadas_encontrada.RemoveAt(k)
                            'En caso de que este haciendo una Preinscripcion via de revalidacion Normal la Materia una vez Inscrita
                            'va a sustituir a la materia revalidada encontrada en el estado de CURsando (tambien puede estar REPetida, NO Presentada o NO Barrada)
                            If Not (Mat_Ins.RegresaTipoModalidad() = TIPO_MODALIDAD_PRE.REV_TEMPORAL OrElse Mat_Ins.RegresaTipoModalidad() = TIPO_MODALIDAD_PRE.REV_NORMAL) Then
                                mat_rev_achecar.Estado(EDOMATERIAS.CUR)
                            Else
                                'Para Revalidacion Temporal  ó Nomal
                                mat_rev_achecar.Estado(EDOMATERIAS.REV_CUR)
                            End If
                            ' The entry goes back at index k, so it keeps its position and the k
                            ' loop still sees the same count.
                            list_mat_revalidadas_encontrada.Insert(k, mat_rev_achecar)
                        End If

                    Next
                Next
            End If


        End If

        Return list_mat_revalidadas_encontrada
    End Function
    ''' <summary>
    ''' Returns True only when two or more found entries revalidate clave_materia_preinscrita and
    ''' the database then reports more than one matching modality-6 inscription for this student,
    ''' cycle, period, career, plan and generation. Any other path returns False. A query failure is
    ''' reported through [error].
    ''' </summary>
    Public Function Verifica_Dos_Materias_InscritasxUna(ByVal list_mat_revalidadas_encontrada As System.Collections.ArrayList, _
                        ByVal clave_materia_preinscrita As String, ByVal clave_unica As String, ByVal ciclo As String, _
                        ByVal periodo As String, ByVal plan As Short, ByVal generacion As Short, ByVal carrera As String, _
                        ByVal sqlconection As System.Data.SqlClient.SqlConnection, ByRef [error] As String) As Boolean
        'Aki validare que exista en la tabla de AlumnosInscripciones la materia que se modificao y se le puso (.R) para identificarla como REVALIDADA,
        'a menos que solo se este haciendo un alta donde se esta cambiando mas de una materia por un solo preinscrita planeada como una revalidada.
        'POdra ser normal, temporal o especial
        'Por ahora esta funcion se ocupara Para Revalidacion Especial cuando se tenga catalogo_pre_inscrita 194
        'Materia cursada por una sola preinscrita----- Materia preinscrita planeada como revalidada.
        Dim i As Short, cont As Short
        ' cont starts at the Short default of 0.
        Dim mat_rev_usada As New MAT_REV_USADAA()
        Dim devolvio_data As Boolean = False
        If Not (list_mat_revalidadas_encontrada Is Nothing) AndAlso (list_mat_revalidadas_encontrada.Count > 0) Then

            For i = 0 To list_mat_revalidadas_encontrada.Count - 1
                mat_rev_usada = list_mat_revalidadas_encontrada(i)
                If mat_rev_usada.CLaveRevalidada() = clave_materia_preinscrita Then
                    cont = cont + 1
                End If
            Next
            ' The query runs only for a repeated revalidated key. A single or absent match never
            ' reaches the database.
            If cont > 1 Then
                devolvio_data = Hay_MateriasInscritas_Revalidadas_TE(sqlconection, clave_materia_preinscrita, clave_unica, ciclo, _
                             periodo, plan, generacion, carrera, [error])
                'Regrar TRUE si hay dos o mas materias cursadas por una sola Preinscrita revalidada normal, temporal o especial
                If devolvio_data = True Then
                    Return True
                End If
            End If
        End If


        Return False
    End Function

    'Materia revalidadas Temporal Especial
    Private Function Hay_MateriasInscritas_Revalidadas_TE(ByVal sqlconection As System.Data.SqlClient.SqlConnection, _
                                ByVal clave_materia As String, ByVal clave_unica As String, ByVal ciclo As String, _
                                ByVal periodo As String, ByVal plan As Short, ByVal generacion As Short, ByVal carrera As String, ByRef [error] As String) As Boolean

        ' Counts rows in AlumnosInscripciones for the student, cycle, period, career, plan and
        ' generation whose normal-revalidation subject key is clave_materia and whose modality id
        ' is 6. Returns True only when the count is above 1, for example 2 or more.
        Dim dtConteoInscripciones As DataTable = New DataTable()
        Dim strquery As String
        strquery = "select count(*) " & _
                   " from AlumnosInscripciones " & _
                   " where clave_ciclo_escolar = @ciclo and periodo = @periodo " & _
                   " and  CLAVE_UNICA = @clave_unica and clave_materia_revalidacion_normal = @clave_materia" _
                   & " and id_tipo_modalidad = 6 " & " and  cve_carrera = @carrera" & _
                    " and cve_plan_estudios = @plan and generacion = @generacion"


        Dim sqlcmdselect As New SqlDataAdapter(strquery, sqlconection)
        sqlcmdselect.SelectCommand.CommandType = CommandType.Text
        ' A Nothing string is sent as DBNull instead of an unset parameter. Plan and generation
        ' are widened to Int for the query.
        sqlcmdselect.SelectCommand.Parameters.AddWithValue("@ciclo", If(ciclo, CObj(DBNull.Value)))
        sqlcmdselect.SelectCommand.Parameters.AddWithValue("@periodo", If(periodo, CObj(DBNull.Value)))
        sqlcmdselect.SelectCommand.Parameters.AddWithValue("@clave_unica", If(clave_unica, CObj(DBNull.Value)))
        sqlcmdselect.SelectCommand.Parameters.AddWithValue("@clave_materia", If(clave_materia, CObj(DBNull.Value)))
        sqlcmdselect.SelectCommand.Parameters.AddWithValue("@carrera", If(carrera, CObj(DBNull.Value)))
        sqlcmdselect.SelectCommand.Parameters.AddWithValue("@plan", CInt(plan))
        sqlcmdselect.SelectCommand.Parameters.AddWithValue("@generacion", CInt(generacion))
        Try
            ' The method opens the connection itself. The caller must pass it closed, because
            ' SqlConnection.Open on an open connection throws, and this catch would then report it
            ' as a query error.
            sqlconection.Open()
            sqlcmdselect.Fill(dtConteoInscripciones)
            sqlconection.Close()
            If Not (dtConteoInscripciones Is Nothing) Then
                If dtConteoInscripciones.Rows.Count > 0 Then
                    ' The count is compared late-bound as a number. A count of 1 falls through to
                    ' the False return just like 0.
                    If dtConteoInscripciones.Rows(0).Item(0) > 1 Then
                        Return True
                    End If
                End If
            End If
            sqlcmdselect.Dispose()
            sqlconection.Close()
        Catch ex As Exception
            ' On failure only the message is set. The result stays False, and the connection is
            ' closed again after the Try.
            [error] = "Ocurrió un error al realizar la consulta de datos."
        End Try
        sqlcmdselect.Dispose()
        sqlconection.Close()
        Return False
    End Function
    Public Function EliminaInscripcionEspecial_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal ciclo_inscribir As String, _
                             ByVal periodo_inscribir As String, ByVal clave_carrera As String, _
                             ByVal sqlconexion As SqlClient.SqlConnection, ByVal mensaje_mostrar As String, ByVal elimino As String, ByVal plan As Short, ByVal generacion As Short, _
                             ByVal id_logaplicacion As Short, ByVal id_logtramite As Short, _
                             ByVal id_logproceso As Short, ByVal idTipoProceso As PROCESO_CALENDARIO, ByRef [error] As String) As Boolean


        ' Calls the EliminaInscripcionEspecial stored procedure to drop a student's special
        ' inscription in one subject. It returns True only when the first cell of the first result
        ' row is 0. Any other outcome returns False, and for known codes a user message is placed
        ' in [error].
        Dim dbcmd As New SqlDataAdapter("EliminaInscripcionEspecial", sqlconexion)
        Dim dtEliminaAlumnoInscrito As DataTable = Nothing
        dbcmd.SelectCommand.CommandType = CommandType.StoredProcedure
        ' The student and subject keys arrive as strings but go into Int parameters. ADO.NET
        ' converts them when the command runs, and a non-numeric value raises an exception that
        ' the catch below turns into the generic message.
        dbcmd.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        dbcmd.SelectCommand.Parameters("@clave_unica").Value = clave_unica
        dbcmd.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        dbcmd.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        dbcmd.SelectCommand.Parameters.Add("@clave_ciclo_escolar", SqlDbType.Char, 9)
        dbcmd.SelectCommand.Parameters("@clave_ciclo_escolar").Value = ciclo_inscribir
        dbcmd.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        dbcmd.SelectCommand.Parameters("@periodo").Value = periodo_inscribir
        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@elimino", SqlDbType.VarChar, 50))
        dbcmd.SelectCommand.Parameters("@elimino").Value = elimino

        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        dbcmd.SelectCommand.Parameters("@plan").Value = plan
        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        dbcmd.SelectCommand.Parameters("@carrera").Value = clave_carrera
        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        dbcmd.SelectCommand.Parameters("@generacion").Value = generacion
        ' This parameter is sent only as input with an empty value. The outcome is read from the
        ' result row, not from this parameter.
        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@errror", SqlDbType.VarChar, 200))
        dbcmd.SelectCommand.Parameters("@errror").Value = ""

        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@id_logaplicacion", SqlDbType.Int, 2))
        dbcmd.SelectCommand.Parameters("@id_logaplicacion").Value = id_logaplicacion
        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@id_logtramite", SqlDbType.Int, 2))
        dbcmd.SelectCommand.Parameters("@id_logtramite").Value = id_logtramite
        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@id_logproceso", SqlDbType.Int, 2))
        dbcmd.SelectCommand.Parameters("@id_logproceso").Value = id_logproceso

        dbcmd.SelectCommand.Parameters.Add(New SqlParameter("@id_logtipo_proceso", SqlDbType.Int, 2))
        ' For an enum, comparing with Nothing is comparing with its zero value, so a zero process
        ' type is sent as DBNull and any other value is sent as is.
        dbcmd.SelectCommand.Parameters("@id_logtipo_proceso").Value = If(idTipoProceso <> Nothing, idTipoProceso, DBNull.Value)


        Try
            sqlconexion.Open()
            dtEliminaAlumnoInscrito = New DataTable()
            dbcmd.Fill(dtEliminaAlumnoInscrito)
            dbcmd.Dispose()
            sqlconexion.Close()
            If Not (dtEliminaAlumnoInscrito Is Nothing) Then
                If dtEliminaAlumnoInscrito.Rows.Count > 0 Then
                    ' Result codes: 0 means success; -1 means the subject is not registered as
                    ' inscribed; -2 means a procedure exception; -3, -4 and -5 mean grades in
                    ' kardex and/or partials block the drop; any positive value gives a generic
                    ' retry message. Other negative codes leave [error] unchanged and return
                    ' False.
                    If dtEliminaAlumnoInscrito.Rows(0).Item(0) = 0 Then
                        If Not (dtEliminaAlumnoInscrito Is Nothing) Then
                            dtEliminaAlumnoInscrito.Dispose()
                            dtEliminaAlumnoInscrito = Nothing
                        End If
                        Return True
                    Else
                        If dtEliminaAlumnoInscrito.Rows(0).Item(0) = -1 Then
                            [error] = "NO tienes registrada la Materia como Inscrita"
                        ElseIf dtEliminaAlumnoInscrito.Rows(0).Item(0) = -2 Then
                            [error] = "Ocurrió una excepción, favor de volver a intentarlo"
                        ElseIf dtEliminaAlumnoInscrito.Rows(0).Item(0) = -3 Then
                            [error] = "Existen Calificaciones en Kardex y Parciales, que impiden la baja de la inscripción."
                        ElseIf dtEliminaAlumnoInscrito.Rows(0).Item(0) = -4 Then
                            [error] = "Existen Calificaciones en Parciales, que impiden la baja de la inscripción."
                        ElseIf dtEliminaAlumnoInscrito.Rows(0).Item(0) = -5 Then
                            [error] = "Existen Calificaciones en Kardex, que impiden la baja de la inscripción."
                        ElseIf dtEliminaAlumnoInscrito.Rows(0).Item(0) > 0 Then
                            [error] = "Ocurrió un error al intentar dar de baja la Materia, favor de intentarlo nuevamente"
                        End If
                    End If
                Else
                    ' An empty result set is treated as a failed drop.
                    [error] = "NO se logró dar de baja la Materia, favor de intentarlo nuevamente"
                End If
            Else
                [error] = "NO se logró dar de baja la Materia, favor de intentarlo nuevamente"
            End If

        Catch ex As Exception
            [error] = "Ocurrió un error al realizar la baja de su inscripción, favor de volver a intentarlo"
        End Try
        ' Cleanup runs after both the failure path and the exception path. The success path has
        ' already closed the connection and disposed the adapter before returning.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        dbcmd.Dispose()

        If Not (dtEliminaAlumnoInscrito Is Nothing) Then
            dtEliminaAlumnoInscrito.Dispose()
            dtEliminaAlumnoInscrito = Nothing
        End If

        Return False

    End Function

    ''' <summary>
    ''' True when any preinscription has clave_materia as either its plan key or its subject key.
    ''' Nothing or an empty list gives False.
    ''' </summary>
    Public Function Esta_Materia_Lista_PreInscritas(ByVal list_mat_preinscritas As System.Collections.ArrayList, ByVal clave_materia As String) As Boolean
        Dim mat_preins As MAT_PRE_INSCRITAA

        If Not (list_mat_preinscritas Is Nothing) AndAlso (list_mat_preinscritas.Count > 0) Then

            For i As Short = 0 To list_mat_preinscritas.Count - 1

                mat_preins = list_mat_preinscritas(i)
                If (mat_preins.ClaveMateriaPlan() = clave_materia) OrElse (mat_preins.ClaveMateria() = clave_materia) Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Maps a subject key to its plan key. The first preinscription whose plan or subject key
    ''' equals clave_materia supplies its plan key. With no match, or with no list, the input comes
    ''' back unchanged; for example "X" stays "X", but a preinscription with subject key "X" and
    ''' plan key "P" yields "P".
    ''' </summary>
    Public Function Busca_Clave_materia_Plan_list_mat_presinscritas(ByVal list_mat_preinscritas As System.Collections.ArrayList, ByVal clave_materia As String) As String
        Dim mat_preins As MAT_PRE_INSCRITAA

        If Not (list_mat_preinscritas Is Nothing) AndAlso (list_mat_preinscritas.Count > 0) Then
            For i As Short = 0 To list_mat_preinscritas.Count - 1
                mat_preins = list_mat_preinscritas(i)
                If (mat_preins.ClaveMateriaPlan() = clave_materia) OrElse (mat_preins.ClaveMateria() = clave_materia) Then
                    clave_materia = mat_preins.ClaveMateriaPlan()
                    Exit For
                End If
            Next
        End If
        Return clave_materia
    End Function

    ''' <summary>
    ''' Returns 0 when int_nivel is one of the levels in lniveles; otherwise it returns int_num_col
    ''' unchanged. The comparison is late-bound, so list elements only need to compare equal to a
    ''' Short.
    ''' </summary>
    Public Function Es_Nivel_Largo_Modifica_Numero_Columna(ByVal int_nivel As Short, ByVal int_num_col As Short, _
                                     ByVal lniveles As System.Collections.ArrayList) As Short


        If (Not (lniveles) Is Nothing) AndAlso (lniveles.Count > 0) Then

            For il As Short = 0 To (lniveles.Count - 1)
                If (lniveles(il) = int_nivel) Then
                    int_num_col = 0          'regreso el numero de columna
                    Exit For
                End If
            Next
        End If

        Return int_num_col

    End Function
    'FUNCION PARA Reinscripcion Periodo Mayor
    Public Function Edo_Regresado_Esta_CicloActual(ByVal ciclo_res As String, ByVal str_ciclo_actual As String, _
                               ByVal str_periodo_actual As String, ByVal periodo_res As String) As Boolean
        'este edo se regresara cuando se actualicen las columnas de kardex.
        If (ciclo_res = str_ciclo_actual AndAlso (periodo_res = str_periodo_actual)) Then
            Return True
        Else
            Return False
        End If
    End Function


    'Funciones para los Calculos antes de una Reinscripcion
    Public Function Cambiar_EDO_lMaterias_Siguientes(ByVal clave_materia As String, ByVal edo_materia As EDOMATERIAS, ByVal list_matsiguientes As System.Collections.ArrayList) As System.Collections.ArrayList
        Dim mat_siguiente As MAT_SIGUIENTE
        For ii As Short = 0 To list_matsiguientes.Count - 1
            mat_siguiente = list_matsiguientes(ii)
            If (mat_siguiente.mllevada = clave_materia) Then
                mat_siguiente.edo_mllevada = edo_materia
                ' Writing the element back into the list stores the change whether MAT_SIGUIENTE
                ' is a class or a structure.
                list_matsiguientes(ii) = mat_siguiente
            End If
        Next
        Return list_matsiguientes
    End Function
    ''' <summary>
    ''' Same pattern as the previous method, matched on mrequisito and setting edo_requisito. Every
    ''' matching entry is updated and written back by index.
    ''' </summary>
    Public Function Cambiar_EDO_lMaterias_Requisito(ByVal clave_materia As String, ByVal edo_materia As EDOMATERIAS, ByVal list_matrequisito As System.Collections.ArrayList) As System.Collections.ArrayList
        Dim mat_requisito As MAT_REQUISITO
        For ii As Short = 0 To list_matrequisito.Count - 1
            mat_requisito = list_matrequisito(ii)
            If (mat_requisito.mrequisito = clave_materia) Then
                mat_requisito.edo_requisito = edo_materia
                list_matrequisito(ii) = mat_requisito
            End If
        Next
        Return list_matrequisito
    End Function

    ''' <summary>
    ''' Creates the list when given Nothing. A missing-subject entry is appended only when
    ''' modificar_lista is non-zero, and duplicates are not checked, so repeated calls add repeated
    ''' entries.
    ''' </summary>
    Public Function Inserta_lMaterias_Faltantes(ByVal clave_materia As String, ByVal edo_materia As EDOMATERIAS, ByVal int_nivel As Short, _
                                                   ByVal list_matfaltantesynivel As System.Collections.ArrayList, ByVal modificar_lista As Short) As System.Collections.ArrayList
        Dim mat_faltantes As MAT_FALTANTES
        If (list_matfaltantesynivel Is Nothing) Then
            list_matfaltantesynivel = New System.Collections.ArrayList()
        End If
        If modificar_lista <> 0 Then
            mat_faltantes = New MAT_FALTANTES(clave_materia, int_nivel, edo_materia)
            list_matfaltantesynivel.Add(mat_faltantes)
        End If
        Return list_matfaltantesynivel

    End Function
    'Funciones para crear list_mat_Faltantes
    Public Function Regresa_Lista_Materias_FaltantesxNivel(ByVal clave_materia As String, ByVal edo_materia As EDOMATERIAS, ByVal int_nivel As NIVELES, ByVal list_matfaltantesynivel As System.Collections.ArrayList, ByVal modificar_lista As Short) As System.Collections.ArrayList

        ' Only unfinished states (SDE, CUR, RC2, REP, NOB, NOP, REV_CUR) add the subject as
        ' missing. Any other state returns the list untouched, which may still be Nothing.
        If edo_materia = EDOMATERIAS.SDE OrElse edo_materia = EDOMATERIAS.CUR OrElse edo_materia = EDOMATERIAS.RC2 OrElse edo_materia = EDOMATERIAS.REP OrElse edo_materia = EDOMATERIAS.NOB OrElse edo_materia = EDOMATERIAS.NOP OrElse edo_materia = EDOMATERIAS.REV_CUR Then
            ' The NIVELES value is passed where Inserta_lMaterias_Faltantes expects a Short, so
            ' the enum's numeric value is stored as the level.
            Return Inserta_lMaterias_Faltantes(clave_materia, edo_materia, int_nivel, list_matfaltantesynivel, modificar_lista)
        End If
        Return list_matfaltantesynivel
    End Function

    ''' <summary>
    ''' The first entry whose msiguiente equals the key decides the result: True if its type is
    ''' "OPTA", False otherwise. Later entries with the same key are never looked at, and a missing
    ''' key or a Nothing list gives False.
    ''' </summary>
    Private Function Busca_MateriaSiguiente_Optativa(ByVal msiguiente As String, ByVal list_matsiguientes As System.Collections.ArrayList) As Boolean
        Dim objMatsiguientes As MAT_SIGUIENTE 'Se deben de quitar las materias optativas en list_matrequisitos. Ok
        If Not (list_matsiguientes Is Nothing) Then
            For Each objMatsiguientes In list_matsiguientes
                If (CStr(objMatsiguientes.msiguiente) = msiguiente) Then
                    If (objMatsiguientes.mtipo_siguiente = "OPTA") Then
                        'Es optativa
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
        End If
        'Nunca la encontro
        Return False
    End Function
End Class
