' Gathers enrolment helpers that call stored procedures and SQL for authorization requests,
' enrolment, payment, kardex, elective options, annual subjects and the process calendar, and
' turns their results into flags, messages, tables or lists. Some methods open and close the
' SqlConnection the caller passes in, while others build a private connection from its connection
' string, so a caller cannot count on its connection still being open afterwards.
' ExisteMateriaPendienteSolicitudAutorizacion reads through
' Consulta_Datos_AutorizacionAlumnos_BD2, and ValidaRequisitosOpcion combines
' Consulta_Materias_Requisito_BD, Retorna_Opciones_Electivas_X_Clave_Unica_BD and a kardex check.
' Several readers treat a negative sentinel such as -1 in the first cell as no data and return
' Nothing.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.CompilerServices
Imports System.IO.StreamWriter
Imports System.Collections.Generic
Imports System.Collections
Imports System.Data
Imports System.Drawing
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports InformacionDUI.ClassDUI

Partial Public Class ForAll

    ''' <summary>
    ''' Returns True, with a message in errore, when an authorization request that touches either
    ''' subject is still unauthorized or still unapplied, or when the lookup failed; otherwise it
    ''' returns False. The declared type is Object, but only Boolean values come back. Example: a
    ''' row whose clave_materia_solicitud equals clave_materia_preinscrita and whose
    ''' fecha_autorizacion is DBNull gives True with the AUTORIZAR message.
    ''' </summary>
    Public Function ExisteMateriaPendienteSolicitudAutorizacion(clave_unica As String, carrera As String, generacion As Short, plan As Short, ciclo As String, periodo As String, sqlconection As SqlConnection, clave_materia_preinscrita As String, clave_materia_inscribir_preinscribir As String, ByRef errore As String, paraCorreo As Boolean, tipo_prueba As TIPO_MAPA) As Object
        Dim mensajeError As String = ""
        ' Nothing here can mean no rows, a sentinel, or an exception, and only the exception
        ' leaves mensajeError non-empty, which the end of the method turns into True.
        Dim dsAutorizaciones As DataSet = Consulta_Datos_AutorizacionAlumnos_BD2(clave_unica, carrera, generacion, plan, ciclo, periodo, sqlconection, mensajeError, paraCorreo)
        If dsAutorizaciones IsNot Nothing Then
            If dsAutorizaciones.Tables(0) IsNot Nothing AndAlso dsAutorizaciones.Tables(0).Rows.Count > 0 Then
                For i As Short = 0 To CShort(dsAutorizaciones.Tables(0).Rows.Count - 1)
                    ' A row matches when either its plan key or its request key equals either
                    ' subject passed in, so the check works from the pre-enrolled subject and from
                    ' the subject being enrolled; the Object values are compared late-bound.
                    If dsAutorizaciones.Tables(0).Rows(i)("clave_materia_plan") = clave_materia_preinscrita OrElse
                        dsAutorizaciones.Tables(0).Rows(i)("clave_materia_solicitud") = clave_materia_preinscrita OrElse
                        dsAutorizaciones.Tables(0).Rows(i)("clave_materia_plan") = clave_materia_inscribir_preinscribir OrElse
                        dsAutorizaciones.Tables(0).Rows(i)("clave_materia_solicitud") = clave_materia_inscribir_preinscribir Then
                        ' Authorization is tested before application, so a row with both dates
                        ' missing reports AUTORIZAR, and the first pending matching row ends the
                        ' search.
                        If dsAutorizaciones.Tables(0).Rows(i)("fecha_autorizacion") Is Nothing OrElse dsAutorizaciones.Tables(0).Rows(i)("fecha_autorizacion") Is DBNull.Value Then
                            errore = "Existe un SOLICITUD DE AUTORIZACIÓN, pendiente de AUTORIZAR" & vbCrLf & vbCrLf & "Es necesario 'autorizarla' para realizar la operación deseada."
                            Return True
                        End If
                        ' Reached only for an authorized row; a row with both dates filled lets
                        ' the loop go on to the next row.
                        If dsAutorizaciones.Tables(0).Rows(i)("fecha_aplicacion") Is Nothing OrElse dsAutorizaciones.Tables(0).Rows(i)("fecha_aplicacion") Is DBNull.Value Then
                            errore = "Existe un SOLICITUD DE AUTORIZACIÓN, pendiente de APLICAR" & vbCrLf & vbCrLf & "Es necesario 'aplicarla' para realizar la operación deseada."
                            Return True
                        End If
                    End If
                Next
            End If
        End If
        ' No pending request was found, but an error text from the lookup is still passed out and
        ' yields True, so a failed query blocks the operation rather than letting it through.
        If mensajeError <> "" Then
            errore = mensajeError
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Picks one of two stored procedures by paraCorreo and binds the same six parameters to both.
    ''' The DataSet is returned only when the first cell of the first table is neither -1 nor -2;
    ''' those sentinels, no tables, or an exception all give Nothing, and only the exception fills
    ''' msgError.
    ''' </summary>
    Public Function Consulta_Datos_AutorizacionAlumnos_BD2(claveUnica As String, claveCarrera As String, generacion As Short, clavePlanEstudios As Short, ciclo As String, periodo As String, sqlconexion As SqlConnection, ByRef msgError As String, paraCorreo As Boolean) As DataSet
        Dim dsAutorizaciones As New DataSet
        Dim adaptador As SqlDataAdapter
        If Not paraCorreo Then
            adaptador = New SqlDataAdapter("Consulta_Datos_AutorizacionAlumnos", sqlconexion)
        Else
            adaptador = New SqlDataAdapter("Consulta_Datos_AutorizacionAlumnos_Correo", sqlconexion)
        End If
        ' CommandTimeout is in seconds, so 20000 allows more than five hours before the command is
        ' cancelled.
        adaptador.SelectCommand.CommandTimeout = 20000
        adaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        ' claveUnica is a string bound to an Int parameter; ADO.NET converts it when the command
        ' runs, so text that is not numeric fails inside Fill and ends in the Catch.
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        adaptador.SelectCommand.Parameters("@clave_unica").Value = claveUnica
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_carrera", SqlDbType.Char, 3))
        adaptador.SelectCommand.Parameters("@clave_carrera").Value = claveCarrera
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        adaptador.SelectCommand.Parameters("@generacion").Value = generacion
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_plan_estudios", SqlDbType.Int, 4))
        adaptador.SelectCommand.Parameters("@clave_plan_estudios").Value = clavePlanEstudios
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_ciclo_escolar", SqlDbType.Char, 9))
        adaptador.SelectCommand.Parameters("@clave_ciclo_escolar").Value = ciclo
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        adaptador.SelectCommand.Parameters("@periodo").Value = periodo
        Try
            ' Opening explicitly keeps the connection open through Fill, because Fill leaves an
            ' already open connection open; it is closed right after, and the cleanup below closes
            ' it if an exception skipped that.
            sqlconexion.Open()
            adaptador.Fill(dsAutorizaciones)
            ' Disposing and clearing the adapter here keeps the shared cleanup after the Try from
            ' disposing it a second time.
            If adaptador IsNot Nothing Then
                adaptador.Dispose()
                adaptador = Nothing
            End If
            sqlconexion.Close()
            If dsAutorizaciones IsNot Nothing AndAlso dsAutorizaciones.Tables.Count > 0 Then
                ' The first cell is compared late-bound with the two sentinels; any other value
                ' means the procedure returned real rows.
                If Not (dsAutorizaciones.Tables(0).Rows(0)(0) = -1 OrElse dsAutorizaciones.Tables(0).Rows(0)(0) = -2) Then
                    Return dsAutorizaciones
                End If
            End If
        Catch ex As Exception
            msgError = ex.ToString()
        End Try
        If adaptador IsNot Nothing Then
            adaptador.Dispose()
            adaptador = Nothing
        End If
        ' Common exit for every path that does not return data, including an exception raised
        ' while the connection was open.
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the start date (esInicial) or end date for the cycle. Only "S1" counts as the first
    ''' half, and any other period uses AnioFin. For S1 the start is day 16 month 08 of AnioInicio
    ''' and the end is day 15 month 02 of AnioFin. Otherwise the start is day 16 month 02 of
    ''' AnioFin and the end is day 15 month 08 of AnioFin.
    ''' </summary>
    Public Function CalcularVigenciasIngles(esInicial As Boolean, cicloEscolarInscripcion As Calcular_Ciclo_Periodo.CicloEscolar) As DateTime
        Dim anio As String = ""
        Dim mes As String = ""
        Dim dia As String = ""
        Dim esPrimerSemestre As Boolean = cicloEscolarInscripcion.Periodo = "S1"
        anio = CStr(If(esPrimerSemestre AndAlso esInicial, cicloEscolarInscripcion.AnioInicio, cicloEscolarInscripcion.AnioFin))
        If esInicial Then
            mes = If(esPrimerSemestre, "08", "02")
        Else
            mes = If(esPrimerSemestre, "02", "08")
        End If
        dia = If(esInicial, "16", "15")
        ' The date is built from strings and turned back with CInt, so only the year can vary, and
        ' a year that does not parse as an integer raises an exception here.
        Return New DateTime(CInt(anio), CInt(mes), CInt(dia))
    End Function

    ''' <summary>
    ''' Drops from DT each row whose subject key Valida_Clave_Ingles accepts against DT_Ingles, then
    ''' puts one row per schedule entry of the first group in listaGrupos at the front of
    ''' DS.Tables(0). When DT is Nothing, DS is replaced by a new DataSet holding a fresh
    ''' fourteen-column table. Otherwise DS.Tables(0) is expected to be DT itself, since the first
    ''' row is made by DT.NewRow() but inserted into DS.Tables(0).
    ''' </summary>
    Public Sub AgregaRenglonDatatable(DT As DataTable, ByRef DS As DataSet, cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, listaGrupos As List(Of InformacionDUI.ClassDUI.GRUPOSINGLES), DT_Ingles As DataTable, list_materias As ArrayList)
        Dim tablaNueva As New DataTable
        Dim renglon As DataRow
        If DT IsNot Nothing Then
            renglon = DT.NewRow()
        Else
            ' Columns added without a type are String, so on this path values such as rpe_profesor
            ' 0 and clave_materia_estatus 1 are stored as text.
            tablaNueva.Columns.Add("clave_materia")
            tablaNueva.Columns.Add("clave_grupo")
            tablaNueva.Columns.Add("materias")
            tablaNueva.Columns.Add("nombre")
            tablaNueva.Columns.Add("rpe_profesor")
            tablaNueva.Columns.Add("clave_salon")
            tablaNueva.Columns.Add("dias")
            tablaNueva.Columns.Add("hora_inicio")
            tablaNueva.Columns.Add("hora_final")
            tablaNueva.Columns.Add("clave_materia_estatus")
            tablaNueva.Columns.Add("profesor")
            tablaNueva.Columns.Add("clave_ciclo_escolar")
            tablaNueva.Columns.Add("periodo")
            tablaNueva.Columns.Add("id_idioma_materia")
            renglon = tablaNueva.NewRow()
            DS = New DataSet
            DS.Tables.Add(tablaNueva)
        End If
        Dim fila As Short = 0
        ' Removal happens in place: fila advances only when the row is kept, because RemoveAt
        ' shifts the later rows down into the current index.
        While DT IsNot Nothing AndAlso fila < DT.Rows.Count
            If Valida_Clave_Ingles(CStr(DT.Rows(fila)("clave_materia")), DT_Ingles) Then
                DT.Rows.RemoveAt(fila)
            Else
                fila = CShort(fila + 1)
            End If
        End While
        ' Only the first group is used, so listaGrupos must hold at least one group.
        Dim grupoIngles As InformacionDUI.ClassDUI.GRUPOSINGLES = listaGrupos(0)
        ' Each schedule entry gets its own row, inserted in order ahead of the rows kept above.
        ' With an empty schedule list one row is inserted with every column null.
        For i As Short = 0 To CShort(grupoIngles.lista_DIASXHORAINGLES.Count - 1)
            ' The first pass reuses the row made above; each later pass makes a new row from
            ' DS.Tables(0).
            If i > 0 Then renglon = DS.Tables(0).NewRow()
            renglon("clave_grupo") = grupoIngles.grupo
            renglon("clave_materia") = Regresa_CLave_Materia(list_materias, grupoIngles.materia)
            renglon("materias") = grupoIngles.materia
            renglon("rpe_profesor") = 0
            renglon("clave_salon") = "no asignado"
            ' Times are stored with the colon turned into a dot, so 07:30 becomes 07.30.
            renglon("hora_inicio") = CType(grupoIngles.lista_DIASXHORAINGLES(i), InformacionDUI.ClassDUI.DIASXHORAINGLES).horai.Replace(":", ".")
            ' Column lookup by name falls back to a case-insensitive match, so Hora_final reaches
            ' the hora_final column.
            renglon("Hora_final") = CType(grupoIngles.lista_DIASXHORAINGLES(i), InformacionDUI.ClassDUI.DIASXHORAINGLES).horaf.Replace(":", ".")
            renglon("dias") = CType(grupoIngles.lista_DIASXHORAINGLES(i), InformacionDUI.ClassDUI.DIASXHORAINGLES).dias
            renglon("clave_materia_estatus") = 1
            renglon("profesor") = "DESCONOCIDO TEMPORAL"
            renglon("clave_ciclo_escolar") = cicloEscolar.Ciclo
            renglon("periodo") = cicloEscolar.Periodo
            renglon("id_idioma_materia") = 1
            renglon("nombre") = "español"
            DS.Tables(0).Rows.InsertAt(renglon, i)
        Next
        If grupoIngles.lista_DIASXHORAINGLES.Count = 0 Then DS.Tables(0).Rows.InsertAt(renglon, 0)
    End Sub

    ''' <summary>
    ''' Builds a DataTable.Select filter such as estatus  in( 1,2 ) from the text given; estatus is
    ''' inserted as it stands, so string values must carry their own quotes.
    ''' </summary>
    Public Function Filtrar_DataTable_SolicitudAutorizaciones(DT As DataTable, estatus As String) As DataRow()
        Dim filtro As String = "estatus  in( " & estatus & " )"
        Return DT.Select(filtro)
    End Function

    ''' <summary>
    ''' Returns an empty string only when the first table's first cell is true and one of the first
    ''' two cells of the second table's first row is a non-null true; every other outcome, including
    ''' an exception or missing table, gives the pending-payment message. Errors are swallowed, so a
    ''' failed query reads the same as an unpaid enrolment.
    ''' </summary>
    Public Function Consulta_Pago_inscripcion_BD(claveUnica As String, ciclo As String, periodo As String, sqlconection As SqlConnection) As String
        Dim dsPago As New DataSet
        Dim adaptador As New SqlDataAdapter("Consulta_Pago_inscripcion", sqlconection)
        adaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        adaptador.SelectCommand.Parameters("@clave_unica").Value = claveUnica
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@ciclo", SqlDbType.Char, 9))
        adaptador.SelectCommand.Parameters("@ciclo").Value = ciclo
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        adaptador.SelectCommand.Parameters("@periodo").Value = periodo
        Try
            sqlconection.Open()
            adaptador.Fill(dsPago)
            ' The adapter and connection are released inside this branch only; the cleanup after
            ' the Try covers every other path.
            If dsPago IsNot Nothing AndAlso dsPago.Tables.Count > 0 Then
                If adaptador IsNot Nothing Then
                    adaptador.Dispose()
                    adaptador = Nothing
                End If
                sqlconection.Close()
                ' CBool on a DBNull first cell throws, and the empty Catch turns that into the
                ' pending-payment message.
                If CBool(dsPago.Tables(0).Rows(0)(0)) Then
                    ' Each flag is tested on its own and a DBNull is skipped, so one true flag is
                    ' enough to return an empty string.
                    If dsPago.Tables(1).Rows(0)(0) IsNot DBNull.Value Then
                        If CBool(dsPago.Tables(1).Rows(0)(0)) Then Return ""
                    End If
                    If dsPago.Tables(1).Rows(0)(1) IsNot DBNull.Value Then
                        If CBool(dsPago.Tables(1).Rows(0)(1)) Then Return ""
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        If sqlconection.State = ConnectionState.Open Then sqlconection.Close()
        If dsPago IsNot Nothing Then
            dsPago.Dispose()
            dsPago = Nothing
        End If
        If adaptador IsNot Nothing Then
            adaptador.Dispose()
            adaptador = Nothing
        End If
        Return "Tienes Pendiente tu Pago de Inscripción..."
    End Function

    ''' <summary>
    ''' Fills one DataTable from the enrolment procedure with the same six keys as the authorization
    ''' query. A first cell of -1 sets msgError to a no-data message and returns Nothing; zero rows
    ''' return Nothing with no message; an exception returns Nothing with its text in msgError.
    ''' </summary>
    Public Function Consulta_Inscripcion_BD(claveUnica As String, claveCarrera As String, generacion As Short, clavePlanEstudios As Short, ciclo As String, periodo As String, sqlconexion As SqlConnection, ByRef msgError As String) As DataTable
        Dim dtInscripcion As New DataTable
        Dim adaptador As New SqlDataAdapter("Consulta_Inscripcion", sqlconexion)
        adaptador.SelectCommand.CommandTimeout = 20000
        adaptador.SelectCommand.CommandType = CommandType.StoredProcedure
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Int, 7))
        adaptador.SelectCommand.Parameters("@clave_unica").Value = claveUnica
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_carrera", SqlDbType.Char, 3))
        adaptador.SelectCommand.Parameters("@clave_carrera").Value = claveCarrera
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Int, 4))
        adaptador.SelectCommand.Parameters("@generacion").Value = generacion
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_plan_estudios", SqlDbType.Int, 4))
        adaptador.SelectCommand.Parameters("@clave_plan_estudios").Value = clavePlanEstudios
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@clave_ciclo_escolar", SqlDbType.Char, 9))
        adaptador.SelectCommand.Parameters("@clave_ciclo_escolar").Value = ciclo
        adaptador.SelectCommand.Parameters.Add(New SqlParameter("@periodo", SqlDbType.Char, 2))
        adaptador.SelectCommand.Parameters("@periodo").Value = periodo
        Try
            sqlconexion.Open()
            adaptador.Fill(dtInscripcion)
            If adaptador IsNot Nothing Then
                adaptador.Dispose()
                adaptador = Nothing
            End If
            sqlconexion.Close()
            If dtInscripcion IsNot Nothing AndAlso dtInscripcion.Rows.Count > 0 Then
                ' Only -1 counts as a sentinel here, unlike the -1 and -2 pair checked for
                ' authorizations.
                If dtInscripcion.Rows(0)(0) = -1 Then
                    msgError = "No hay datos..."
                Else
                    Return dtInscripcion
                End If
            End If
        Catch ex As Exception
            msgError = ex.ToString()
        End Try
        If adaptador IsNot Nothing Then
            adaptador.Dispose()
            adaptador = Nothing
        End If
        If sqlconexion.State = ConnectionState.Open Then sqlconexion.Close()
        Return Nothing
    End Function

    ''' <summary>
    ''' Walks the rows in order and, at the first row whose clave_materia equals the key, parses its
    ''' clave_tipo text as an integer and casts it to TIPOS_MATERIAS. A Nothing or empty table, or a
    ''' key with no match, gives OBLIGATORIA.
    ''' </summary>
    Private Function RegresaClaveTipoMateria(DT_ClavesxTiposMaterias As DataTable, clave_materia As String) As TIPOS_MATERIAS
        If DT_ClavesxTiposMaterias IsNot Nothing AndAlso DT_ClavesxTiposMaterias.Rows.Count > 0 Then
            For i As Short = 0 To CShort(DT_ClavesxTiposMaterias.Rows.Count - 1)
                If CStr(DT_ClavesxTiposMaterias.Rows(i)("clave_materia")) = clave_materia Then
                    Return CType(CInt(CStr(DT_ClavesxTiposMaterias.Rows(i)("clave_tipo"))), TIPOS_MATERIAS)
                End If
            Next
        End If
        Return TIPOS_MATERIAS.OBLIGATORIA
    End Function

    ''' <summary>
    ''' Runs Ordena_Sobrecupo_AutorizacionAlumnos for one subject, group, cycle and period and
    ''' returns its DataSet. Fill opens a closed connection itself and closes it again, and the
    ''' explicit Close afterwards leaves the caller's connection closed on success.
    ''' </summary>
    Public Function Ordena_Sobrecupo_AutorizacionAlumnos_DB(clave_materia As String, grupo As String, ciclo As String, periodo As String, sqlconexion As SqlConnection, ByRef errror As String) As Object
        Try
            Dim adaptador As New SqlDataAdapter("Ordena_Sobrecupo_AutorizacionAlumnos", sqlconexion)
            Dim dsSobrecupo As New DataSet
            adaptador.SelectCommand.CommandType = CommandType.StoredProcedure
            ' clave_materia is a string bound to an Int parameter; it is converted when Fill runs,
            ' inside the Try, so a bad value ends as the error message.
            adaptador.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
            adaptador.SelectCommand.Parameters("@clave_materia").Value = clave_materia
            adaptador.SelectCommand.Parameters.Add("@grupo", SqlDbType.Char, 3)
            adaptador.SelectCommand.Parameters("@grupo").Value = grupo
            adaptador.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            adaptador.SelectCommand.Parameters("@ciclo").Value = ciclo
            adaptador.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            adaptador.SelectCommand.Parameters("@periodo").Value = periodo
            adaptador.Fill(dsSobrecupo)
            adaptador.Dispose()
            sqlconexion.Close()
            If dsSobrecupo IsNot Nothing And dsSobrecupo.Tables.Count > 0 Then
                ' Only a first cell above -1 counts as data. An exception also gives Nothing, and
                ' sets errror.
                If dsSobrecupo.Tables(0).Rows(0)(0) > -1 Then
                    Return dsSobrecupo
                End If
                Return Nothing
            End If
            Return Nothing
        Catch ex As Exception
            errror = "Ocurrió un error al ordenar el sobrecupo."
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks each requirement row listed for clave_opcion: a requirement passes when it appears as
    ''' a clave_opcion among the student's elective options, or else when the kardex shows it
    ''' approved. The first failing requirement returns a message worded for enrolment or for
    ''' pre-enrolment by sonInscripciones; if all pass the result is an empty string. With no
    ''' requirement rows, the options lookup's error text is returned, or an empty string when there
    ''' was none.
    ''' </summary>
    Public Function ValidaRequisitosOpcion(clave_opcion As String, clave_unica As String, carrera As String, plan As String, generacion As String, cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, sonInscripciones As Boolean, sqlconexion As SqlConnection) As Object
        Dim mensajeError As String = ""
        Dim dtRequisitos As DataTable = Consulta_Materias_Requisito_BD(clave_unica, sqlconexion, carrera, CShort(plan))
        Dim requisitos As DataRow() = dtRequisitos.Select("clave_materia = '" & clave_opcion & "'")
        Dim opcionesEncontradas As DataRow() = New DataRow(-1) {}
        ' Fetched once before the loop; Nothing covers both no options and a failed query, and
        ' only the failure leaves text in mensajeError.
        Dim dtOpciones As DataTable = CType(Retorna_Opciones_Electivas_X_Clave_Unica_BD(clave_unica, carrera, plan, generacion, cicloEscolar, sonInscripciones, sqlconexion, mensajeError), DataTable)
        If requisitos.Count() > 0 Then
            For Each requisito As DataRow In requisitos
                If dtOpciones IsNot Nothing Then
                    opcionesEncontradas = dtOpciones.Select(CStr("clave_opcion = '" & requisito("clave_materia_r") & "'"))
                Else
                    opcionesEncontradas = New DataRow(-1) {}
                End If
                ' opcionesEncontradas is always an array here, so the test comes down to no
                ' matching option, and only then is the kardex queried.
                If opcionesEncontradas IsNot Nothing AndAlso opcionesEncontradas.Count() = 0 Then
                    If Not VerificarMateriaAprobadaEnKardex(clave_unica, CStr(requisito("clave_materia_r")), carrera, plan, generacion, sqlconexion) Then
                        If sonInscripciones Then
                            Return "Para inscribir esta materia, es necesario haber cursado o estar inscrito en la materia de " & requisito("nombre_r")
                        End If
                        Return "Para preinscribir esta materia, es necesario haber cursado o estar preinscrito en la materia de " & requisito("nombre_r")
                    End If
                End If
            Next
            ' All requirements were met; any error text from the options lookup is not reported on
            ' this path.
            Return ""
        ElseIf mensajeError = "" Then
            Return ""
        Else
            Return mensajeError
        End If
    End Function

    ''' <summary>
    ''' True when any kardex row for the subject has estado_materia equal to A. With a Nothing table
    ''' the null-conditional yields Nothing, which If treats as False, so Nothing and empty tables
    ''' both give False.
    ''' </summary>
    Private Function VerificarMateriaAprobadaEnKardex(clave_unica As String, clave_materia As String, carrera As String, plan As String, generacion As String, sqlconexion As SqlConnection) As Boolean
        Dim dtKardex As DataTable = CType(RegresaMateriaKardex_x_ClaveUnica3BD(clave_unica, clave_materia, carrera, plan, generacion, sqlconexion), DataTable)
        If dtKardex?.Rows.Count > 0 Then
            For Each fila As DataRow In dtKardex.Rows
                If fila("estado_materia") = "A" Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Works on its own connection built from the caller's connection string, leaving the caller's
    ''' connection state untouched, and the Using blocks dispose it. The string keys are bound to
    ''' Decimal parameters and converted when Fill runs; with no Try here, errors reach the caller.
    ''' </summary>
    Public Function RegresaMateriaKardex_x_ClaveUnica3BD(clave_unica As String, clave_materia As String, carrera As String, plan As String, generacion As String, sqlconexion As SqlConnection) As Object
        Using sqlConexionKardex As New SqlConnection(sqlconexion.ConnectionString)
            Using sqlComando As New SqlCommand("RegresaMateriaKardex_x_ClaveUnica3", sqlConexionKardex)
                sqlComando.CommandType = CommandType.StoredProcedure
                sqlComando.Parameters.Add(New SqlParameter("@clave_unica", SqlDbType.Decimal)).Value = clave_unica
                sqlComando.Parameters.Add(New SqlParameter("@clave_materia", SqlDbType.Decimal)).Value = clave_materia
                sqlComando.Parameters.Add(New SqlParameter("@carrera", SqlDbType.Char, 3)).Value = carrera
                sqlComando.Parameters.Add(New SqlParameter("@plan", SqlDbType.Decimal)).Value = plan
                sqlComando.Parameters.Add(New SqlParameter("@generacion", SqlDbType.Decimal)).Value = generacion
                Dim adaptador As New SqlDataAdapter(sqlComando)
                Dim dtKardex As New DataTable
                sqlConexionKardex.Open()
                adaptador.Fill(dtKardex)
                sqlConexionKardex.Close()
                Return dtKardex
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns the student's elective options for the cycle and period in cicloEscolar, with
    ''' sonInscripciones sent to the procedure as a bit; the key strings are converted to Int when
    ''' Fill runs.
    ''' </summary>
    Public Function Retorna_Opciones_Electivas_X_Clave_Unica_BD(clave_unica As String, carrera As String, plan As String, generacion As String, cicloEscolar As Calcular_Ciclo_Periodo.CicloEscolar, sonInscripciones As Boolean, sqlconexion As SqlConnection, ByRef errror As String) As Object
        Try
            Dim adaptador As New SqlDataAdapter("Retorna_Opciones_Electivas_X_Clave_Unica", sqlconexion)
            Dim dtOpciones As New DataTable
            adaptador.SelectCommand.CommandType = CommandType.StoredProcedure
            adaptador.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
            adaptador.SelectCommand.Parameters("@clave_unica").Value = clave_unica
            adaptador.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
            adaptador.SelectCommand.Parameters("@carrera").Value = carrera
            adaptador.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
            adaptador.SelectCommand.Parameters("@plan").Value = plan
            adaptador.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
            adaptador.SelectCommand.Parameters("@generacion").Value = generacion
            adaptador.SelectCommand.Parameters.Add("@ciclo", SqlDbType.Char, 9)
            adaptador.SelectCommand.Parameters("@ciclo").Value = cicloEscolar.Ciclo
            adaptador.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            adaptador.SelectCommand.Parameters("@periodo").Value = cicloEscolar.Periodo
            adaptador.SelectCommand.Parameters.Add("@sonInscripciones", SqlDbType.Bit)
            adaptador.SelectCommand.Parameters("@sonInscripciones").Value = sonInscripciones
            adaptador.Fill(dtOpciones)
            adaptador.Dispose()
            ' This closes the caller's connection. An empty result and any error both give
            ' Nothing; an error also sets errror.
            sqlconexion.Close()
            If dtOpciones IsNot Nothing And dtOpciones.Rows.Count > 0 Then
                Return dtOpciones
            End If
            Return Nothing
        Catch ex As Exception
            errror = "Ocurrió un error al consultar las opciones de electivas."
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns, boxed in Object, the id_tipo_proceso of a calendar row whose date range contains
    ''' fecha, limited to the ids listed in the query, or 0 when nothing matches or any error
    ''' occurs. Since 0 is also one of the listed ids, a returned 0 looks the same for process 0 and
    ''' for no match.
    ''' </summary>
    Public Function RetornaProcesoCalendarioActual(sqlconexion As SqlConnection, fecha As DateTime) As Object
        Dim idTipoProceso As Short = 0
        Dim consulta As String = "SELECT TOP 1(id_tipo_proceso)" & vbCrLf &
            "                               FROM CalendarioProcesos" & vbCrLf &
            "                               WHERE " & vbCrLf &
            "                                   fecha_inicial <= @fecha" & vbCrLf &
            "                                   AND fecha_final >= @fecha" & vbCrLf &
            "                                   AND id_tipo_proceso IN (0, 1, 2, 3, 4, 5, 6, 7, 8, 10, 11, 12,31, 35, 36,37,38, 39)"
        Using sqlConexionCalendario As New SqlConnection(sqlconexion.ConnectionString)
            ' @fecha is bound once and used for both bounds, which are inclusive, so a fecha equal
            ' to fecha_inicial or fecha_final still matches.
            Dim sqlComando As New SqlCommand(consulta, sqlConexionCalendario)
            sqlComando.Parameters.AddWithValue("@fecha", fecha)
            Try
                sqlConexionCalendario.Open()
                Dim lector As SqlDataReader = sqlComando.ExecuteReader()
                ' TOP 1 returns at most one row, so the loop reads it once, and no row leaves the
                ' initial 0.
                While lector.Read()
                    idTipoProceso = CShort(lector("id_tipo_proceso"))
                End While
                lector.Close()
            Catch ex As Exception
                idTipoProceso = 0
            End Try
        End Using
        Return idTipoProceso
    End Function

    ''' <summary>
    ''' Maps the two request process kinds to their log kinds; every other process, including the 0
    ''' the calendar lookup gives on no match, maps to Normal.
    ''' </summary>
    Public Function RetornaLogTramite(idTipoProceso As PROCESO_CALENDARIO) As LOGTRAMITE
        If idTipoProceso = PROCESO_CALENDARIO.SOLICITUD_EXTEMPORANEAS Then
            Return LOGTRAMITE.Extemporaneo
        ElseIf idTipoProceso = PROCESO_CALENDARIO.SOLICITUD_EXTRAORDINARIAS Then
            Return LOGTRAMITE.Extraordinario
        Else
            Return LOGTRAMITE.Normal
        End If
    End Function

