' Looks up enrollment authorizations, revalidations, enrolled subjects and available groups for a
' student and turns the results into decisions. Each query wrapper runs a stored procedure on the
' connection it is given, opens and closes that connection itself, and reports problems through
' ByRef error text or flags. Its results are a DataSet or Nothing. Existe_Autorizacion goes
' through Existe_Autorizacion_Revalidacion, which reads numbered tables from
' Consulta_Autorizaciones_PreInscritas_BD. Busca_Materia_Autorizada feeds
' Consulta_Autorizaciones_Materias_BD into RegresaCadenaRevalidar. Regresa_Materias_Ingles builds
' the list that Regresa_Texto_Materia_Aceptar later reads, so it must run first.
Imports System.Data.SqlClient
Partial Public Class ForAll
    ''' <summary>
    ''' Applies the plan of obj_matrevalidadas to the most recently appended entry of
    ''' list_mat_revalidadas_encontrada, so the caller must append the matching MAT_REV_USADAA
    ''' before calling.
    ''' </summary>
    Private Sub InsertaPlanMateriaRevalidada(ByRef list_mat_revalidadas_encontrada As ArrayList, ByRef obj_matrevalidadas As MAT_REVALIDADAA)
        ' On an empty list the index is -1 and the lookup throws. The last element must also
        ' really be a MAT_REV_USADAA, or DirectCast throws.
        Dim obj_mat_encontrada As MAT_REV_USADAA = DirectCast(list_mat_revalidadas_encontrada(list_mat_revalidadas_encontrada.Count - 1), MAT_REV_USADAA)
        obj_mat_encontrada.Plan(obj_matrevalidadas.Plan)
    End Sub
    ''' <summary>
    ''' Linear scan that returns the nivel of the first row whose clave_materia equals the requested
    ''' key. Later duplicate rows are ignored.
    ''' </summary>
    Public Function Regresa_Nivel_Materia(ByVal clave_materia As String, ByVal DT_TABLES_1 As DataTable) As NIVELES
        Dim nivel As NIVELES
        If DT_TABLES_1 IsNot Nothing AndAlso DT_TABLES_1.Rows.Count > 0 Then
            For c As Short = 0 To DT_TABLES_1.Rows.Count - 1 Step 1
                ' Comparison is late bound between the cell value and the String key. A numeric
                ' cell such as 1205 matches the key "1205".
                If DT_TABLES_1.Rows(c)("clave_materia") = clave_materia Then
                    nivel = DT_TABLES_1.Rows(c)("nivel")
                    Exit For
                End If
            Next
        Else
            nivel = NIVELES.I
        End If
        ' If the table has rows but none matches, nivel was never assigned and the function
        ' returns the enum's default (zero) value.
        Regresa_Nivel_Materia = nivel

    End Function

    ''' <summary>
    ''' The first plan entry whose nivel is at least nivelMateria decides the result, and lower
    ''' entries are skipped. Example: entries (plan 10, nivel 3) and (plan 20, nivel 6) with
    ''' nivelMateria 5. The first entry is skipped, the second qualifies, so the result is True for
    ''' clave 20 and False for clave 10.
    ''' </summary>
    Private Function EsPlanValido(ByVal nivelMateria As Short, ByVal lplanes As ArrayList, ByVal clave_plan_estudios As Short, ByVal opcionPreinscripcion As OPCION_PREINSCRIPCION) As Boolean
        'verificamos si el nivel nuevo del plan es mayor o igual a su nivel anterior
        If lplanes IsNot Nothing AndAlso lplanes.Count > 0 Then
            For i As Short = 0 To lplanes.Count - 1 Step 1
                ' With EQUIVALENCIA the level test is bypassed, so the very first entry decides.
                ' In the same example, clave 10 would then return True.
                If DirectCast(lplanes.Item(i), Calcular_NivelPlanEstudios.calcular.Struct_Planes).nivel >= nivelMateria OrElse opcionPreinscripcion = OPCION_PREINSCRIPCION.EQUIVALENCIA Then
                    ' Only the first qualifying entry is ever checked: a plan mismatch returns
                    ' False immediately rather than continuing to later entries.
                    If DirectCast(lplanes.Item(i), Calcular_NivelPlanEstudios.calcular.Struct_Planes).plan = clave_plan_estudios Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
        End If
        ' Reached on a null or empty plan list, or when no entry reaches the subject's level.
        Return False

    End Function

    ''' <summary>
    ''' Runs the authorizations procedure for one student, cycle, period, plan, career and
    ''' generation. The connection must be closed on entry because Open is called here. The call
    ''' returns the DataSet only when either of the first two result tables has rows; every other
    ''' outcome returns Nothing.
    ''' </summary>
    Public Function Consulta_Autorizaciones_Materias_BD(ByVal clave_unica As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal sqlconexion As SqlClient.SqlConnection, ByVal plan As Short, ByVal carrera As String, ByVal generacion As Short, ByRef [error] As String) As DataSet
        Dim DS_autorizaciones As New DataSet
        Dim sqlcomm_autorizaciones As New SqlDataAdapter("Consulta_Autorizaciones_Materias3", sqlconexion)

        sqlcomm_autorizaciones.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        ' The string key goes into an Int parameter. It is converted when the command executes,
        ' which happens inside the Try, so a non-numeric key ends up in the error message path.
        sqlcomm_autorizaciones.SelectCommand.Parameters("@clave").Value = clave_unica
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@ciclo").Value = cicloEscolar.Ciclo
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@plan").Value = plan
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@carrera").Value = carrera
        'modificacion movilidad
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@generacion").Value = generacion
        Try
            '27 DE ENERO SE AGREGARON 3 PARAMETROS DE ENTRADA
            '(@ciclo char(9), @periodo char(2), @plan INT, @carrera CHAR(3), @generacion_o_bloque INT)
            sqlconexion.Open()
            sqlcomm_autorizaciones.Fill(DS_autorizaciones)
            ' OrElse means the second result table is consulted only when the first is empty.
            ' Either table having rows is enough to count as found.
            If DS_autorizaciones IsNot Nothing AndAlso DS_autorizaciones.Tables.Count > 0 AndAlso (DS_autorizaciones.Tables(0).Rows.Count > 0 OrElse DS_autorizaciones.Tables(1).Rows.Count > 0) Then
                sqlconexion.Close()
                If sqlcomm_autorizaciones IsNot Nothing Then
                    sqlcomm_autorizaciones.Dispose()
                    sqlcomm_autorizaciones = Nothing
                End If
                Return DS_autorizaciones
            End If
        Catch ex As Exception
            ' Error text is set only when an exception occurs. An empty result leaves [error]
            ' untouched and still returns Nothing.
            [error] = "Ocurrió un error al buscar la autorización de materias"
        End Try
        ' The connection is closed on every non-success path so the next wrapper can open it
        ' again.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Resets the two output flags, loads the student's authorizations and lets
    ''' RegresaCadenaRevalidar fill the authorized string and the other ByRef outputs for
    ''' clave_materia. The function's own return value is just the revalidated-subject list passed
    ''' in.
    ''' </summary>
    Public Function Busca_Materia_Autorizada(ByVal clave_materia As String, ByRef cadena_autorizada As String, ByRef encontro_materia As Boolean, ByRef obj_tipo_modalidad_pre As TIPO_MODALIDAD_PRE, ByVal caso_3avez_revalidacion As Boolean, ByRef bandera_caso_3avez_revalidacion As Boolean, ByVal cicloEscolarInscripcion As Calcular_Ciclo_Periodo.CicloEscolar, ByVal clave_carrera As String, ByVal nivel_preinscrita As Short, _
                                             ByVal DT_PlanesEstudiosCarreras As DataTable, ByVal plan As Short, ByVal generacion As Short, ByVal ultimo_plan As Short, ByRef encontroAutorizacion As Boolean, ByRef encontroRevalidacion As Boolean, ByRef cadena_autorizada_mostrar As String, ByVal DT_Ingles As DataTable, ByVal str_clave As String, ByRef [error] As String, _
                                             ByRef list_mat_revalidadas_encontrada As ArrayList, ByVal list_matrevalidadas As ArrayList, ByVal list_materias As ArrayList, ByVal str_facultad As String, ByVal tipoIngreso As Short, ByRef nivelxGeneracion As Short, ByVal SqlConnection As SqlClient.SqlConnection, ByRef lInscripcionXConsejoLocal As ArrayList, _
                                             ByVal periodoLectivo As Char, ByVal areaEspecializacion As Short) As ArrayList
        encontro_materia = False
        bandera_caso_3avez_revalidacion = False
        ' DS_autorizaciones is Nothing both when no authorization rows exist and when the query
        ' failed. In the failure case the message is already in [error].
        Dim DS_autorizaciones As DataSet = Consulta_Autorizaciones_Materias_BD(str_clave, cicloEscolarInscripcion, SqlConnection, plan, clave_carrera, generacion, [error])
        ' The connection's string is passed rather than the connection, and the same ByRef list
        ' and flags flow through. Whatever RegresaCadenaRevalidar does to them is what the caller
        ' sees.
        cadena_autorizada = RegresaCadenaRevalidar(DS_autorizaciones, clave_materia, encontro_materia, obj_tipo_modalidad_pre, list_mat_revalidadas_encontrada, list_matrevalidadas, caso_3avez_revalidacion, bandera_caso_3avez_revalidacion, cicloEscolarInscripcion, clave_carrera, nivel_preinscrita, DT_PlanesEstudiosCarreras, encontroAutorizacion, encontroRevalidacion, cadena_autorizada_mostrar, DT_Ingles, plan, clave_carrera, ultimo_plan, list_materias, str_facultad, tipoIngreso, nivelxGeneracion, generacion, lInscripcionXConsejoLocal, str_clave, periodoLectivo, SqlConnection.ConnectionString, areaEspecializacion)
        ' Returns the same list reference received, not a new list.
        Return list_mat_revalidadas_encontrada
    End Function
    ''' <summary>
    ''' Decides the authorization modality for one subject from the pre-enrollment tables. The
    ''' temporary revalidation table is checked first, then the explicit authorization table. If
    ''' neither matches, the conditional enrollment rows are recorded into
    ''' lInscripcionXConsejoLocal. When nothing matches, or the query returns Nothing, the
    ''' id_tipo_modalidad passed in is returned unchanged.
    ''' </summary>
    Public Function Existe_Autorizacion_Revalidacion(ByVal sqlconection As SqlClient.SqlConnection, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short, ByVal clave_unica As String, ByVal clave_materia As String, ByVal id_tipo_modalidad As TIPO_MODALIDAD_PRE, ByRef [error] As String, ByRef lInscripcionXConsejoLocal As ArrayList, ByVal list_materias As ArrayList, ByRef rpeAutorizo As String) As ForAll.TIPO_MODALIDAD_PRE
        Dim DS_autorizaciones_encontradas As DataSet = Consulta_Autorizaciones_PreInscritas_BD(sqlconection, cicloEscolar, carrera, plan, generacion, clave_unica, [error])
        'Verificamos autorizaciones de revaldiacion

        If DS_autorizaciones_encontradas IsNot Nothing Then
            ' A match in the fourth table wins over everything else and also sets rpeAutorizo from
            ' that row.
            If DS_autorizaciones_encontradas.Tables(3).Rows.Count > 0 Then
                For x As Short = 0 To DS_autorizaciones_encontradas.Tables(3).Rows.Count - 1 Step 1
                    If DS_autorizaciones_encontradas.Tables(3).Rows(x)("clave_mat_plan") = clave_materia Then
                        rpeAutorizo = DS_autorizaciones_encontradas.Tables(3).Rows(x)("rpe_autorizo")
                        Return Compartida.ForAll.TIPO_MODALIDAD_PRE.REV_TEMPORAL
                    End If
                Next
            End If
            ' A match in the third table returns that row's own id_tipo_modalidad. Before
            ' returning, it chooses rpeAutorizo from the tenth table.
            If DS_autorizaciones_encontradas.Tables(2).Rows.Count > 0 Then
                For i As Short = 0 To DS_autorizaciones_encontradas.Tables(2).Rows.Count - 1 Step 1
                    If DS_autorizaciones_encontradas.Tables(2).Rows(i)("clave_mat_plan") = clave_materia Then
                        ' Indexing the tenth table assumes the procedure returned at least ten
                        ' result tables whenever this branch runs.
                        If DS_autorizaciones_encontradas.Tables(9) IsNot Nothing AndAlso DS_autorizaciones_encontradas.Tables(9).Rows.Count > 0 Then
                            ' Round-tripping through ToShortDateString drops the time of day, so
                            ' fecha starts as today at midnight.
                            Dim fecha As Date = CType(Now.ToShortDateString(), DateTime)
                            Try
                                For contador As Short = 0 To DS_autorizaciones_encontradas.Tables(9).Rows.Count - 1 Step 1
                                    ' Keeps the professor of the row whose end date is the latest
                                    ' one later than today. Example: with rows ending before
                                    ' today, twenty days ahead and ten days ahead, the first is
                                    ' never later than fecha. The second raises fecha, and the
                                    ' third is no longer later, so the twenty-day row's
                                    ' rpe_profesor wins. If no row ends after today, rpeAutorizo
                                    ' keeps its incoming value.
                                    If fecha < CDate(DS_autorizaciones_encontradas.Tables(9).Rows(contador)("fecha_termino")) Then
                                        fecha = DS_autorizaciones_encontradas.Tables(9).Rows(contador)("fecha_termino")
                                        rpeAutorizo = DS_autorizaciones_encontradas.Tables(9).Rows(contador)("rpe_profesor")
                                    End If
                                Next
                            Catch ex As Exception
                                ' Any conversion failure while reading dates or professors
                                ' replaces rpeAutorizo with the fixed fallback value, even if a
                                ' row had already been chosen.
                                rpeAutorizo = "6339"
                            End Try
                        Else
                            rpeAutorizo = "6339"
                        End If
                        Return CType(DS_autorizaciones_encontradas.Tables(2).Rows(i)("id_tipo_modalidad"), ForAll.TIPO_MODALIDAD_PRE)
                    End If
                Next
            End If
            'ver que no haya condiciones para esta materia
            If DS_autorizaciones_encontradas.Tables(8) IsNot Nothing AndAlso DS_autorizaciones_encontradas.Tables(8).Rows.Count > 0 Then
                ' Reached only when the subject matched neither authorization table. Every
                ' conditional row in the ninth table is recorded, not just rows for clave_materia.
                Dim obj_ipc As Compartida.ForAll.INSCRIPCIONXCONSEJO
                Dim strclave As String = ""
                Dim bandera_revalidacion As Boolean = True
                Dim cadena_revalidacion As String = ""
                For i As Short = 0 To DS_autorizaciones_encontradas.Tables(8).Rows.Count - 1 Step 1
                    ' RegresaMateriaRev_DataTables resolves the revalidating subject for the row
                    ' from the fourth, eighth and seventh tables. It may clear
                    ' bandera_revalidacion and may update rpeAutorizo.
                    strclave = RegresaMateriaRev_DataTables(DS_autorizaciones_encontradas.Tables(3), DS_autorizaciones_encontradas.Tables(7), DS_autorizaciones_encontradas.Tables(8).Rows(i)("clave_mat_plan"), DS_autorizaciones_encontradas.Tables(6), bandera_revalidacion, rpeAutorizo, sqlconection)
                    If bandera_revalidacion Then
                        cadena_revalidacion = Busca_Nombre_Materia2(strclave, list_materias)
                    Else
                        ' When no revalidation applies, the returned text is kept aside. strclave
                        ' becomes "0" through implicit conversion, so the consejo object receives
                        ' "0" as its subject.
                        cadena_revalidacion = strclave
                        strclave = 0
                    End If
                    ' Builds the record from the row's planned subject, consejo id and conditional
                    ' type, with an empty description and the resolved subject key.
                    obj_ipc = New INSCRIPCIONXCONSEJO(DS_autorizaciones_encontradas.Tables(8).Rows(i)("clave_mat_plan"), DS_autorizaciones_encontradas.Tables(8).Rows(i)("id_inscripcionxConsejoTecnico"), DS_autorizaciones_encontradas.Tables(8).Rows(i)("id_tipoCondicional"), "", strclave)
                    ' When Inserta_lInscripcionxConsejo returns False for this pending subject,
                    ' the pending subject is added to the object's own conditional list. That list
                    ' is then merged into lInscripcionXConsejoLocal through
                    ' Inserta_Actualiza_lInscripcionxConsejo.
                    If Not obj_ipc.Inserta_lInscripcionxConsejo(lInscripcionXConsejoLocal, DS_autorizaciones_encontradas.Tables(8).Rows(i)("clave_materia_pendiente")) Then
                        obj_ipc.InsertalMateriasCondicionales(DS_autorizaciones_encontradas.Tables(8).Rows(i)("clave_materia_pendiente"))
                        obj_ipc.Inserta_Actualiza_lInscripcionxConsejo(lInscripcionXConsejoLocal, obj_ipc.Regresa_lMateriasCondicionales())
                    End If
                    ' The flag is reset so each row starts as a revalidation until
                    ' RegresaMateriaRev_DataTables says otherwise.
                    bandera_revalidacion = True
                Next
            End If
        End If
        ' Also reached when the query returned Nothing, so callers cannot distinguish a failed
        ' query from no authorization without checking [error].
        Return id_tipo_modalidad

    End Function

    ''' <summary>
    ''' Runs the pre-enrollment authorizations procedure and returns the DataSet only when it yields
    ''' more than one result table. The callers above index up to ten of these tables. A single
    ''' table whose first cell is -1 is the procedure's error signal.
    ''' </summary>
    Public Function Consulta_Autorizaciones_PreInscritas_BD(ByVal sqlconection As SqlClient.SqlConnection, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short, ByVal clave_unica As String, ByRef [error] As String) As DataSet
        Dim ds_autorizadas As New DataSet
        ' Cleared up front so the caller can treat a non-empty [error] as coming from this call.
        [error] = ""
        Dim sqlcomm_autorizaciones As New SqlClient.SqlDataAdapter("Consulta_Autorizaciones_PreInscritas2", sqlconection)

        sqlcomm_autorizaciones.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@ciclo").Value = cicloEscolar.Ciclo
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@carrera").Value = carrera
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@plan").Value = plan
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@clave").Value = clave_unica
        'modificacion movilidad bloques
        sqlcomm_autorizaciones.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        sqlcomm_autorizaciones.SelectCommand.Parameters("@generacion").Value = generacion
        Try
            '21 de febrero se agrego un parametro de entrada(@ciclo char(9), @periodo char(2), @carrera CHAR(3), @plan INT, @clave INT, @generacion_o_bloque INT)
            sqlconection.Open()
            sqlcomm_autorizaciones.Fill(ds_autorizadas)
            sqlconection.Close()
            ' A single result table with first cell -1 sets the message but still falls through to
            ' return Nothing. A single table with no rows throws on Rows(0), and that exception
            ' lands in the Catch.
            If ds_autorizadas IsNot Nothing AndAlso ds_autorizadas.Tables.Count = 1 AndAlso ds_autorizadas.Tables(0).Rows(0).Item(0) = -1 Then
                [error] = "Ocurrió un error al buscar las autorizaciones de las materias pre-inscritas"
            ElseIf ds_autorizadas IsNot Nothing AndAlso ds_autorizadas.Tables.Count > 1 Then
                sqlcomm_autorizaciones.Dispose()
                Return ds_autorizadas
            End If
            sqlcomm_autorizaciones.Dispose()
            sqlconection.Close()
        Catch ex As Exception
            ' The full exception text, including stack trace, is handed back through [error].
            [error] = ex.ToString
            ds_autorizadas = Nothing
        End Try
        ' Close and Dispose may run twice on some paths; calling Close on an already closed
        ' SqlConnection does nothing.
        sqlcomm_autorizaciones.Dispose()
        sqlconection.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Wraps Existe_Autorizacion_Revalidacion with NO_ESPECIFICADO as the fallback modality and
    ''' reduces the result to a yes or no. Its side effects on lInscripcionXConsejoLocal and
    ''' rpeAutorizo still happen.
    ''' </summary>
    Public Function Existe_Autorizacion(ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal str_carrera As String, ByVal plan As Short, ByVal generacion As Short, ByVal str_clave As String, ByVal clave_materia As String, ByRef [error] As String, ByVal SqlConnection As SqlClient.SqlConnection, ByRef lInscripcionXConsejoLocal As ArrayList, ByVal list_materias As ArrayList, ByRef rpeAutorizo As String) As Boolean
        Dim tipo_modalidad As ForAll.TIPO_MODALIDAD_PRE = Existe_Autorizacion_Revalidacion(SqlConnection, cicloEscolar, str_carrera, plan, generacion, str_clave, clave_materia, ForAll.TIPO_MODALIDAD_PRE.NO_ESPECIFICADO, [error], lInscripcionXConsejoLocal, list_materias, rpeAutorizo)
        ' Any modality with a nonzero value counts as authorized. The result is False only when
        ' the returned modality is zero.
        If tipo_modalidad <> 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    'Devuelve cadena de error si no concuerda con lo que requieren para que tanto las materias previas sean del mismo turno
    Private Function Verificar_Turno_Paquete(ByVal paqueteInscribir As String, ByVal paqueteInscrito As String) As String
        ' Packages "05" to "08" form one shift and "01" to "04" the other. The package to enroll
        ' must fall in the same group as the package already enrolled. Matching is by exact
        ' string, so "5" belongs to neither group.
        Dim turno_vespertino As New ArrayList
        Dim turno_matutino As New ArrayList
        turno_vespertino.Add("05")
        turno_vespertino.Add("06")
        turno_vespertino.Add("07")
        turno_vespertino.Add("08")
        turno_matutino.Add("01")
        turno_matutino.Add("02")
        turno_matutino.Add("03")
        turno_matutino.Add("04")
        ' Example: already enrolled in "06" and asking for "02" returns the message. Asking for
        ' "07" returns the empty string.
        If turno_vespertino.Contains(paqueteInscrito) Then
            If turno_vespertino.Contains(paqueteInscribir) = False Then
                Return "No es posible inscribir la materia en un turno diferente a la materia que tiene inscrita del mismo nivel."
            End If
        ElseIf turno_matutino.Contains(paqueteInscrito) Then
            If turno_matutino.Contains(paqueteInscribir) = False Then
                Return "No es posible inscribir la materia en un turno diferente a la materia que tiene inscrita del mismo nivel."
            End If
        End If
        ' An empty string means no conflict. This includes the case where the enrolled package is
        ' in neither group, which skips the check entirely.
        Return ""
    End Function
    ''' <summary>
    ''' Same shift rule as Verificar_Turno_Paquete, applied to three-digit group codes: "005" to
    ''' "008" versus "001" to "004".
    ''' </summary>
    Private Function Verificar_Turno_PaqueteV2(ByVal grupoInscribir As String, ByVal grupoInscrito As String) As String
        Dim turno_vespertino As New ArrayList
        Dim turno_matutino As New ArrayList
        turno_vespertino.Add("005")
        turno_vespertino.Add("006")
        turno_vespertino.Add("007")
        turno_vespertino.Add("008")
        turno_matutino.Add("001")
        turno_matutino.Add("002")
        turno_matutino.Add("003")
        turno_matutino.Add("004")
        ' An enrolled group outside both lists, such as "009", imposes no restriction and yields
        ' the empty string.
        If turno_vespertino.Contains(grupoInscrito) Then
            If turno_vespertino.Contains(grupoInscribir) = False Then
                Return "No es posible inscribir la materia en un turno diferente a la materia que tiene inscrita del mismo nivel."
            End If
        ElseIf turno_matutino.Contains(grupoInscrito) Then
            If turno_matutino.Contains(grupoInscribir) = False Then
                Return "No es posible inscribir la materia en un turno diferente a la materia que tiene inscrita del mismo nivel."
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Loads the student's enrollments for a cycle and period, with a long command timeout. It
    ''' returns the DataSet and sets DT_inscripciones to its first table when that table has rows
    ''' and its first cell is not -1. hubo_error is only ever set to True here, never reset, so the
    ''' caller must initialise it.
    ''' </summary>
    Public Function Consulta_InscripcionesxClaveUnica_BD(ByVal clave_unica As String, ByVal ciclo_inscribir As String, ByVal periodo_inscribir As String, ByRef hubo_error As Boolean, ByRef DT_inscripciones As DataTable, ByRef errore As String, ByVal plan As Short, ByVal carrera As String, ByVal generacion As Short, ByVal sqlconexion As SqlClient.SqlConnection) As DataSet
        Dim sqlde_ins As New SqlClient.SqlDataAdapter("Consulta_InscripcionesxClaveUnica4", sqlconexion)
        Dim ds_ins As New DataSet
        'parametros de entrada
        sqlde_ins.SelectCommand.CommandTimeout = 20000
        sqlde_ins.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlde_ins.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        sqlde_ins.SelectCommand.Parameters("@clave_unica").Value = clave_unica
        sqlde_ins.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
        sqlde_ins.SelectCommand.Parameters("@ciclo").Value = ciclo_inscribir
        sqlde_ins.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        sqlde_ins.SelectCommand.Parameters("@periodo").Value = periodo_inscribir
        sqlde_ins.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        sqlde_ins.SelectCommand.Parameters("@plan").Value = plan
        sqlde_ins.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        sqlde_ins.SelectCommand.Parameters("@carrera").Value = carrera
        sqlde_ins.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        sqlde_ins.SelectCommand.Parameters("@generacion").Value = generacion
        Try
            sqlconexion.Open()
            ' The caller's table is disposed and replaced by a new empty one before the query. If
            ' the query finds nothing, DT_inscripciones is left as that empty table.
            If DT_inscripciones IsNot Nothing Then
                DT_inscripciones.Dispose()
                DT_inscripciones = Nothing
            End If
            DT_inscripciones = New DataTable
            sqlde_ins.Fill(ds_ins)
            sqlde_ins.Dispose()
            sqlconexion.Close()
            If ds_ins IsNot Nothing AndAlso ds_ins.Tables.Count > 0 Then
                If ds_ins.Tables(0).Rows.Count > 0 Then
                    ' -1 in the first cell is the procedure's error marker. It sets hubo_error
                    ' without a message and without logging.
                    If ds_ins.Tables(0).Rows(0).Item(0) <> -1 Then
                        DT_inscripciones = ds_ins.Tables(0)
                        Return ds_ins
                    ElseIf ds_ins.Tables(0).Rows(0).Item(0) = -1 Then
                        hubo_error = True
                        Return Nothing
                    End If
                ElseIf ds_ins.Tables(0).Rows.Count = 0 Then
                    ' No enrolled rows returns Nothing without touching hubo_error, unlike every
                    ' other Nothing path.
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            ' After the Catch, execution continues to the shared tail, which also logs the
            ' no-enrollments line.
            hubo_error = True
            errore = "Ocurrió un Error al Consultar las Horarios"
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlde_ins.Dispose()
        sqlconexion.Close()
        ' Reached after an exception or when the result had no tables. Both cases are flagged as
        ' errors and written to the REG_ERRORES log with career and student key.
        hubo_error = True
        Inserta_Archivo_Texto("No Existen Materias Inscritas " & carrera & " " & clave_unica, REG_ERRORES)
        Return Nothing
    End Function
    Public Function Consulta_Grupos_Inscripcion_BD(ByVal clave_materia As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByRef hubo_error As Boolean, ByVal carrera As String, ByVal comun As Short, ByVal nivel_preinscrita As Short, ByRef errore As String, ByVal clave_unica As String, ByVal str_plan As Short, ByVal generacion As Short, ByVal paquete As String, ByVal sqlconexion As SqlClient.SqlConnection) As DataSet
        Dim strgrupo As String = ""
        ' The procedure name and the extra parameter must change together, since each version
        ' expects its own parameter list.
        If paquete <> "" Then
            strgrupo = "Consulta_Grupos_Inscripcion5" '25 DE MARZO DE 2013 SE AGREGO UNA NUEVO PARAMETRO AL SP(@clave_materia int, @ciclo char(9), @periodo char(2), @carrera CHAR(3),@comun BIT,@clave INT, @nivel INT,@plan INT,@generacion_o_bloque INT,@paquete CHAR(3))
        Else
            strgrupo = "Consulta_Grupos_Inscripcion4"
        End If
        Dim sqlcomm_grupos As New SqlClient.SqlDataAdapter(strgrupo, sqlconexion)
        Dim DS_grupos As DataSet = Nothing

        sqlcomm_grupos.SelectCommand.CommandType = CommandType.StoredProcedure
        sqlcomm_grupos.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5).Value = clave_materia
        sqlcomm_grupos.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9).Value = cicloEscolar.Ciclo
        sqlcomm_grupos.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2).Value = cicloEscolar.Periodo
        sqlcomm_grupos.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3).Value = carrera
        sqlcomm_grupos.SelectCommand.Parameters.Add("@comun", SqlDbType.Int, 1).Value = comun
        sqlcomm_grupos.SelectCommand.Parameters.Add("@clave", SqlDbType.Int, 7).Value = clave_unica
        sqlcomm_grupos.SelectCommand.Parameters.Add("@nivel", SqlDbType.Int, 2).Value = nivel_preinscrita
        sqlcomm_grupos.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4).Value = str_plan
        'modificacion movilidad
        sqlcomm_grupos.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4).Value = generacion
        ' Added only for the package-aware procedure. The older procedure would reject an
        ' unexpected parameter.
        If paquete <> "" Then
            sqlcomm_grupos.SelectCommand.Parameters.Add("@paquete", SqlDbType.Char, 2).Value = paquete
        End If
        Try
            sqlconexion.Open()
            DS_grupos = New DataSet
            sqlcomm_grupos.Fill(DS_grupos)
            sqlcomm_grupos.Dispose()
            sqlconexion.Close()
            If DS_grupos IsNot Nothing Then
                If DS_grupos.Tables(0).Rows.Count > 0 Then
                    ' A first row whose first cell is not -1 is success. A -1 cell sets hubo_error
                    ' without a message.
                    If DS_grupos.Tables(0).Rows(0).Item(0) <> -1 Then
                        Return DS_grupos
                    ElseIf DS_grupos.Tables(0).Rows(0).Item(0) = -1 Then

                        hubo_error = True
                        Return Nothing
                    End If
                End If
            ElseIf DS_grupos.Tables(0).Rows.Count = 0 Then
                Return Nothing
            End If
        Catch ex As Exception
            ' Exceptions return immediately, so errore reports the query failure rather than the
            ' no-groups text set at the end.
            hubo_error = True
            errore = "Ocurrió un Error al Consultar las Horarios"
            sqlconexion.Close()
            Return Nothing
        End Try
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        sqlcomm_grupos.Dispose()
        sqlconexion.Close()
        ' Reached without an exception: no groups were found.
        errore = "NO Fueron Encontrado Grupos"
        hubo_error = True
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the cupo of the first row matching both the group row's clave_materia and
    ''' clave_grupo. It sets encontro to show whether a match existed, and returns 0 with encontro
    ''' False otherwise. The cupo value is narrowed to Short on return.
    ''' </summary>
    Public Function RegresaCupoxMateria(ByVal DT_cupoxMateria As DataTable, ByVal obj_gruposxmateria As DataRow, ByRef encontro As Boolean) As Short
        Dim cupo_regreso As Long = 0
        If DT_cupoxMateria IsNot Nothing AndAlso DT_cupoxMateria.Rows.Count > 0 Then
            For i As Short = 0 To DT_cupoxMateria.Rows.Count - 1 Step 1
                ' Both keys are compared as strings, so numeric and text cells with the same
                ' digits match.
                If CStr(DT_cupoxMateria.Rows(i)("clave_materia")) = CStr(obj_gruposxmateria("clave_materia")) AndAlso CStr(DT_cupoxMateria.Rows(i)("clave_grupo")) = obj_gruposxmateria("clave_grupo") Then
                    encontro = True
                    Return DT_cupoxMateria.Rows(i)("cupo")
                End If

            Next
        End If
        encontro = False
        Return cupo_regreso

    End Function
    ''' <summary>
    ''' Appends one MAT_TMP per distinct subject and group pair whose id_idioma_materia is nonzero.
    ''' Language 2 is coded 1 and language 3 is coded 2; any other nonzero language is coded 0. The
    ''' list is modified in place and the same reference returned, so it must not be Nothing when
    ''' any such row exists.
    ''' </summary>
    Public Function Regresa_Materias_Ingles(ByVal DT_HORARIOS As DataTable, ByVal lista_materias_ingles As ArrayList) As ArrayList

        If DT_HORARIOS IsNot Nothing AndAlso DT_HORARIOS.Rows.Count > 0 Then
            Dim ingles As Short = 0
            For c As Short = 0 To DT_HORARIOS.Rows.Count - 1 Step 1
                ' Rows with language 0 are skipped entirely and never enter the list.
                If DT_HORARIOS.Rows(c)("id_idioma_materia") <> 0 Then
                    If DT_HORARIOS.Rows(c)("id_idioma_materia") = 2 Then
                        ingles = 1
                    ElseIf DT_HORARIOS.Rows(c)("id_idioma_materia") = 3 Then
                        ingles = 2
                    Else
                        ingles = 0
                    End If
                    If lista_materias_ingles.Count = 0 Then
                        lista_materias_ingles.Add(New ForAll.MAT_TMP(DT_HORARIOS.Rows(c)("clave_materia"), DT_HORARIOS.Rows(c)("clave_grupo"), ingles, False))
                    Else
                        Dim materia_tmp As ForAll.MAT_TMP
                        Dim encontro As Boolean = False
                        For i As Short = 0 To lista_materias_ingles.Count - 1 Step 1
                            materia_tmp = DirectCast(lista_materias_ingles(i), Compartida.ForAll.MAT_TMP)
                            ' The nombre field of MAT_TMP holds the group key here, which is why
                            ' it is compared with clave_grupo.
                            If materia_tmp.clave_materia = DT_HORARIOS.Rows(c)("clave_materia") AndAlso materia_tmp.nombre = DT_HORARIOS.Rows(c)("clave_grupo") Then
                                encontro = True
                            End If

                        Next
                        ' Only the first row seen for a pair is kept. Example: rows (101,"001",2)
                        ' then (101,"001",3) give a single entry coded 1, and the second row is
                        ' ignored.
                        If Not encontro Then
                            lista_materias_ingles.Add(New ForAll.MAT_TMP(DT_HORARIOS.Rows(c)("clave_materia"), DT_HORARIOS.Rows(c)("clave_grupo"), ingles, False))
                        End If
                    End If
                End If
            Next
        End If
        ' With a missing or empty table the caller's list comes back unchanged.
        Return lista_materias_ingles
    End Function

    ''' <summary>
    ''' Finds the entry for the subject and group pair in the list built by Regresa_Materias_Ingles.
    ''' Code 1 returns the English-language label and code 2 returns the interdisciplinary-workshop
    ''' label.
    ''' </summary>
    Public Function Regresa_Texto_Materia_Aceptar(ByVal clave_materia As String, ByVal clave_grupo As String, ByVal lista_materias_ingles As ArrayList) As String

        If lista_materias_ingles IsNot Nothing AndAlso lista_materias_ingles.Count > 0 Then
            For c As Short = 0 To lista_materias_ingles.Count - 1 Step 1
                If DirectCast(lista_materias_ingles(c), MAT_TMP).clave_materia = clave_materia AndAlso DirectCast(lista_materias_ingles(c), MAT_TMP).nombre = clave_grupo Then
                    ' An entry coded 0 does not return; the loop keeps scanning, and since pairs
                    ' are unique that normally ends in the empty string.
                    If DirectCast(lista_materias_ingles(c), MAT_TMP).es_ingless = 1 Then
                        Return "   (.. Idioma inglés ..)"
                    End If
                    If DirectCast(lista_materias_ingles(c), MAT_TMP).es_ingless = 2 Then
                        Return "   (.. TALLER Interdisciplinario ..)"
                    End If
                End If
            Next
        End If
        ' No list, no matching pair or a code other than 1 or 2 all produce the empty string.
        Return ""

    End Function

End Class
