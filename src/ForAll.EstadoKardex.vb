' Reads and changes a student's course enrollment records and sorts the subjects in a kardex (the
' student's grade history) into states. Database work goes through stored procedures or a
' parameterized query, on a connection string or connection the caller supplies. Failures come
' back through ByRef flags or messages with a False or Nothing result instead of thrown
' exceptions. The list helpers edit caller-owned ArrayLists in place and keep each item at its
' original index. The kardex classifiers take a DataSet whose first table holds rows grouped by
' clave_materia, plus the index where one subject's rows start, and scan forward only while the
' key matches.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail.MailMessage


Partial Public Class ForAll

    ''' <summary>
    ''' Fills a DataTable with one student's enrollments for the given cycle, period, plan, career
    ''' and generation through the procedure Consulta_InscripcionesxClaveUnica4. Both ByRef outputs
    ''' are reset first, so a caller reusing its variables never sees an earlier error. On any
    ''' exception, hubo_error becomes True, errore gets a fixed message and Nothing is returned, so
    ''' callers must check the flag before touching the table.
    ''' </summary>
    Public Function Consulta_InscripcionesxClaveUnica_BD(ByVal clave_unica As String, cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByRef hubo_error As Boolean, ByRef errore As String,
                                                         plan As Short, carrera As String, generacion As Short, ByVal sqlconexion As String) As DataTable
        Dim dt As New DataTable
        hubo_error = False
        errore = String.Empty

        Try
            Using sqlConnection As SqlConnection = New SqlConnection(sqlconexion)
                ' The connection and adapter sit in Using blocks, so both are disposed before the
                ' Catch runs, even when Fill throws.
                Using sqlda As SqlDataAdapter = New SqlDataAdapter("Consulta_InscripcionesxClaveUnica4", sqlConnection)
                    With sqlda.SelectCommand 'se define que se va ejecutar un procedimiento almacenado
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 20000
                        ' Convert.ToInt32 runs while the parameters are built, so a non-numeric
                        ' key throws here before any connection is opened and ends in the Catch.
                        .Parameters.Add("@clave_unica", SqlDbType.Int, 7).Value = Convert.ToInt32(clave_unica)
                        .Parameters.Add("@ciclo", SqlDbType.Char, 9).Value = cicloEscolar.Ciclo
                        .Parameters.Add("@periodo", SqlDbType.Char, 2).Value = cicloEscolar.Periodo
                        .Parameters.Add("@plan", SqlDbType.Int, 4).Value = plan
                        .Parameters.Add("@carrera", SqlDbType.Char, 3).Value = carrera
                        .Parameters.Add("@generacion", SqlDbType.Int, 4).Value = generacion
                    End With
                    sqlConnection.Open()    'se abre la conexion
                    ' An empty result still yields an empty DataTable, not Nothing; only the Catch
                    ' returns Nothing.
                    sqlda.Fill(dt)
                End Using
            End Using

            Return dt

        Catch ex As Exception
            hubo_error = True
            errore = "Ocurrió un Error al Consultar las Horarios"
            Return Nothing  'si no hay conexion se manda a null el dataset
        End Try
    End Function


    Public Function Elimina_Datos_AlumnosPreInscripciones_BD(ByVal clave_unica As String, ByVal clave_materia As String, cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal sqlconection As String, ByVal clave_revalidada As String, ByVal bandera_caso_3avez_revalidacion As Boolean, ByVal grupo As String, ByVal usuario As String, ByVal plan As Short, ByVal carrera As String, generacion As Short,
                                                             id_logaplicacion As ForAll.LOGAPLICACION, id_logtramite As ForAll.LOGTRAMITE, id_logproceso As ForAll.LOGPROCESO, idTipoProceso As ForAll.PROCESO_CALENDARIO, eliminar_todo As Boolean, ByRef [error] As String) As Boolean


        Dim sp As String
        Dim msgError, mensajeNoTiene As String
        sp = "AlumnosPre_Inscripciones_Elimina5"
        msgError = String.Format("Ocurrió un error al eliminar la PRE-INSCRIPCIÓN.{0} Por favor intentelo de nuevo.", vbCrLf)
        mensajeNoTiene = "No existe un registro de PRE-INSCRIPCIÓN para la materia."

        If Not eliminar_todo Then sp = "AlumnosPre_Inscripciones_Elimina6"

        Try
            Using sqlConnection As SqlConnection = New SqlConnection(sqlconection)
                Using ins_mat_pre As SqlCommand = New SqlCommand(sp, sqlConnection)
                    ' When clave_revalidada is Nothing or zero, @materia_rev gets the plan key
                    ' itself; otherwise it gets the revalidated key. For example, materia 1234
                    ' with revalidada 0 sends 1234 in both @materia and @materia_rev.
                    Dim clave_materia_enviar = (IIf((clave_revalidada Is Nothing) OrElse (clave_revalidada = 0), clave_materia, clave_revalidada))
                    ' es_alumno is 0 when grupo equals any of the three group constants and 1 for
                    ' any other group. It is only sent when eliminar_todo is True.
                    Dim es_alumno = IIf(New String() {GPO_SUP_ESC_VIS, GPO_COMP, GPO_COORD_POSG}.Any(Function(gpo) gpo = grupo) = True, 0, 1)

                    '////// PASANDO PARAMETROS PARA EL QUERY A EJECUTAR//////////////////////////////////////////////////////
                    Dim pResultado As New SqlParameter("@resultado", SqlDbType.Char, 1)
                    ' The procedure sets this one-character output. It is read after
                    ' ExecuteNonQuery and converted to a number to pick the result.
                    pResultado.Direction = ParameterDirection.Output

                    With ins_mat_pre
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 20000

                        ' The string keys are assigned as Object to Int parameters and are
                        ' converted only when the command executes. A non-numeric key therefore
                        ' throws from ExecuteNonQuery and returns the generic retry message.
                        .Parameters.Add(New SqlParameter("@clave", SqlDbType.Int, 7)).Value = clave_unica
                        .Parameters.Add(New SqlParameter("@materia", SqlDbType.Int, 5)).Value = clave_materia
                        .Parameters.Add(New SqlParameter("@ciclo", SqlDbType.VarChar, 9)).Value = cicloEscolar.Ciclo
                        .Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2)).Value = cicloEscolar.Periodo
                        .Parameters.Add(New SqlParameter("@materia_rev", SqlDbType.Int, 5)).Value = clave_materia_enviar

                        ' These two parameters exist only for the Elimina5 call. In VB, CInt(True)
                        ' is -1, so a set third-time flag reaches the procedure as -1 and a
                        ' cleared one as 0.
                        If eliminar_todo Then
                            .Parameters.Add(New SqlParameter("@caso_3ra_rev", SqlDbType.Int, 1)).Value = CInt(bandera_caso_3avez_revalidacion)
                            .Parameters.Add(New SqlParameter("@es_alumno", SqlDbType.Int, 1)).Value = es_alumno
                        End If

                        ' The same usuario is recorded both as the deleting user here and as the
                        ' modifying user in @modifico.
                        .Parameters.Add(New SqlParameter("@elimino", SqlDbType.VarChar, 50)).Value = usuario
                        .Parameters.Add(New SqlParameter("@plan", SqlDbType.Int, 4)).Value = plan
                        .Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3)).Value = carrera
                        .Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4)).Value = generacion
                        .Parameters.Add(New SqlParameter("@modifico", SqlDbType.VarChar, 80)).Value = usuario
                        ' @errror is sent as an input with an empty value, and nothing reads it
                        ' back after execution.
                        .Parameters.Add(New SqlParameter("@errror", SqlDbType.VarChar, 200)).Value = ""

                        'Agregado por proyecto de Bitacora
                        .Parameters.Add(New SqlParameter("@id_logaplicacion", SqlDbType.Int, 2)).Value = id_logaplicacion
                        .Parameters.Add(New SqlParameter("@id_logtramite", SqlDbType.Int, 2)).Value = id_logtramite
                        .Parameters.Add(New SqlParameter("@id_logproceso", SqlDbType.Int, 2)).Value = id_logproceso
                        ' An unset idTipoProceso (the enum's default, which equals Nothing in VB)
                        ' is sent as DBNull instead of that default number. The If operator yields
                        ' Object, so both branches fit Value.
                        .Parameters.Add(New SqlParameter("@id_logtipo_proceso", SqlDbType.Int, 2)).Value = If(idTipoProceso = Nothing, DBNull.Value, idTipoProceso)

                        '///////////////////////////////////////////////////////////////
                        .Parameters.Add(pResultado)
                    End With
                    sqlConnection.Open()                                'se abre la conexion
                    ' The affected-row count is ignored; only @resultado decides the outcome.
                    ins_mat_pre.ExecuteNonQuery()                       'se manda a ejecutar

                    'se verifica el codigo de error del query
                    Dim pCodError As Int16 = Convert.ToInt16(pResultado.Value)
                    ' Maps the code as follows. 1 means deleted and returns True. -1 gives the
                    ' generic retry message. Any other value, such as 0, gives the "no
                    ' pre-enrollment for this subject" message. Every path except 1 returns False.
                    If Not pCodError = -1 Then
                        If pCodError = 1 Then
                            Return True
                        Else
                            [error] = mensajeNoTiene
                            Return False
                        End If
                    Else
                        [error] = msgError
                    End If
                    Return False
                End Using
            End Using

        Catch ex As Exception
            ' Connection failures and conversion failures of parameters or of the output all end
            ' here with the retry message; the exception detail is dropped.
            [error] = msgError
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Finds the first elective option whose key equals clave_materia_insertar and sets its flag to
    ''' valor. It sets the enrolled flag when inscritbir is True and the pre-enrolled flag
    ''' otherwise, then returns the same list. A Nothing or empty list, or one without the key,
    ''' comes back unchanged. Exit For guarantees that at most one item is touched.
    ''' </summary>
    Public Function Actualiza_List_Mat_Electivas_Opcion(ByVal list_mat_electivas_opcion As ArrayList, ByVal clave_materia_insertar As String, ByVal inscritbir As Boolean, ByVal valor As Boolean) As ArrayList
        If Not list_mat_electivas_opcion Is Nothing AndAlso list_mat_electivas_opcion.Count > 0 Then
            Dim obj_mat_elect As MAT_ELECTIVASXOPCION = Nothing
            Dim i As Int16
            For i = 0 To list_mat_electivas_opcion.Count - 1
                obj_mat_elect = CType(list_mat_electivas_opcion.Item(i), MAT_ELECTIVASXOPCION)
                If obj_mat_elect.Regresa_ClaveMateriaElectivaOpcion = clave_materia_insertar Then
                    If inscritbir Then
                        obj_mat_elect.Asigna_Inscrita(valor)
                    Else
                        obj_mat_elect.Asigna_PreInscrita(valor)
                    End If
                    ' Removing and re-inserting at index i leaves the list's order and length as
                    ' before while storing the updated object back in its slot.
                    list_mat_electivas_opcion.RemoveAt(i)
                    list_mat_electivas_opcion.Insert(i, obj_mat_elect)
                    Exit For
                End If
            Next
        End If

        Return list_mat_electivas_opcion

    End Function

    ''' <summary>
    ''' Carries a revalidation through the caller's lists so that entries carrying
    ''' clave_materia_revalidada are tied to clave_materia. The inscribed list is handled first
    ''' because its match calls Inserta_Materia_lmaterias_revalidadas, whose returned list replaces
    ''' list_mat_revalidadas_encontrada. The three pre-enrollment loops after it rewrite an entry
    ''' only when Existe_Materia_lmaterias_revalidadas finds clave_materia in that list as
    ''' PREINSCRITA. In each list, only the first matching entry changes.
    ''' </summary>
    Public Sub Actualiza_ClaveMateria_Revalidada(ByVal clave_materia As String, ByVal clave_materia_revalidada As String,
                                                 ByRef obj_edo_inscripcion As EDO_INSCRIPCION, ByRef list_matinscritas As ArrayList, ByRef list_mat_preinscritas As ArrayList,
                                                 ByRef list_mat_revalidadas_encontrada As ArrayList, ByRef list_mat_preinscritas_inicial As ArrayList,
                                                 ByRef list_mat_preinscritasxsesion As ArrayList, ByVal clave_tipo_materia As TIPOS_MATERIAS, ByVal incluyente As Boolean)

        Dim i, j, k As Int16
        If Not list_matinscritas Is Nothing AndAlso list_matinscritas.Count > 0 Then
            Dim obj_mat_insc As MAT_INSCRITAA
            For i = 0 To list_matinscritas.Count - 1
                obj_mat_insc = DirectCast((list_matinscritas(i)), MAT_INSCRITAA)
                'Actualiza Materia Inscrita encontrada
                If obj_mat_insc.RegresaMateriaPlanEstudio = clave_materia_revalidada Then
                    obj_mat_insc = DirectCast((list_matinscritas(i)), MAT_INSCRITAA)
                    ' The inscribed entry itself is not modified. It is taken out and put back at
                    ' the same index i around the revalidated-list update.
                    list_matinscritas.RemoveAt(i)
                    'aqui antes no consideraba el arreglo
                    list_mat_revalidadas_encontrada = Inserta_Materia_lmaterias_revalidadas(list_mat_revalidadas_encontrada, clave_materia_revalidada, clave_materia, obj_edo_inscripcion, clave_tipo_materia, incluyente)

                    list_matinscritas.Insert(i, obj_mat_insc)
                    ' This assignment comes after the Inserta call, so that call receives the
                    ' state the caller passed in. The caller then gets this entry's state back.
                    obj_edo_inscripcion = obj_mat_insc.Regresa_Edo_Inscripcion
                    Exit For
                End If
            Next
        End If

        If Not list_mat_preinscritas Is Nothing AndAlso list_mat_preinscritas.Count > 0 Then
            Dim obj_mat_preinscrita As MAT_PRE_INSCRITAA
            For j = 0 To list_mat_preinscritas.Count - 1
                obj_mat_preinscrita = DirectCast((list_mat_preinscritas(j)), MAT_PRE_INSCRITAA)
                'Actualiza Materia Preinscrita encontrada
                If obj_mat_preinscrita.ClaveMateria = clave_materia_revalidada AndAlso Existe_Materia_lmaterias_revalidadas(clave_materia, list_mat_revalidadas_encontrada, EDOBUSCAPRE.PREINSCRITA) Then
                    obj_mat_preinscrita = DirectCast((list_mat_preinscritas(j)), MAT_PRE_INSCRITAA)
                    list_mat_preinscritas.RemoveAt(j)
                    ' Records clave_materia as the entry's plan key, and the object goes back at
                    ' index j.
                    obj_mat_preinscrita.ClaveMateriaPlan(clave_materia)
                    list_mat_preinscritas.Insert(j, obj_mat_preinscrita)
                    Exit For
                End If
            Next
        End If


        ''****************09/abr/08      linea agregada nivel usuario
        If Not list_mat_preinscritas_inicial Is Nothing AndAlso list_mat_preinscritas_inicial.Count > 0 Then
            ' Applies the same matching rule to the initial pre-enrollment list, and then to the
            ' per-session list, so each list holding the revalidated key is rewritten alike.
            Dim obj_mat_preinscrita As MAT_PRE_INSCRITAA
            For j = 0 To list_mat_preinscritas_inicial.Count - 1
                obj_mat_preinscrita = DirectCast((list_mat_preinscritas_inicial(j)), MAT_PRE_INSCRITAA)
                'Actualiza Materia Preinscrita encontrada
                If obj_mat_preinscrita.ClaveMateria = clave_materia_revalidada AndAlso Existe_Materia_lmaterias_revalidadas(clave_materia, list_mat_revalidadas_encontrada, EDOBUSCAPRE.PREINSCRITA) Then
                    obj_mat_preinscrita = DirectCast((list_mat_preinscritas_inicial(j)), MAT_PRE_INSCRITAA)
                    list_mat_preinscritas_inicial.RemoveAt(j)
                    obj_mat_preinscrita.ClaveMateriaPlan(clave_materia)
                    list_mat_preinscritas_inicial.Insert(j, obj_mat_preinscrita)
                    Exit For
                End If
            Next
        End If
        '**************************************************************************

        If Not list_mat_preinscritasxsesion Is Nothing AndAlso list_mat_preinscritasxsesion.Count > 0 Then
            Dim obj_mat_preinscrita As MAT_PRE_INSCRITAA
            For k = 0 To list_mat_preinscritasxsesion.Count - 1
                obj_mat_preinscrita = DirectCast((list_mat_preinscritasxsesion(k)), MAT_PRE_INSCRITAA)
                'Actualiza Materia Preinscrita encontrada
                If obj_mat_preinscrita.ClaveMateria = clave_materia_revalidada AndAlso Existe_Materia_lmaterias_revalidadas(clave_materia, list_mat_revalidadas_encontrada, EDOBUSCAPRE.PREINSCRITA) Then
                    obj_mat_preinscrita = DirectCast((list_mat_preinscritasxsesion(k)), MAT_PRE_INSCRITAA)
                    list_mat_preinscritasxsesion.RemoveAt(k)
                    obj_mat_preinscrita.ClaveMateriaPlan(clave_materia)
                    list_mat_preinscritasxsesion.Insert(k, obj_mat_preinscrita)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the found cycle and period, joined into one string, equal the current pair
    ''' or sort before it as text. Because the cycle is the leading part of the string, it decides
    ''' the order before the period is compared.
    ''' </summary>
    Public Function CicloEscolar_Menor(ByVal ciclo_actual As String, ByVal periodo_actual As String, ByVal ciclo_encontrado As String, ByVal periodo_encontrado As String) As Boolean
        If ciclo_encontrado & periodo_encontrado = ciclo_actual & periodo_actual Then   'si los ciclos son iguales
            Return True
        ElseIf ciclo_encontrado & periodo_encontrado < ciclo_actual & periodo_actual Then
            Return True
        Else
            ' A found period of "IV" or "VE" in the same cycle also returns True, even when it
            ' sorts after the current period. For example, with the same cycle, found "VE" against
            ' current "II" is later as text, yet this branch returns True.
            If periodo_encontrado = "IV" Then
                If ciclo_encontrado = ciclo_actual Then
                    Return True
                End If
            ElseIf periodo_encontrado = "VE" Then
                If ciclo_encontrado = ciclo_actual Then
                    Return True
                End If
            End If

            Return False
        End If
    End Function

    ''' <summary>
    ''' Scans the subject's rows from int_i and stops at the first row whose estado_materia is "A".
    ''' It returns AP1 for opportunity 1 with an ORDINARIO, EXTRA, TITULO, ACREDITACION or
    ''' DOC_OFICIAL exam, AP2 for opportunity 2 with ORDINARIO, EXTRA or TITULO, and AP3 for any
    ''' other approved row. ciclo and periodo come from that row. With no approved row, the function
    ''' returns NOC and leaves both outputs unchanged. For example, rows (R, op 1, ORDINARIO) then
    ''' (A, op 2, EXTRA) give AP2 with the second row's cycle. int_i is ByVal, so the caller's index
    ''' does not move.
    ''' </summary>
    Public Function Esta_materia_Aprobada(ByVal int_i As Int16, ByVal ds_kardex As DataSet, ByVal str_clave As String, ByRef ciclo As String, ByRef periodo As String) As EDOMATERIAS
        ' AndAlso checks the bound before the row is read, so the index never passes the table's
        ' end.
        Do While int_i < ds_kardex.Tables(0).Rows.Count AndAlso str_clave = ds_kardex.Tables(0).Rows(int_i)("clave_materia")
            ' CChar takes the first character of the state value.
            If CChar(ds_kardex.Tables(0).Rows(int_i)("estado_materia")) = "A"c Then
                If CShort(ds_kardex.Tables(0).Rows(int_i)("numero_oportunidad")) = 1 AndAlso (CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.ORDINARIO OrElse CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.EXTRA OrElse CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.TITULO OrElse CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.ACREDITACION OrElse CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.DOC_OFICIAL) Then
                    ciclo = ds_kardex.Tables(0).Rows(int_i)("clave_ciclo_escolar")
                    periodo = ds_kardex.Tables(0).Rows(int_i)("periodo")
                    Return EDOMATERIAS.AP1
                ElseIf CShort(ds_kardex.Tables(0).Rows(int_i)("numero_oportunidad")) = 2 AndAlso (CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.ORDINARIO OrElse CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.EXTRA OrElse CShort(ds_kardex.Tables(0).Rows(int_i)("clave_tipo_examen")) = TIPOEXAMEN.TITULO) Then
                    ciclo = ds_kardex.Tables(0).Rows(int_i)("clave_ciclo_escolar")
                    periodo = ds_kardex.Tables(0).Rows(int_i)("periodo")
                    Return EDOMATERIAS.AP2
                Else
                    ciclo = ds_kardex.Tables(0).Rows(int_i)("clave_ciclo_escolar")
                    periodo = ds_kardex.Tables(0).Rows(int_i)("periodo")
                    Return EDOMATERIAS.AP3
                End If
            End If
            int_i += 1
        Loop
        Return EDOMATERIAS.NOC
    End Function

    ''' <summary>
    ''' Passes every row of the subject's run to CalculaNumeroOportunidadReprobadas, which keeps the
    ''' opportunity counts and the index of the last row that counted. It returns REP when the
    ''' opportunity is 1 and SDE when it is 2, each time with a regularization count from 0 to 3.
    ''' Cycle, period and exam type then come from the row at pos_encontrada. Any other count,
    ''' including 0 when nothing failed, gives NOC and leaves the ByRef outputs untouched. For
    ''' example, (R, op 1, ORDINARIO) then (R, op 2, EXTRA) gives opportunity 2 at the second row,
    ''' so SDE.
    ''' </summary>
    Public Function Esta_materia_Reprobada(ByVal int_i As Int16, ByVal ds_kardex As DataSet, ByVal str_clave As String, ByRef ciclo As String, ByRef periodo As String, ByRef claveTipoExamen As TIPOEXAMEN) As EDOMATERIAS
        Dim oportunidad As Int16 = 0
        Dim oportunidad_regu As Int16 = 0
        Dim pos_encontrada As Int16 = 0
        Dim i As Short

        ' The loop ends at the first row of another subject, which is why rows must be grouped by
        ' clave_materia.
        For i = int_i To ds_kardex.Tables(0).Rows.Count - 1
            If str_clave = ds_kardex.Tables(0).Rows(i)("clave_materia") Then
                CalculaNumeroOportunidadReprobadas(i, ds_kardex.Tables(0).Rows(i), oportunidad, oportunidad_regu, pos_encontrada)
            Else
                Exit For
            End If
        Next

        If oportunidad = 1 AndAlso (oportunidad_regu = 0 OrElse oportunidad_regu = 1 OrElse oportunidad_regu = 2 OrElse oportunidad_regu = 3) Then
            ciclo = ds_kardex.Tables(0).Rows(pos_encontrada)("clave_ciclo_escolar")
            periodo = ds_kardex.Tables(0).Rows(pos_encontrada)("periodo")
            claveTipoExamen = ds_kardex.Tables(0).Rows(pos_encontrada)("clave_tipo_examen")
            Return EDOMATERIAS.REP
        ElseIf oportunidad = 2 AndAlso (oportunidad_regu = 0 OrElse oportunidad_regu = 1 OrElse oportunidad_regu = 2 OrElse oportunidad_regu = 3) Then
            ciclo = ds_kardex.Tables(0).Rows(pos_encontrada)("clave_ciclo_escolar")
            periodo = ds_kardex.Tables(0).Rows(pos_encontrada)("periodo")
            claveTipoExamen = ds_kardex.Tables(0).Rows(pos_encontrada)("clave_tipo_examen")
            Return EDOMATERIAS.SDE
        End If

        Return EDOMATERIAS.NOC
    End Function

    ''' <summary>
    ''' Updates the running values from one kardex row. Rows that are not failed ("R") and failed
    ''' ACREDITACION rows are skipped. Each later qualifying row overwrites what earlier rows set,
    ''' so after the scan the values reflect the last such row in table order.
    ''' </summary>
    Private Sub CalculaNumeroOportunidadReprobadas(contador As Short, registroKardex As DataRow, ByRef oportunidadLlevada As Short, ByRef oportunidad_regu As Short, ByRef pos_encontrada As Int16)
        Dim intOportunidadKardex As Int16 = registroKardex("numero_oportunidad")
        Dim tipoExamen As TIPOEXAMEN = registroKardex("clave_tipo_examen")
        Dim estadoMateria As Char = registroKardex("estado_materia")

        If estadoMateria <> "R"c OrElse (estadoMateria = "R"c AndAlso tipoExamen = TIPOEXAMEN.ACREDITACION) Then
            Return
        End If

        'Determina registro mas reciente con reprobacion y 
        'su oportunidad dentro de cada expediente
        If New TIPOEXAMEN() {TIPOEXAMEN.ORDINARIO, TIPOEXAMEN.EXTRA, TIPOEXAMEN.TITULO}.Contains(tipoExamen) Then
            pos_encontrada = contador
            oportunidadLlevada = If(intOportunidadKardex < 2, intOportunidadKardex, 2)
        ElseIf New TIPOEXAMEN() {TIPOEXAMEN.REGU, TIPOEXAMEN.PASANTE}.Contains(tipoExamen) Then
            pos_encontrada = contador
            If tipoExamen = TIPOEXAMEN.REGU Then
                oportunidad_regu = If(intOportunidadKardex < 3, intOportunidadKardex, 3)
            Else
                oportunidadLlevada = If(intOportunidadKardex < 3, intOportunidadKardex, 3)
            End If
        ElseIf intOportunidadKardex = 1 AndAlso
               New TIPOEXAMEN() {TIPOEXAMEN.ACREDITACION, TIPOEXAMEN.DOC_OFICIAL}.Contains(tipoExamen) Then
            pos_encontrada = contador
            oportunidadLlevada = intOportunidadKardex
        End If
    End Sub

    ''' <summary>
    ''' Returns True when int_tipo is in the first set {1, 3, 4, 6, 7, 9, 10}. When de_kardex is
    ''' False, the second set {11, 30, 40, 60, 70} also counts. For example, 30 gives True outside
    ''' the kardex and False from it, while 4 gives True either way.
    ''' </summary>
    Public Function Es_Obligatoria(ByVal int_tipo As Int16, ByVal de_kardex As Boolean) As Boolean
        Dim enteros_obl_kardex As Int16() = {1, 4, 6, 7, 10, 9, 3}
        Dim enteros_obl_normal As Int16() = {30, 11, 40, 60, 70}

        If Not de_kardex Then      'no es de kardex
            If enteros_obl_kardex.Contains(int_tipo) Or enteros_obl_normal.Contains(int_tipo) Then    'un or puede servir
                Return True
            End If
        Else        'es de kardex
            If enteros_obl_kardex.Contains(int_tipo) Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns True only for 2, 20 and 21.
    ''' </summary>
    Public Function Es_Optativa(ByVal int_tipo As Int16) As Boolean
        Select Case int_tipo
            Case 2, 21, 20
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Picks one result from the title, extra, ordinary and regularization outcomes, with zero
    ''' acting as the empty value. Branches are tried in order and the first match wins, so title
    ''' outranks extra and extra outranks ordinary. For example, a zero title, non-zero extra and
    ''' ordinary, and NOC regularization return res_ext.
    ''' </summary>
    Private Function Esta_Materia_Reprobada_Con_Ordinario(ByVal res_tit As EDOMATERIAS, ByVal res_ext As EDOMATERIAS, ByVal res_ord As EDOMATERIAS, ByVal res_reg As EDOMATERIAS) As EDOMATERIAS
        If res_tit = 0 AndAlso res_ext = 0 AndAlso res_ord = 0 AndAlso res_reg = EDOMATERIAS.NOC Then
            Return EDOMATERIAS.NOC
        ElseIf res_tit = 0 AndAlso res_ext = 0 AndAlso res_ord <> 0 AndAlso (res_reg <> 0 OrElse res_reg = EDOMATERIAS.NOC) Then
            Return res_ord
        ElseIf res_tit = 0 AndAlso res_ext <> 0 AndAlso res_ord <> 0 AndAlso (res_reg <> 0 OrElse res_reg = EDOMATERIAS.NOC) Then
            Return res_ext
        ElseIf res_tit <> 0 AndAlso res_ext <> 0 AndAlso res_ord <> 0 AndAlso (res_reg <> 0 OrElse res_reg = EDOMATERIAS.NOC) Then
            Return res_tit
        ElseIf res_tit <> 0 AndAlso (res_ext <> 0 OrElse res_ext = 0) AndAlso res_ord <> 0 AndAlso res_reg = EDOMATERIAS.NOC Then
            Return res_tit
        ElseIf res_reg <> 0 Then
            Return res_reg
        ElseIf (res_tit = EDOMATERIAS.REP OrElse res_tit = EDOMATERIAS.REV_CUR) AndAlso res_ord = 0 AndAlso res_ext = EDOMATERIAS.NOC Then
            Return res_tit
        Else
            Return EDOMATERIAS.NOC
        End If
    End Function

    ''' <summary>
    ''' Returns True when aplica_regularizacion is 1 and the regularization count does not exceed
    ''' the subject's allowed number, for example 2 of 3. Otherwise it falls back to
    ''' Es_Materia_Taller_TE on a new connection built from cadena. Because of OrElse, the database
    ''' is queried only when the first test fails.
    ''' </summary>
    Private Function EsValidaOportunidadRegularizacion(ByVal oportunidad_regu As Short, ByVal aplica_regularizacion As Short, ByVal regularizaciones_materia As Short, ByVal clave_materia As String, ByVal cadena As String) As Boolean
        If (aplica_regularizacion = 1 AndAlso oportunidad_regu <= regularizaciones_materia) OrElse Me.Es_Materia_Taller_TE(clave_materia, New SqlConnection(cadena)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns True when the materias table has a row for this key whose clave_area or
    ''' clave_departamento is 0. The caller supplies the connection closed; the method opens it and
    ''' closes it again in Finally. Any failure, such as an already open connection or a non-numeric
    ''' key, is swallowed, so False means either no match or no answer.
    ''' </summary>
    Public Function Es_Materia_Taller_TE(ByVal clave_materia As String, ByVal SqlConnection As SqlConnection) As Boolean
        Dim consulta As String
        Dim dt As New DataTable
        Dim sqlda As SqlDataAdapter
        consulta = " select clave_materia  FROM materias  WHERE (clave_area = 0 or clave_departamento = 0) and clave_materia = @clave_materia"


        sqlda = New SqlDataAdapter(consulta, SqlConnection)
        With sqlda.SelectCommand
            .CommandType = CommandType.Text
            ' The key string goes to an Int parameter and is converted at Fill time, inside the
            ' Try.
            .Parameters.Add("@clave_materia", SqlDbType.Int).Value = clave_materia
        End With

        Try
            SqlConnection.Open()
            sqlda.Fill(dt)
            ' On a match the adapter is disposed early. The Finally still runs after Return, but
            ' it closes the connection only if it is still open.
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                SqlConnection.Close()
                If Not sqlda Is Nothing Then
                    sqlda.Dispose()
                    sqlda = Nothing
                End If
                Return True
            End If
        Catch ex As Exception
        Finally
            If SqlConnection.State = ConnectionState.Open Then SqlConnection.Close()
        End Try
        Return False
    End Function
End Class