#Region "Bases de datos Materias impartición anual"

    ''' <summary>
    ''' Opens a private connection from the caller's connection string and reads one scalar; any
    ''' non-zero value means the subject is annual. No result row gives 0, and a DBNull scalar or
    ''' any other exception lands in the Catch, so each of these yields False.
    ''' </summary>
    Public Function ValidaMateriaImparticionAnual(claveMateria As Integer, claveCarrera As String, planEstudios As Integer, conexion As SqlConnection) As Boolean
        Dim resultado As Integer = 0
        Try
            Using sqlConexion As New SqlClient.SqlConnection(conexion.ConnectionString)
                Using sqlComando As New SqlCommand("ValidaMateriaImparticionAnual", sqlConexion)
                    sqlComando.CommandType = CommandType.StoredProcedure
                    sqlComando.Parameters.AddWithValue("@claveMateria", claveMateria)
                    sqlComando.Parameters.AddWithValue("@claveCarrera", claveCarrera)
                    sqlComando.Parameters.AddWithValue("@planEstudios", planEstudios)
                    sqlConexion.Open()
                    resultado = Convert.ToInt32(sqlComando.ExecuteScalar())
                End Using
            End Using
        Catch ex As Exception
            resultado = 0
        End Try
        Return resultado <> 0
    End Function

    ''' <summary>
    ''' Returns each row's clave_materia as text in reader order, and an empty result gives an empty
    ''' list, not Nothing; unlike the check above, errors are not caught and reach the caller.
    ''' </summary>
    Public Function ObtenerMateriasImparticionAnual(carrera As String, plan As Integer, conexion As SqlConnection) As List(Of String)
        Dim resultados As New List(Of String)
        Using sqlConexion As New SqlClient.SqlConnection(conexion.ConnectionString)
            Using sqlComando As New SqlCommand("RetornaMateriasImparticionAnual", sqlConexion)
                sqlComando.CommandType = CommandType.StoredProcedure
                sqlComando.Parameters.AddWithValue("@carrera", carrera)
                sqlComando.Parameters.AddWithValue("@plan", plan)
                sqlConexion.Open()
                Using lector As SqlDataReader = sqlComando.ExecuteReader()
                    While lector.Read()
                        resultados.Add(lector("clave_materia").ToString())
                    End While
                End Using
            End Using
        End Using
        Return resultados
    End Function

#End Region

    Partial Public Structure ELECTIVASXDPTO
        Public clave_materia As String
        Public clave_departamento As Short
        Public clave_carrera As String

    End Structure

End Class
