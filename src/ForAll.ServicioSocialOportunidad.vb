' Removes or updates a student's course enrollment through SQL Server stored procedures, and
' decides whether social service can be pre-enrolled and in which modality.
' Evaluar_Servicio_Social loads a multi-table result through
' RegresaDatos_Evaluar_Servicio_Social_BD, checks semester, average and regular condition, then
' passes tables 1 to 3 to Valida_Materias_PreInscritas, which applies the course-count and Taller
' VIII rules. Each rejection with a known cause appends an INSCRIPCIONXCONSEJO entry to the
' caller's ArrayList. Inicia_Calculo_Numero_Oportunidad turns kardex rows into an attempt number.
' Every database method opens the connection it is given and closes it before returning, so the
' connection must arrive closed; outcomes come back as Spanish messages through ByRef strings.
Imports System.Data.SqlClient

Partial Public Class ForAll

#Region "Atributos"

    ''' <summary>
    ''' Runs Elimina_inscripcion3 and reads the first cell of the first result row as a status code.
    ''' It returns True only when that code is 0, and then errore receives the caller's
    ''' mensaje_mostrar as the success text. Every other outcome returns False with errore set to a
    ''' Spanish message, except codes below -5, which leave errore exactly as the caller passed it.
    ''' </summary>
    Public Function Elimina_inscripcion_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal mensaje_mostrar As String, ByRef errore As String, ByVal elimino As String, ByVal plan As Short, ByVal carrera As String, ByVal generacion As Short, ByVal id_logtramite As LOGTRAMITE, ByVal idTipoProceso As PROCESO_CALENDARIO, ByVal sqlconexion As SqlClient.SqlConnection, ByVal id_logaplicacion As LOGAPLICACION, ByVal id_logproceso As LOGPROCESO) As Boolean
        Dim da As New SqlDataAdapter("Elimina_inscripcion3", sqlconexion)
        Dim dt As DataTable = Nothing
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.CommandTimeout = 20000
        ' clave_unica and clave_materia are strings bound to Int parameters; SqlClient converts
        ' them when Fill executes, so a non-numeric value fails there and ends in the Catch with
        ' the generic failure message.
        da.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        da.SelectCommand.Parameters("@clave_unica").Value = clave_unica
        da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        da.SelectCommand.Parameters.Add("@clave_ciclo_escolar", SqlDbType.Char, 9)
        da.SelectCommand.Parameters("@clave_ciclo_escolar").Value = cicloEscolar.Ciclo
        da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        da.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo
        da.SelectCommand.Parameters.Add("@elimino", SqlDbType.VarChar, 50)
        da.SelectCommand.Parameters("@elimino").Value = elimino
        da.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@plan").Value = plan
        da.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@carrera").Value = carrera
        da.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@generacion").Value = generacion
        ' @errror is added with its default Input direction and an empty value, so nothing the
        ' procedure might write to it reaches errore; the message comes only from the status code
        ' mapping below.
        da.SelectCommand.Parameters.Add("@errror", SqlDbType.VarChar, 200)
        da.SelectCommand.Parameters("@errror").Value = ""
        ' The enum arguments are stored directly as parameter values and travel as their integer
        ' values for the Int type.
        da.SelectCommand.Parameters.Add("@id_logaplicacion", SqlDbType.Int, 2)
        da.SelectCommand.Parameters("@id_logaplicacion").Value = id_logaplicacion
        da.SelectCommand.Parameters.Add("@id_logtramite", SqlDbType.Int, 2)
        da.SelectCommand.Parameters("@id_logtramite").Value = id_logtramite
        da.SelectCommand.Parameters.Add("@id_logproceso", SqlDbType.Int, 2)
        da.SelectCommand.Parameters("@id_logproceso").Value = id_logproceso
        da.SelectCommand.Parameters.Add("@id_logtipo_proceso", SqlDbType.Int, 2)
        ' PROCESO_CALENDARIO.NADA sends SQL NULL instead of the enum's number; any other process
        ' type is sent boxed as its value.
        da.SelectCommand.Parameters("@id_logtipo_proceso").Value = If(idTipoProceso <> PROCESO_CALENDARIO.NADA, CObj(idTipoProceso), DBNull.Value)

        Try
            ' Open is called here, so an already open connection makes Open throw and the Catch
            ' reports the generic failure. The connection is closed right after Fill, so the
            ' checks below work only on the in-memory table.
            sqlconexion.Open()
            dt = New DataTable
            da.Fill(dt)
            da.Dispose()
            sqlconexion.Close()
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' The cell is compared as an Object with late binding. Example: a procedure
                    ' result of -3 selects the Kardex-and-Parciales grades message and the method
                    ' returns False.
                    If dt.Rows(0).Item(0) = 0 Then
                        errore = mensaje_mostrar
                        If dt IsNot Nothing Then
                            dt.Dispose()
                            dt = Nothing
                        End If
                        Return True
                    Else
                        If dt.Rows(0).Item(0) = -1 Then
                            errore = "NO tienes registrada la Materia como Inscrita"
                        ElseIf dt.Rows(0).Item(0) = -2 Then
                            errore = "Ocurrió una excepción, favor de volver a intentarlo"
                        ElseIf dt.Rows(0).Item(0) = -3 Then
                            errore = "Existen Calificaciones en Kardex y Parciales, que impiden la baja de la inscripción.-3"
                        ElseIf dt.Rows(0).Item(0) = -4 Then
                            errore = "Existen Calificaciones en Parciales, que impiden la baja de la inscripción.-4"
                        ElseIf dt.Rows(0).Item(0) = -5 Then
                            errore = "Existen Calificaciones en Kardex, que impiden la baja de la inscripción.-5"
                        ElseIf dt.Rows(0).Item(0) > 0 Then
                            errore = "Ocurrió un error al intentar dar de baja la Materia, favor de intentarlo nuevamente"
                        End If
                    End If
                Else
                    errore = "NO se logró dar de baja la Materia, favor de intentarlo nuevamente"
                End If
            Else
                errore = "NO se logró dar de baja la Materia, favor de intentarlo nuevamente"
            End If
        Catch ex As Exception
            errore = "Ocurrió un error al realizar la baja de su inscripción, favor de volver a intentarlo"
        End Try
        ' This cleanup runs on every failing path, including after an exception, so the connection
        ' is not left open when False is returned.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        da.Dispose()
        If dt IsNot Nothing Then
            dt.Dispose()
            dt = Nothing
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs RegresaDatos_Evaluar_Servicio_Social2 and returns the whole DataSet only when its first
    ''' table has at least one row. The caller reads promedio and condicion from table 0 and passes
    ''' tables 1, 2 and 3 on as pre-enrolled courses, the Taller VIII row and the kardex flag. Any
    ''' other outcome returns Nothing.
    ''' </summary>
    Private Function RegresaDatos_Evaluar_Servicio_Social_BD(ByVal str_clave_local As String, ByVal str_carrera_local As String, ByVal str_plan_local As String, ByVal str_ciclo_inscripcion_local As String, ByVal str_periodo_inscripcion_local As String, ByVal generacion As Short, ByVal sqlconexion As SqlClient.SqlConnection, ByRef error_ As String) As DataSet
        Dim objDS_grupos As New DataSet
        Dim objDA_grupos As New SqlDataAdapter("RegresaDatos_Evaluar_Servicio_Social2", sqlconexion)
        objDA_grupos.SelectCommand.CommandTimeout = 20000
        objDA_grupos.SelectCommand.CommandType = CommandType.StoredProcedure

        objDA_grupos.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@clave_unica", SqlDbType.Int, 7))
        objDA_grupos.SelectCommand.Parameters("@clave_unica").Value = str_clave_local
        objDA_grupos.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@carrera", SqlDbType.Char, 3))
        objDA_grupos.SelectCommand.Parameters("@carrera").Value = str_carrera_local
        objDA_grupos.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@plan", SqlDbType.Int, 4))
        objDA_grupos.SelectCommand.Parameters("@plan").Value = str_plan_local
        objDA_grupos.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@ciclo", SqlDbType.Char, 9))
        objDA_grupos.SelectCommand.Parameters("@ciclo").Value = str_ciclo_inscripcion_local
        objDA_grupos.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@periodo", SqlDbType.Char, 2))
        objDA_grupos.SelectCommand.Parameters("@periodo").Value = str_periodo_inscripcion_local
        objDA_grupos.SelectCommand.Parameters.Add(New System.Data.SqlClient.SqlParameter("@generacion", SqlDbType.Int, 4))
        objDA_grupos.SelectCommand.Parameters("@generacion").Value = generacion
        Try
            sqlconexion.Open()
            objDA_grupos.Fill(objDS_grupos)
            ' An empty or missing first table leaves error_ untouched and falls through to Return
            ' Nothing, so the caller sees no error text in that case.
            If objDS_grupos IsNot Nothing AndAlso objDS_grupos.Tables.Count > 0 AndAlso objDS_grupos.Tables(0).Rows.Count > 0 Then
                sqlconexion.Close()
                If objDA_grupos IsNot Nothing Then
                    objDA_grupos.Dispose()
                    objDA_grupos = Nothing
                End If
                Return objDS_grupos
            End If
        Catch ex As Exception
            ' error_ carries the full exception text, a blank line and a Spanish message; any
            ' non-empty value makes Evaluar_Servicio_Social skip every check.
            error_ = ex.ToString() & vbNewLine & vbNewLine & "Ocurrió un error al validar al estatus."
        End Try
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "" when social service may be pre-enrolled, with tipo_modalidad_ss holding the
    ''' modality letter ("A", "B", "C" or "D"); otherwise returns a Spanish message and leaves the
    ''' letter as "X". Semester 8 requires regular condition and picks "B" or "A" by average;
    ''' semester 9 takes the letter from Valida_Materias_PreInscritas; every other semester gets "D"
    ''' without further checks.
    ''' </summary>
    Public Function Evaluar_Servicio_Social(ByVal str_clave_local As String, ByVal str_carrera_local As String, ByVal str_plan_local As String, _
                                            ByVal semestre_actual As Short, ByVal str_ciclo_inscripcion_local As String, ByVal str_periodo_inscripcion_local As String, _
                                            ByRef tipo_modalidad_ss As Char, ByVal generacion As Short, _
                                            ByRef lInscripcionxConsejoLocal As ArrayList, _
                                            ByVal claveMateria As String, ByVal SqlConnection As SqlClient.SqlConnection, ByVal list_mat_preinscritas As ArrayList) As String
        Dim resultado As String = ""
        ' The incremented value is what the semester tests below see, so a caller passing 7
        ' reaches the semester-8 rules. The parameter is ByVal, so the caller's variable is
        ' unchanged.
        semestre_actual = semestre_actual + 1
        tipo_modalidad_ss = "X"c

        '1'.- Revisar todo lo del kardex , curses activos , ciclos, grupos ,docente y todo !!!
        Dim ds_inicial As DataSet = RegresaDatos_Evaluar_Servicio_Social_BD(str_clave_local, str_carrera_local, str_plan_local, str_ciclo_inscripcion_local, str_periodo_inscripcion_local, generacion, SqlConnection, resultado)
        ' A non-empty resultado means the query raised an exception; control goes straight to the
        ' final message, and no INSCRIPCIONXCONSEJO entry is added.
        If resultado <> "" Then
        Else
            ' When ds_inicial is Nothing, the semester checks are skipped and control reaches the
            ' NO_SS_X_NO_TENER_MOD entry below.
            If ds_inicial IsNot Nothing Then
                '2'.- Validar el semestre actual ,
                If semestre_actual = 8 Then
                    '3'.- Validar Promedio >= 8 ,
                    If CDbl(ds_inicial.Tables(0).Rows(0).Item("promedio")) >= 8 Then
                        '4'.-Validar la condicion de Regular ,
                        If CChar(ds_inicial.Tables(0).Rows(0).Item("condicion")) = "R"c Then
                            '5'.- Validar Materias Semestre 8 , cumpla con la l'ogica ,
                            resultado = Valida_Materias_PreInscritas(ds_inicial.Tables(1), ds_inicial.Tables(2), ds_inicial.Tables(3), False, True, lInscripcionxConsejoLocal, claveMateria, list_mat_preinscritas)
                            ' With nivel_9 False, Valida_Materias_PreInscritas returns either ""
                            ' or a message longer than two characters, so one of these two
                            ' branches always returns. Example: promedio 8.0, condicion "R" and
                            ' accepted courses give "B"; promedio 7.9 with the same data falls to
                            ' the Else branch and gives "A".
                            If resultado <> "" AndAlso resultado.Length > 2 Then
                                Return resultado
                            ElseIf resultado = "" Then
                                tipo_modalidad_ss = "B"c
                                Return ""
                            End If
                        Else
                            ' A non-regular student gets NO_SS_X_NO_REGULAR recorded under
                            ' claveMateria before the message is returned.
                            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(claveMateria, 0, TIPOSCONDICION.NO_SS_X_NO_REGULAR, claveMateria, 0))
                            Return "Es necesario que sea Regular para poder Pre-Inscribir Servicio Social"
                        End If
                    Else
                        '4'.-Validar la condicion de Regular ,
                        If CChar(ds_inicial.Tables(0).Rows(0).Item("condicion")) = "R"c Then
                            '5'.- Validar Materias Semestre 8 , cumpla con la l'ogica ,
                            resultado = Valida_Materias_PreInscritas(ds_inicial.Tables(1), ds_inicial.Tables(2), ds_inicial.Tables(3), False, False, lInscripcionxConsejoLocal, claveMateria, list_mat_preinscritas)
                            If resultado <> "" AndAlso resultado.Length > 2 Then
                                Return resultado
                            ElseIf resultado = "" Then
                                tipo_modalidad_ss = "A"c
                                Return ""
                            End If
                        Else
                            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(claveMateria, 0, TIPOSCONDICION.NO_SS_X_NO_REGULAR, claveMateria, 0))
                            Return "Es necesario que sea Regular para poder Pre-Inscribir Servicio Social"
                        End If
                    End If
                ElseIf semestre_actual = 9 Then
                    '5'.- Validar Materias Semestre 9 , cumpla con la l'ogica , 
                    resultado = Valida_Materias_PreInscritas(ds_inicial.Tables(1), ds_inicial.Tables(2), ds_inicial.Tables(3), True, True, lInscripcionxConsejoLocal, claveMateria, list_mat_preinscritas)
                    ' In semester 9 neither the average nor the condition is checked;
                    ' Valida_Materias_PreInscritas returns "C" or "D" on success, and that single
                    ' letter becomes the modality.
                    If resultado <> "" AndAlso resultado.Length > 2 Then
                        Return resultado
                    ElseIf resultado.Length = 1 Then
                        tipo_modalidad_ss = CChar(resultado)
                        Return ""
                    End If
                Else
                    ' Any semester other than 8 or 9, after the increment, gets modality "D"
                    ' without reading the dataset's tables.
                    tipo_modalidad_ss = "D"c
                    Return ""
                End If
            End If
            ' Reached when ds_inicial is Nothing, that is, when the query returned no rows in its
            ' first table.
            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(claveMateria, 0, TIPOSCONDICION.NO_SS_X_NO_TENER_MOD, claveMateria, 0))
        End If
        Return "No fué posible determinar la modalidad del Servicio Social"
    End Function

    ''' <summary>
    ''' Applies the pre-enrollment rules and returns "" or a modality letter ("C" or "D") on
    ''' success, or a Spanish message on rejection. DT_PreInscritas holds the courses being
    ''' pre-enrolled, row 0 of DT_Taller8 gives the Taller VIII course key, and a first kardex cell
    ''' of 1 is the case the messages treat as Taller VIII approved. Rejections with a known cause
    ''' append an INSCRIPCIONXCONSEJO entry for clave_materia; missing or empty Taller8 and kardex
    ''' tables only return the generic error text.
    ''' </summary>
    Public Function Valida_Materias_PreInscritas(ByVal DT_PreInscritas As DataTable, ByVal DT_Taller8 As DataTable, ByVal DT_kardex As DataTable, ByVal nivel_9 As Boolean, ByVal promedio_8 As Boolean, ByRef lInscripcionxConsejoLocal As ArrayList, ByVal clave_materia As String, ByVal list_mat_preinscritas As ArrayList) As String
        Dim resultado As String = ""
        ' A missing pre-enrolled table is rejected only outside semester 9; the semester-9 branch
        ' reads DT_PreInscritas.Rows directly.
        If nivel_9 = False AndAlso DT_PreInscritas Is Nothing Then
            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.NO_SS_X_OTRAS_MATERIAS_ANTES, clave_materia, 0))
            Return "Debe PreInscribir otras materias antes de PreInscribir el servicio social"
        End If

        If nivel_9 = False Then
            '	Contar las materias seleccionadas
            '	Si son mas de 3 --- No mostrar el servicio social
            If DT_PreInscritas.Rows.Count > 3 Then
                lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.NO_SS_X_MAS_3_MATERIAS, clave_materia, 0))
                Return "No puedes PreInscribir mas de 3 Materias junto con servicio social"
            ElseIf DT_PreInscritas.Rows.Count = 3 Then
                If DT_Taller8 IsNot Nothing AndAlso DT_Taller8.Rows.Count > 0 Then
                    For index As Short = 0 To DT_PreInscritas.Rows.Count - 1
                        ' Only row 0 of DT_Taller8 is compared. The second operand does not depend
                        ' on index, so it is evaluated only while the loop runs; with zero
                        ' pre-enrolled rows the loop body never executes and the kardex flag alone
                        ' decides.
                        If DT_PreInscritas.Rows(index).Item("clave_materia") = DT_Taller8.Rows(0).Item("clave_Materia") OrElse Esta_Materia_PreInscrita_Revalidada(list_mat_preinscritas, DT_Taller8.Rows(0).Item("clave_Materia")) Then
                            Return ""
                        End If
                    Next
                    If DT_kardex IsNot Nothing AndAlso DT_kardex.Rows.Count > 0 Then
                        ' A kardex flag of 1 accepts the student even when Taller VIII is not
                        ' among the pre-enrolled courses.
                        If DT_kardex.Rows(0).Item(0) = 1 Then
                            Return ""
                        Else
                            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.NO_SS_X_SIN_PRE_TALLER_VIII, clave_materia, 0))
                            Return "En tu semestre actual, solo puedes PreInscribir servicio social, si preinscribes Taller VIII"
                        End If
                    Else
                        ' Missing or empty kardex or Taller VIII tables return the generic error
                        ' without recording an INSCRIPCIONXCONSEJO entry.
                        Return "Ocurrió un error al validar el Servicio Social"
                    End If
                Else
                    Return "Ocurrió un error al validar el Servicio Social"
                End If
            Else
                If DT_Taller8 IsNot Nothing AndAlso DT_Taller8.Rows.Count > 0 Then
                    For index As Short = 0 To DT_PreInscritas.Rows.Count - 1
                        If DT_PreInscritas.Rows(index).Item("clave_materia") = DT_Taller8.Rows(0).Item("clave_Materia") OrElse Esta_Materia_PreInscrita_Revalidada(list_mat_preinscritas, DT_Taller8.Rows(0).Item("clave_Materia")) Then
                            Return ""
                        End If
                    Next
                    If DT_kardex IsNot Nothing AndAlso DT_kardex.Rows.Count > 0 Then
                        If DT_kardex.Rows(0).Item(0) = 1 Then
                            Return ""
                        Else
                            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.NO_SS_X_SIN_PRE_TALLER_VIII, clave_materia, 0))
                            Return "En tu semestre actual, Solo puedes PreInscribir Servicio Social, si preinscribes Taller VIII"
                        End If
                    Else
                        Return "Ocurrió un error al validar el Servicio Social"
                    End If
                Else
                    Return "Ocurrió un error al validar el Servicio Social"
                End If
            End If
        Else
            ' In semester 9 with no other courses, only the kardex flag is checked: 1 gives
            ' modality "D", anything else is rejected with NO_SS_X_SIN_APR_TALLER_VIII.
            If DT_PreInscritas.Rows.Count = 0 Then
                '6'.-Si esta preinscribiendo 1 materia
                '	   Validar si no tiene aprobado el Taller VIII
                '	   Si no lo tiene aprobado No mostrar el servicio social
                '	   Si lo tiene aprobado no validar si lo tiene inscrito
                If DT_kardex IsNot Nothing AndAlso DT_kardex.Rows.Count > 0 Then
                    If DT_kardex.Rows(0).Item(0) = 1 Then
                        Return "D"
                    Else
                        lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.NO_SS_X_SIN_APR_TALLER_VIII, clave_materia, 0))
                        Return "Para Poder PreInscribir el Servicio Social, es necesario haber APROBADO el Taller VIII."
                    End If
                Else
                    Return "Ocurrió un error al validar el Servicio Social"
                End If
            ElseIf DT_PreInscritas.Rows.Count > 2 Then
                lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.NO_SS_X_CON_MAS_2_MATERIAS, clave_materia, 0))
                Return "Para poder PreInscribir el Servicio Social, solamente puedes PreInscribir 2 Materias más."
            Else
                '1'.-Si esta preinscribiendo 2 materias ó tiene solo 1 materia inscrita
                '	   Validar si No tiene aprobado el Taller VIII
                '	   Validar si no lo tiene inscrito
                '	   Si lo tiene inscrito No mostrar el servicio social
                If DT_Taller8 IsNot Nothing AndAlso DT_Taller8.Rows.Count > 0 Then
                    ' Here the test is reversed from the lower semesters: finding Taller VIII
                    ' among the pre-enrolled courses, or in list_mat_preinscritas, rejects the
                    ' request.
                    For index As Short = 0 To DT_PreInscritas.Rows.Count - 1
                        If DT_PreInscritas.Rows(index).Item("clave_materia") = DT_Taller8.Rows(0).Item("clave_Materia") OrElse Esta_Materia_PreInscrita_Revalidada(list_mat_preinscritas, DT_Taller8.Rows(0).Item("clave_Materia")) Then
                            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.NO_SS_X_SIN_APR_TALLER_VIII, clave_materia, 0))
                            Return "En tu semestre actual, solo puedes PreInscribir el Servicio Social, teniendo APROBADO el Taller VIII."
                        End If
                    Next
                    If DT_kardex IsNot Nothing AndAlso DT_kardex.Rows.Count > 0 Then
                        If DT_kardex.Rows(0).Item(0) = 1 Then
                            Return "C"
                        Else
                            ' This rejection records 18 and TIPOSCONDICION.NO_APLICA, unlike the
                            ' other rejections, which record 0 and a specific condition.
                            lInscripcionxConsejoLocal.Add(New INSCRIPCIONXCONSEJO(clave_materia, 18, TIPOSCONDICION.NO_APLICA, clave_materia, 0))
                            Return "En tu semestre actual, para poder PreInscribir el Servicio Social, es necesario haber APROBADO el Taller VIII."
                        End If
                    Else
                        Return "Ocurrió un error al validar el Servicio Social"
                    End If
                Else
                    Return "Ocurrió un error al validar el Servicio Social"
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Linear search for clave_materia in the ClaveMateriaPlan of each list item; a Nothing or
    ''' empty list returns False.
    ''' </summary>
    Private Function Esta_Materia_PreInscrita_Revalidada(ByVal list_mat_preinscritas As ArrayList, ByVal clave_materia As String) As Boolean
        If list_mat_preinscritas IsNot Nothing AndAlso list_mat_preinscritas.Count > 0 Then
            For index_pre As Short = 0 To list_mat_preinscritas.Count - 1
                ' CType throws InvalidCastException if an item is not a MAT_PRE_INSCRITAA. Items
                ' whose ClaveMateriaPlan is Nothing are skipped before the comparison.
                If CType(list_mat_preinscritas.Item(index_pre), MAT_PRE_INSCRITAA).ClaveMateriaPlan IsNot Nothing AndAlso CType(list_mat_preinscritas.Item(index_pre), MAT_PRE_INSCRITAA).ClaveMateriaPlan = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns -2 when Consulta_Datos_Numero_Oportunidad_BD reports an error through its ByRef
    ''' flag, the value from Calcula_Numero_Oportunidad when a first table exists, and 1 otherwise.
    ''' </summary>
    Public Function Inicia_Calculo_Numero_Oportunidad(ByVal clave_unica As String, ByVal clave_materia As String, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short, ByVal sqlconexion As SqlClient.SqlConnection) As Short
        Dim op_kard As Short = 0
        Dim oportunidad_regu As Short = 0
        Dim error_consul_kard As Boolean = False
        Dim ds_kardex As DataSet = Consulta_Datos_Numero_Oportunidad_BD(clave_unica, clave_materia, error_consul_kard, carrera, plan, generacion, sqlconexion)
        If error_consul_kard = False Then
            If ds_kardex IsNot Nothing AndAlso ds_kardex.Tables.Count > 0 AndAlso ds_kardex.Tables.Item(0) IsNot Nothing Then
                ' op_kard and oportunidad_regu are filled by Calcula_Numero_Oportunidad but
                ' discarded here; only the returned number reaches the caller.
                Return Calcula_Numero_Oportunidad(ds_kardex.Tables.Item(0), clave_materia, op_kard, oportunidad_regu)
            End If
        Else
            Return -2
        End If
        ' A result without tables gives 1, the same value as a kardex with no extraordinary-type
        ' rows.
        Return 1
    End Function

    ''' <summary>
    ''' Counts extraordinary-type rows in table order, skipping NIVELACION and ACREDITACION rows
    ''' that share ciclo and periodo with the last counted row, then maps the count: 0 to 1, 1 to 2,
    ''' and 2 or more to -1. Example: an EXTRA row in ciclo A periodo 1, then a NIVELACION row in
    ''' the same ciclo and periodo, counts once and returns 2. op_kard ends as the
    ''' numero_oportunidad of the last counted row.
    ''' </summary>
    Private Function Calcula_Numero_Oportunidad(ByVal dt_kardex As DataTable, ByRef clave_materia As String, ByRef op_kard As Short, ByRef oportunidad_regu As Short) As Short
        Dim entro_extraordinario As Short = 0
        Dim ciclo_extra As String = ""
        Dim periodo_extra As String = ""
        op_kard = 0
        oportunidad_regu = 0
        For index As Short = 0 To dt_kardex.Rows.Count - 1
            Select Case CShort(dt_kardex.Rows(index).Item("clave_tipo_examen"))
                Case TIPOEXAMEN.EXTRA
                    Regresa_Datos_Para_Numero_Oportunidad(dt_kardex.Rows(index), ciclo_extra, periodo_extra, op_kard, entro_extraordinario)
                Case TIPOEXAMEN.NIVELACION
                    ' The comparison is only with the most recently counted row, so the same ciclo
                    ' and periodo appearing again after a different one is counted again.
                    If ciclo_extra = "" AndAlso periodo_extra = "" Then
                        Regresa_Datos_Para_Numero_Oportunidad(dt_kardex.Rows(index), ciclo_extra, periodo_extra, op_kard, entro_extraordinario)
                    Else
                        If ciclo_extra = dt_kardex.Rows(index).Item("clave_ciclo_escolar") AndAlso periodo_extra = dt_kardex.Rows(index).Item("periodo") Then
                        Else
                            Regresa_Datos_Para_Numero_Oportunidad(dt_kardex.Rows(index), ciclo_extra, periodo_extra, op_kard, entro_extraordinario)
                        End If
                    End If
                Case TIPOEXAMEN.ACREDITACION
                    If ciclo_extra = "" AndAlso periodo_extra = "" Then
                        Regresa_Datos_Para_Numero_Oportunidad(dt_kardex.Rows(index), ciclo_extra, periodo_extra, op_kard, entro_extraordinario)
                    Else
                        If ciclo_extra = dt_kardex.Rows(index).Item("clave_ciclo_escolar") AndAlso periodo_extra = dt_kardex.Rows(index).Item("periodo") Then
                        Else
                            Regresa_Datos_Para_Numero_Oportunidad(dt_kardex.Rows(index), ciclo_extra, periodo_extra, op_kard, entro_extraordinario)
                        End If
                    End If
                Case TIPOEXAMEN.ORDINARIO
                    ' ORDINARIO rows only raise oportunidad_regu and do not affect the returned
                    ' number.
                    oportunidad_regu += 1
            End Select
        Next
        ' The counter never goes below 0, so these three branches cover every value.
        If entro_extraordinario = 0 Then
            entro_extraordinario = 1
        ElseIf entro_extraordinario = 1 Then
            entro_extraordinario += 1
        ElseIf entro_extraordinario >= 2 Then
            entro_extraordinario = -1
        End If
        Return entro_extraordinario
    End Function

    ''' <summary>
    ''' Copies the row's ciclo, periodo and numero_oportunidad into the caller's ByRef variables and
    ''' adds one to the extraordinary counter, so the next row is compared against this one.
    ''' </summary>
    Private Sub Regresa_Datos_Para_Numero_Oportunidad(ByVal dt_row As DataRow, ByRef ciclo As String, ByRef periodo As String, ByRef op_kard As Short, ByRef entro_extraordinario As Short)
        ciclo = dt_row.Item("clave_ciclo_escolar")
        periodo = dt_row.Item("periodo")
        op_kard = dt_row.Item("numero_oportunidad")
        entro_extraordinario += 1
    End Sub

    ''' <summary>
    ''' Runs Actualiza_inscripcion2 to change the enrollment state, group and attempt number of one
    ''' course, and returns True only when the first result cell is 1. Codes -1, -2, -3 and 0 map to
    ''' Spanish messages in errore; any other code leaves errore as the caller passed it.
    ''' </summary>
    Public Function Actualiza_inscripcion_BD(ByVal clave_unica As String, ByVal clave_materia As String, ByVal cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, ByVal clave_carrera As String, ByVal sqlconexion As SqlClient.SqlConnection, ByVal edo_inscripcion As Short, ByVal grupo As String, ByVal oportunidad As Short, ByRef errore As String, ByVal plan As Short, ByVal generacion As Short) As Boolean
        Dim da As New SqlDataAdapter("Actualiza_inscripcion2", sqlconexion)
        Dim dt As DataTable = Nothing
        ' CommandTimeout is in seconds.
        da.SelectCommand.CommandTimeout = 200000
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
        da.SelectCommand.Parameters("@clave_unica").Value = clave_unica
        da.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        da.SelectCommand.Parameters("@clave_materia").Value = clave_materia
        da.SelectCommand.Parameters.Add("@clave_ciclo_escolar", SqlDbType.Char, 9)
        da.SelectCommand.Parameters("@clave_ciclo_escolar").Value = cicloEscolar.Ciclo
        da.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
        da.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo
        da.SelectCommand.Parameters.Add("@edo_inscripcion", SqlDbType.Int, 2)
        da.SelectCommand.Parameters("@edo_inscripcion").Value = edo_inscripcion
        da.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@clave_grupo").Value = grupo
        da.SelectCommand.Parameters.Add("@oportunidad", SqlDbType.Int, 1)
        da.SelectCommand.Parameters("@oportunidad").Value = oportunidad
        da.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        da.SelectCommand.Parameters("@carrera").Value = clave_carrera
        da.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@plan").Value = plan
        da.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
        da.SelectCommand.Parameters("@generacion").Value = generacion

        Try
            sqlconexion.Open()
            dt = New DataTable
            da.Fill(dt)
            da.Dispose()
            sqlconexion.Close()
            If dt IsNot Nothing Then
                If dt.Rows.Count > 0 Then
                    ' Success here is status 1, while Elimina_inscripcion_BD treats 0 as success;
                    ' 0 from this procedure selects the update-failure message.
                    If dt.Rows(0).Item(0) = 1 Then
                        errore = "La Materia fué actualizada de su Inscripción"
                        If dt IsNot Nothing Then
                            dt.Dispose()
                            dt = Nothing
                        End If
                        Return True
                    Else
                        If dt.Rows(0).Item(0) = -1 Then
                            errore = "NO tienes registrada la Materia como Inscrita"
                        ElseIf dt.Rows(0).Item(0) = -2 Then
                            errore = "Ocurrió una excepción, favor de volver a intentarlo"
                        ElseIf dt.Rows(0).Item(0) = -3 Then
                            errore = "Materia Saturada..."
                        ElseIf dt.Rows(0).Item(0) = 0 Then
                            errore = "Ocurrió un error al intentar actualizar el estado de la Materia, favor de intentarlo nuevamente"
                        End If
                    End If
                Else
                    errore = "NO se logró actualuizar la Materia, favor de intentarlo nuevamente"
                End If
            Else
                errore = "NO se logró actualizar la Materia, favor de intentarlo nuevamente"
            End If
        Catch ex As Exception
            errore = "Ocurrió un error al realizar la actulización de su inscripción, favor de volver a intentarlo"
        End Try
        ' This cleanup runs on every failing path, including after an exception, so the connection
        ' is closed before False is returned.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        da.Dispose()
        If dt IsNot Nothing Then
            dt.Dispose()
            dt = Nothing
        End If
        Return False
    End Function

#End Region

End Class
