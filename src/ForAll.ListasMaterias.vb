' Builds in-memory course lists for a student's enrollment work from stored-procedure results:
' prerequisite rows, revalidated courses, enrolled and pre-enrolled courses, follow-on courses,
' the full course catalog, elective options and dropped courses. Most regions follow the same
' pattern: a public Regresa_ method calls a Consulta_..._BD query method that returns a DataTable
' or DataSet, or Nothing on any failure. A Genera_ method then turns each row into one object in a
' new ArrayList, and the wrapper disposes the table. Most query methods open and close the
' connection object passed in, so it must be closed when they are called. The revalidated-course
' query opens its own connection from that connection's string.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Security.Cryptography

Partial Public Class ForAll

#Region "Lista_Materias_Requisito"
    ''' <summary>
    ''' Runs the stored procedure on the caller's connection with a 20000-second timeout and returns
    ''' its rows. If the connection is already open, or the call fails for any other reason, the
    ''' exception is swallowed and Nothing is returned instead of a table.
    ''' </summary>
    Public Function Consulta_Materias_Requisito_BD(ByVal str_clave As String, ByVal sqlconection As SqlClient.SqlConnection, ByVal carrera As String, ByVal plan As Short) As DataTable
        Dim DT_requisito As New DataTable
        Dim DA_requisito As New SqlClient.SqlDataAdapter("Inserta_TMP_MateriasIncompatibles_todas3", sqlconection)
        Dim bandera As Boolean

        DA_requisito.SelectCommand.CommandTimeout = 20000
        DA_requisito.SelectCommand.CommandType = CommandType.StoredProcedure

        DA_requisito.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@clave", SqlDbType.Int, 7))
        ' The string key goes into an Int parameter, so ADO.NET converts it only when the command
        ' runs. A non-numeric key fails inside Fill and ends in the Nothing result.
        DA_requisito.SelectCommand.Parameters("@clave").Value = str_clave
        DA_requisito.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@carrera", SqlDbType.Char, 3))
        DA_requisito.SelectCommand.Parameters("@carrera").Value = carrera
        DA_requisito.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@plan", SqlDbType.Int, 4))
        DA_requisito.SelectCommand.Parameters("@plan").Value = plan

        Try
            bandera = True
            sqlconection.Open()
            DA_requisito.Fill(DT_requisito)
            ' The adapter is disposed and the connection closed again after the Try block;
            ' repeating both is harmless and also covers the failure path.
            DA_requisito.Dispose()
            sqlconection.Close()
        Catch ex As Exception
            If (DT_requisito IsNot Nothing) Then
                DT_requisito.Dispose()
                DT_requisito = Nothing
            End If
        End Try
        DA_requisito.Dispose()
        sqlconection.Close()
        Return DT_requisito
    End Function
#End Region

#Region "Lista_Materias_Revalidadas"
    ''' <summary>
    ''' The plan arrives as text and is converted with CShort before the query. A non-numeric plan
    ''' throws here, outside any Try, rather than yielding Nothing.
    ''' </summary>
    Public Function Regresa_lMateriasREVALIDADAS(ByVal SqlConnection As SqlConnection, ByVal carrera As String, ByVal plan As String, ByVal areaEspecializacion As Short, ByVal list_matrevalidadas As ArrayList) As ArrayList

        Dim DT_Revalidadas As DataTable = Nothing
        Dim lst_RevalidadasEncontradas As ArrayList = Nothing

        DT_Revalidadas = Consulta_Materias_Revalidadas_BD(carrera, CShort(plan), areaEspecializacion, SqlConnection)

        ' A failed query gives Nothing, so the method then returns Nothing rather than an empty
        ' list.
        If (DT_Revalidadas IsNot Nothing) Then
            lst_RevalidadasEncontradas = Genera_lista_mat_revalidadas(DT_Revalidadas, list_matrevalidadas)
            '-------------Destruir objetos---------------------------
            If (DT_Revalidadas IsNot Nothing) Then
                DT_Revalidadas.Dispose()
                DT_Revalidadas = Nothing
            End If
        End If

        Return lst_RevalidadasEncontradas

    End Function

    ''' <summary>
    ''' Always returns a new ArrayList with one MAT_REVALIDADAA per row, in row order. The list
    ''' passed in is not reused, but its entries are set to Nothing in place, so the caller's list
    ''' keeps its Count and holds only Nothing afterwards.
    ''' </summary>
    Public Function Genera_lista_mat_revalidadas(ByVal DT_Revalidadas As DataTable, ByVal list_matrevalidadas As ArrayList) As ArrayList


        Dim materiaRevalidada As MAT_REVALIDADAA
        Dim int_indice As Short
        Dim intindice As Short

        If (list_matrevalidadas IsNot Nothing) Then

            For intindice = 0 To (list_matrevalidadas.Count - 1)
                list_matrevalidadas(intindice) = Nothing
            Next
            list_matrevalidadas = Nothing
        End If
        '******************************************************8
        list_matrevalidadas = New ArrayList
        ' The Short index limits the table to 32767 rows; a larger Rows.Count overflows when the
        ' loop bound is converted.
        For int_indice = 0 To (DT_Revalidadas.Rows.Count - 1)
            '--------Para cada entrada del DT crea un objeto materia_revalidada
            materiaRevalidada = New MAT_REVALIDADAA(CInt(DT_Revalidadas.Rows(int_indice).Item("clave_materia_revalidada")), CInt(DT_Revalidadas.Rows(int_indice).Item("clave_materia")), DT_Revalidadas.Rows(int_indice).Item("clave_plan_estudios"), CShort(DT_Revalidadas.Rows(int_indice).Item("clave_tipo")), CBool(DT_Revalidadas.Rows(int_indice).Item("incluyente")))
            '-----Agrega objeto materia_revalidada a la coleccion de objetos ArrayList
            list_matrevalidadas.Add(materiaRevalidada)
        Next

        Return list_matrevalidadas

    End Function

    ''' <summary>
    ''' Opens a separate connection built from the given connection's string and disposes it through
    ''' Using. The caller's connection is never opened, and its state does not matter here.
    ''' </summary>
    Public Function Consulta_Materias_Revalidadas_BD(ByVal carrera As String, ByVal plan As Short, ByVal areaEspecializacion As Short, ByVal sqlconection As SqlClient.SqlConnection) As DataTable
        Dim DT_revalidadas As New DataTable

        Using sqlConexion_ As New SqlClient.SqlConnection(sqlconection.ConnectionString)
            Using sqlComando_ As New SqlClient.SqlCommand("Consulta_Materias_Revalidadas", sqlConexion_)
                sqlComando_.CommandType = CommandType.StoredProcedure
                sqlComando_.Parameters.AddWithValue("@carrera", carrera)
                sqlComando_.Parameters.AddWithValue("@plan", plan)
                sqlComando_.Parameters.AddWithValue("@areaEspecializacion", areaEspecializacion)

                '-------Intento ejecutar transaccion
                Try
                    sqlConexion_.Open()
                    '-------Ejecuta transaccion
                    Using DR As SqlDataReader = sqlComando_.ExecuteReader
                        '------Carga capsulas a los datatables
                        DT_revalidadas.Load(DR)
                    End Using
                Catch ex As Exception
                    ' Any failure returns Nothing, even if the reader had already loaded some rows
                    ' into the table.
                    Return Nothing
                End Try
            End Using
        End Using

        Return DT_revalidadas
    End Function

#End Region


#Region "Lista_Materias_Inscritas"
    ''' <summary>
    ''' Builds two lists from the same kinds of input. The pre-enrolled list goes to the caller
    ''' through list_matinscritas_preinscritas (ByRef), and the enrolled list is the return value.
    ''' In both builds the first call passes Nothing for the add-request list, and the second passes
    ''' list_mat_solicita_alta.
    ''' </summary>
    Public Function Regresa_lMateriasINSCRITAS(ByVal SqlConnection As SqlConnection, ByVal carrera As String, ByVal plan_estudios As Short, ByVal cicloEscolarActual As Calcular_Ciclo_Periodo.CicloEscolar, ByVal cicloEscolarinscripcion As Calcular_Ciclo_Periodo.CicloEscolar, ByVal generacion As Short, ByVal CLAVE_ALUMNO As String, ByVal int_ultimo_plan As Short, ByVal DS_kardex As DataSet, ByVal list_mat_electivas_opcion As ArrayList, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal list_matrevalidadas As ArrayList, ByVal obj_proceso_realizar As PROCESO_REALIZAR, ByRef list_matinscritas_preinscritas As ArrayList, ByVal list_matinscritas As ArrayList, ByRef list_mat_solicita_alta As ArrayList, ByVal esWEB As Boolean) As ArrayList
        Dim DT_minscritas As DataTable = Nothing

        'Se agrego el parametro esWEB para preguntar en proceso de baja si es una aplicacion WEB no agregar las materias inscritas para el ciclo Actual
        'Componentes para el Proceso de Baja
        If esWEB = True AndAlso (obj_proceso_realizar = PROCESO_REALIZAR.BAJA OrElse obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO) Then  'Inscripcion de Posgrado
            ' Web drop or graduate pre-enrollment: the first list comes from the inscription
            ' cycle.
            DT_minscritas = Consulta_MateriasxInscritasxCicloxPeriodo_BD(CLAVE_ALUMNO, cicloEscolarinscripcion, carrera, plan_estudios, generacion, SqlConnection)
            list_matinscritas_preinscritas = Regresa_Lista_Materias_Inscritas(DT_minscritas, Nothing, int_ultimo_plan, carrera, DS_kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan_estudios, generacion, list_mat_revalidadas_encontrada, [error], list_matinscritas_preinscritas, CLAVE_ALUMNO, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, list_matinscritas, obj_proceso_realizar, False)
            DT_minscritas = Nothing
            ' Clearing [error] here means anything the first build wrote to it does not reach the
            ' caller. Only the second build decides the reported error.
            [error] = ""

            ' The returned list is rebuilt from a second query on the current cycle. esWEB is
            ' still passed as False for this branch.
            DT_minscritas = Consulta_MateriasxInscritasxCicloxPeriodo_BD(CLAVE_ALUMNO, cicloEscolarActual, carrera, plan_estudios, generacion, SqlConnection)
            Return Regresa_Lista_Materias_Inscritas(DT_minscritas, list_mat_solicita_alta, int_ultimo_plan, carrera, DS_kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan_estudios, generacion, list_mat_revalidadas_encontrada, [error], list_matinscritas, CLAVE_ALUMNO, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, list_matinscritas, obj_proceso_realizar, False)
        Else
            ' All other cases make one query on the inscription cycle, and the same table feeds
            ' both builds below.
            DT_minscritas = Consulta_MateriasxInscritasxCicloxPeriodo_BD(CLAVE_ALUMNO, cicloEscolarinscripcion, carrera, plan_estudios, generacion, SqlConnection)
            list_matinscritas_preinscritas = Regresa_Lista_Materias_Inscritas(DT_minscritas, Nothing, int_ultimo_plan, carrera, DS_kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan_estudios, generacion, list_mat_revalidadas_encontrada, [error], list_matinscritas_preinscritas, CLAVE_ALUMNO, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, list_matinscritas, obj_proceso_realizar, False)

            ' Only this build passes the caller's esWEB flag through.
            Return Regresa_Lista_Materias_Inscritas(DT_minscritas, list_mat_solicita_alta, int_ultimo_plan, carrera, DS_kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan_estudios, generacion, list_mat_revalidadas_encontrada, [error], list_matinscritas, CLAVE_ALUMNO, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, list_matinscritas, obj_proceso_realizar, esWEB)
        End If

    End Function

#End Region

#Region "Lista_Materias_Siguientes"

    ''' <summary>
    ''' Loads the follow-on course data set and converts it with TABLA_1 supplying each course's
    ''' level. Returns Nothing when the query fails.
    ''' </summary>
    Public Function Regresa_lMateriasSIGUIENTES(ByVal SqlConnection As SqlConnection, ByVal plan_estudios As Short, ByVal carrera As String, ByVal list_matsiguientes As ArrayList, ByRef list_mat_opta_oblig As ArrayList, ByVal TABLA_1 As DataTable) As ArrayList

        Dim DT_Siguientes As DataTable = Nothing
        Dim DS_Siguientes As DataSet = Nothing
        Dim lst_siguientes As ArrayList = Nothing

        DS_Siguientes = Consulta_Materias_Siguientes_BD(CStr(plan_estudios), carrera, SqlConnection)

        If (DS_Siguientes IsNot Nothing) Then
            lst_siguientes = Genera_lista_mat_siguientes(DS_Siguientes, list_matsiguientes, list_mat_opta_oblig, TABLA_1)
            '-------Destruye objeto dataset----------------
            If (DS_Siguientes IsNot Nothing) Then
                DS_Siguientes.Dispose()
                DS_Siguientes = Nothing
            End If
        End If

        Return lst_siguientes

    End Function

    ''' <summary>
    ''' Tables(0) supplies one candidate row per course and follow-on pair, and Tables(1) supplies
    ''' the subject type of each follow-on key. TABLA_1 supplies the level of each source course.
    ''' Every lookup is a linear scan that stops at the first match, so the cost grows with rows of
    ''' Tables(0) times rows of Tables(1) plus TABLA_1.
    ''' </summary>
    Public Function Genera_lista_mat_siguientes(ByVal DS_Siguientes As DataSet, ByVal list_matsiguientes As ArrayList, ByRef list_mat_opta_oblig As ArrayList, ByVal TABLA_1 As DataTable) As ArrayList
        Dim matsig As MAT_SIGUIENTE
        Dim int_indice As Short
        Dim str_tipo_materia As String
        Dim nivel As NIVELES
        Dim intindice As Short

        If (list_matsiguientes IsNot Nothing) Then

            For intindice = 0 To (list_matsiguientes.Count - 1)
                list_matsiguientes(intindice) = Nothing
            Next
            list_matsiguientes = Nothing
        End If
        ' list_mat_opta_oblig is ByRef, so its old entries are nulled in the caller's list, and
        ' the caller's variable then refers to the new empty list made below.
        If (list_mat_opta_oblig IsNot Nothing) Then

            For intindice = 0 To (list_mat_opta_oblig.Count - 1)
                list_mat_opta_oblig(intindice) = Nothing
            Next
            list_mat_opta_oblig = Nothing
        End If


        '******************************************************8
        list_mat_opta_oblig = New ArrayList
        '******************************************************8
        list_matsiguientes = New ArrayList
        str_tipo_materia = ""

        nivel = NIVELES.ENC

        For int_indice = 0 To (DS_Siguientes.Tables(0).Rows.Count - 1)
            ' Type and level are looked up anew for each row.
            str_tipo_materia = ""
            nivel = NIVELES.ENC
            'DT1
            For i As Short = 0 To (DS_Siguientes.Tables(1).Rows.Count - 1)
                ' Example: a Tables(0) row with clave_materia_siguiente 205 takes its type from
                ' the first Tables(1) row whose key is also 205. If no such row exists, the type
                ' stays "" and the row is skipped below.
                If (CInt(DS_Siguientes.Tables(1).Rows(i)("clave_materia_siguiente")) = CInt(DS_Siguientes.Tables(0).Rows(int_indice)("clave_materia_siguiente"))) Then
                    '---sigue materia
                    str_tipo_materia = CStr(DS_Siguientes.Tables(1).Rows(i)("tipo_materia"))
                    Exit For
                End If
            Next

            '---busco nivel del DT calif
            For a As Short = 0 To (TABLA_1.Rows.Count - 1)
                ' Matching is by clave_materia in TABLA_1. When there is no match, the level stays
                ' at NIVELES.ENC.
                If CInt(TABLA_1.Rows(a)("clave_materia")) = CInt(DS_Siguientes.Tables(0).Rows(int_indice)("clave_materia")) Then
                    '---sigue materia
                    nivel = CInt(CStr(TABLA_1.Rows(a)("nivel")))
                    Exit For
                End If
            Next

            ' A row whose key has no type in Tables(1) is not added.
            If (str_tipo_materia) <> "" Then

                ' The object receives both types: the row's own tipo_materia and the follow-on's
                ' type found in Tables(1). It also receives both levels: the row's nivel column
                ' and the looked-up level. Its state starts as EDOMATERIAS.NOC.
                matsig = New MAT_SIGUIENTE(CInt(DS_Siguientes.Tables(0).Rows(int_indice)("clave_materia")), CInt(DS_Siguientes.Tables(0).Rows(int_indice)("clave_materia_siguiente")), CInt(DS_Siguientes.Tables(0).Rows(int_indice)("nivel")), CShort(CInt(DS_Siguientes.Tables(0).Rows(int_indice)("materia_comun"))), CStr(DS_Siguientes.Tables(0).Rows(int_indice)("tipo_materia")), str_tipo_materia, nivel, EDOMATERIAS.NOC)
                list_matsiguientes.Add(matsig)
            End If
        Next

        Return list_matsiguientes
    End Function

    ''' <summary>
    ''' Fills a DataSet so that the procedure's several result sets arrive as Tables(0), Tables(1)
    ''' and so on, which the generator above indexes by position. Failure returns Nothing.
    ''' </summary>
    Public Function Consulta_Materias_Siguientes_BD(ByVal plan As String, ByVal carrera As String, ByVal sqlconection As SqlClient.SqlConnection) As DataSet
        Dim bandera As Boolean
        Dim DS_matsig As New DataSet
        Dim DA_matsig As New SqlClient.SqlDataAdapter("Consulta_MateriasSiguientesxPlanxCarrera_AI", sqlconection)

        DA_matsig.SelectCommand.CommandTimeout = 20000


        DA_matsig.SelectCommand.CommandType = CommandType.StoredProcedure

        DA_matsig.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@plan", SqlDbType.Char, 4))
        ' The Short plan was turned into text by the caller, so plan 7 is sent as "7" in a Char(4)
        ' parameter.
        DA_matsig.SelectCommand.Parameters("@plan").Value = plan
        DA_matsig.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@carrera", SqlDbType.VarChar, 3))
        DA_matsig.SelectCommand.Parameters("@carrera").Value = carrera

        Try
            bandera = True
            sqlconection.Open()
            DA_matsig.Fill(DS_matsig)
            DA_matsig.Dispose()
            sqlconection.Close()
        Catch ex As Exception
            If (DS_matsig IsNot Nothing) Then
                DS_matsig.Dispose()
                DS_matsig = Nothing
            End If
        End Try
        DA_matsig.Dispose()
        sqlconection.Close()
        Return DS_matsig
    End Function

#End Region

#Region "Lista_Materias_Todas"

    ''' <summary>
    ''' Returns the whole course catalog as MATERIAS objects, or Nothing when the query fails.
    ''' </summary>
    Public Function Regresa_lMateriasTODAS(ByVal SqlConnection As SqlConnection, ByVal list_materias As ArrayList) As ArrayList
        Dim DT_Materias As DataTable = Nothing
        Dim lst_materias As ArrayList = Nothing

        DT_Materias = Consulta_Materias_BD(SqlConnection)

        If (DT_Materias IsNot Nothing) Then
            lst_materias = Genera_lista_materias(DT_Materias, list_materias)
            '-------------Destruir objetos---------------------------
            If (DT_Materias IsNot Nothing) Then
                DT_Materias.Dispose()
                DT_Materias = Nothing
            End If
        End If

        Return lst_materias

    End Function

    ''' <summary>
    ''' Builds a new list with one MATERIAS per row. The caller's list is emptied in place by
    ''' nulling each entry, as in the other generators.
    ''' </summary>
    Public Function Genera_lista_materias(ByVal DT_Materias As DataTable, ByVal list_materias As ArrayList) As ArrayList
        Dim mat As MATERIAS
        Dim int_indice As Short
        Dim intindice As Short


        If (list_materias IsNot Nothing) Then

            For intindice = 0 To (list_materias.Count - 1)
                list_materias(intindice) = Nothing
            Next
            list_materias = Nothing
        End If

        list_materias = New ArrayList
        For int_indice = 0 To (DT_Materias.Rows.Count - 1)
            '--------Para cada entrada del DT crea un objeto Materia
            mat = New MATERIAS(CInt(DT_Materias.Rows(int_indice)("clave_materia")), CStr(DT_Materias.Rows(int_indice)("nombre")), CStr(DT_Materias.Rows(int_indice)("clave_habitat")), CType(DT_Materias.Rows(int_indice)("numero_examenes"), Short), CType(DT_Materias.Rows(int_indice)("creditos"), Short), CType(DT_Materias.Rows(int_indice)("clave_tipo"), Short), CInt(DT_Materias.Rows(int_indice)("clave_area")), CInt(DT_Materias.Rows(int_indice)("nivel")))
            '-----Agrega objeto mat a la coleccion de objetos ArrayList
            list_materias.Add(mat)

        Next

        Return list_materias
    End Function

    ''' <summary>
    ''' Takes no parameters and returns every row of Consulta_Materias. It uses the same open, fill
    ''' and close pattern and returns Nothing on failure.
    ''' </summary>
    Public Function Consulta_Materias_BD(ByVal sqlconection As SqlClient.SqlConnection) As DataTable
        Dim DT_mat As New DataTable
        Dim bandera As Boolean
        Dim DA_mat As New SqlClient.SqlDataAdapter("Consulta_Materias", sqlconection)
        DA_mat.SelectCommand.CommandTimeout = 20000
        DA_mat.SelectCommand.CommandType = CommandType.StoredProcedure


        Try
            bandera = True
            sqlconection.Open()
            DA_mat.Fill(DT_mat)
            DA_mat.Dispose()
            sqlconection.Close()
        Catch ex As Exception
            If (DT_mat IsNot Nothing) Then
                DT_mat.Dispose()
                DT_mat = Nothing
            End If
        End Try
        DA_mat.Dispose()
        sqlconection.Close()

        Return DT_mat

    End Function

#End Region

#Region "Lista_Materias_ElectivasxOpcion"
    ''' <summary>
    ''' Converts the elective-option rows into MAT_ELECTIVASXOPCION objects for one program and
    ''' plan. The result is Nothing when the query fails.
    ''' </summary>
    Public Function Regresa_lMateriasELECTIVASXOPCION(ByVal SqlConnection As SqlConnection, ByVal carrera As String, ByVal plan_estudios As Short) As ArrayList
        Dim DT_Electiva_x_opcion As DataTable = Nothing
        Dim list_mat_ElecXopcion As ArrayList = Nothing

        DT_Electiva_x_opcion = Consulta_Materias_ElectivasxOpcion_BD(SqlConnection, carrera, plan_estudios)

        If (DT_Electiva_x_opcion IsNot Nothing) Then
            ' The table is passed ByRef, and the generator disposes it and sets this variable to
            ' Nothing. The dispose block that follows therefore finds Nothing and does nothing.
            list_mat_ElecXopcion = Genera_Lista_Materias_ElectivasxOpcion(DT_Electiva_x_opcion, list_mat_ElecXopcion)
            '-------------Destruir objetos---------------------------
            If (DT_Electiva_x_opcion IsNot Nothing) Then
                DT_Electiva_x_opcion.Dispose()
                DT_Electiva_x_opcion = Nothing
            End If
        End If

        Return list_mat_ElecXopcion

    End Function

    ''' <summary>
    ''' Returns Nothing only when DT is Nothing; an empty table gives an empty list. The incoming
    ''' list is only discarded locally, so the caller's list is left unchanged.
    ''' </summary>
    Public Function Genera_Lista_Materias_ElectivasxOpcion(ByRef DT As DataTable, ByVal lista As ArrayList) As ArrayList
        Dim i As Short
        Dim mat_ElecXopcion As MAT_ELECTIVASXOPCION

        If (lista IsNot Nothing) AndAlso (lista.Count > 0) Then
            For i = 0 To (lista.Count - 1)
                lista = Nothing
            Next
            lista = Nothing
        End If
        If (DT IsNot Nothing) Then
            lista = New ArrayList
            For i = 0 To (DT.Rows.Count - 1)
                ' The two False arguments are fixed starting flags for every option. clave_tipo is
                ' cast straight to the EDO_INSCRIPCION enum, so its numeric value must match that
                ' enum.
                mat_ElecXopcion = New MAT_ELECTIVASXOPCION(CType(DT.Rows(i)("clave_materia"), String), CType(DT.Rows(i)("materia"), String), CType(DT.Rows(i)("clave_materia_opcion"), String), CType(DT.Rows(i)("materia_opcion"), String), CType(DT.Rows(i)("nivel"), Short), False, False, CType(DT.Rows(i)("clave_tipo"), EDO_INSCRIPCION))
                lista.Add(mat_ElecXopcion)
            Next
            '-------Destruye objeto Data table------------------------------
            If (DT IsNot Nothing) Then
                ' Because DT is ByRef, the caller's table is disposed and the caller's variable is
                ' set to Nothing.
                DT.Dispose()
                DT = Nothing
            End If

            Return lista
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' No CommandTimeout is set here, so this query keeps the ADO.NET default of 30 seconds, unlike
    ''' the 20000 used elsewhere.
    ''' </summary>
    Public Function Consulta_Materias_ElectivasxOpcion_BD(ByVal sqlconection As SqlClient.SqlConnection, ByVal carrera As String, ByVal plan_estudios As Short) As DataTable
        Dim DT_MatElectxOpcion As New DataTable
        Dim boolerror As Boolean
        Dim DA_MatElectxOpcion As New SqlClient.SqlDataAdapter("Consulta_Materias_ElectivasxOpcion", sqlconection)
        DA_MatElectxOpcion.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@clave_carrera", SqlDbType.Char, 3))
        DA_MatElectxOpcion.SelectCommand.Parameters("@clave_carrera").Value = carrera
        DA_MatElectxOpcion.SelectCommand.Parameters.Add(New SqlClient.SqlParameter("@clave_plan", SqlDbType.Int, 4))
        DA_MatElectxOpcion.SelectCommand.Parameters("@clave_plan").Value = plan_estudios

        DA_MatElectxOpcion.SelectCommand.CommandType = CommandType.StoredProcedure

        Try
            boolerror = True
            sqlconection.Open()
            DA_MatElectxOpcion.Fill(DT_MatElectxOpcion)
            DA_MatElectxOpcion.Dispose()
            sqlconection.Close()
        Catch ex As Exception
            If (DT_MatElectxOpcion IsNot Nothing) Then
                DT_MatElectxOpcion.Dispose()
                DT_MatElectxOpcion = Nothing
            End If
        End Try
        DA_MatElectxOpcion.Dispose()
        sqlconection.Close()
        Return DT_MatElectxOpcion
    End Function

#End Region

#Region "Lista_Materias_BAJAS"
    'Materias dadas bajas en proceso de Baja o Reproceso
    Public Function Regresa_lMateriasBAJAS(ByVal SqlConnection As SqlConnection, ByVal DT_MateriasBajas As DataTable, ByRef [error] As String) As ArrayList
        ' A Nothing or empty table returns Nothing, never an empty list.
        Dim list_mat_bajas_encontradas As ArrayList = Nothing

        If (DT_MateriasBajas IsNot Nothing) Then
            If (DT_MateriasBajas.Rows.Count > 0) Then
                ' Dispose is called on the table the caller passed in. Only this method's own copy
                ' of the reference is set to Nothing.
                list_mat_bajas_encontradas = Genera_Lista_Materias_Bajas(DT_MateriasBajas, list_mat_bajas_encontradas)
            End If
        End If

        Return list_mat_bajas_encontradas

    End Function

    'Solo se agrega la clave de la Materia
    Private Function Genera_Lista_Materias_Bajas(ByRef DT As DataTable, ByVal lista As ArrayList) As ArrayList
        Dim i As Short

        If (lista IsNot Nothing) AndAlso (lista.Count > 0) Then
            For i = 0 To (lista.Count - 1)
                lista = Nothing
            Next
            lista = Nothing
        End If
        If (DT IsNot Nothing) Then

            lista = New ArrayList
            For i = 0 To (DT.Rows.Count - 1)
                ' Stores the raw clave_materia cell value with no conversion, so the list's
                ' element type is whatever the column holds.
                lista.Add(DT.Rows(i).Item("clave_materia"))
            Next

            '-------Destruye objeto Data table------------------------------
            If (DT IsNot Nothing) Then
                DT.Dispose()
                DT = Nothing
            End If

            Return lista
        Else
            Return Nothing
        End If


    End Function
#End Region

#Region "Regresa_Lista_materias_preinscritas"

    ''' <summary>
    ''' Gets the pre-enrollment data set and converts its first table into pre-enrolled course
    ''' objects. DS_PreInscritas is ByRef, so the caller receives the data set that was used.
    ''' </summary>
    Public Function Regresa_lMateriasPRE_INSCRITAS(ByVal SqlConnection As SqlConnection, ByVal carrera As String, ByVal plan_estudios As Short, ByVal TIPO_APLICACION As APLICACION, ByVal cicloEscolarActual As Calcular_Ciclo_Periodo.CicloEscolar, ByVal cicloEscolarinscripcion As Calcular_Ciclo_Periodo.CicloEscolar, ByVal generacion As Short, ByVal CLAVE_ALUMNO As String, ByVal int_ultimo_plan As Short, ByVal DS_kardex As DataSet, ByVal list_mat_electivas_opcion As ArrayList, ByVal DT_MateriasxPlanEstudios As DataTable, ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, ByVal list_matrevalidadas As ArrayList, ByVal obj_proceso_realizar As PROCESO_REALIZAR, ByVal list_mat_preinscritas As ArrayList, ByRef bandera_preinscritas_autorizadas As Short, ByVal list_materias As ArrayList, ByVal esWin As Boolean, ByRef DS_PreInscritas As DataSet) As ArrayList

        Dim list_matpreinscritas As ArrayList = Nothing

        If (TIPO_APLICACION = APLICACION.Dll_Autentica) Or (TIPO_APLICACION = APLICACION.Win_Autentica) Then
            ' Authentication clients run the query when the cycle or the period differs between the
            ' current and inscription cycles; otherwise DS_PreInscritas keeps whatever the caller
            ' passed in.
            If (Not cicloEscolarActual.Ciclo = cicloEscolarinscripcion.Ciclo) OrElse (Not cicloEscolarActual.Periodo = cicloEscolarinscripcion.Periodo) Then
                ' Example: if the current cycle and the inscription cycle share both Ciclo and
                ' Periodo, the authentication clients make no query and use the data set the
                ' caller supplied.
                DS_PreInscritas = Consulta_Materias_Pre_Inscritas_BD(CLAVE_ALUMNO, cicloEscolarinscripcion, SqlConnection, plan_estudios, carrera, generacion)
            End If
        Else
            ' Every other application type always queries the inscription cycle and replaces the
            ' caller's data set.
            DS_PreInscritas = Consulta_Materias_Pre_Inscritas_BD(CLAVE_ALUMNO, cicloEscolarinscripcion, SqlConnection, plan_estudios, carrera, generacion)
        End If

        ' Tables(0) needs at least one row. Tables(3) is passed on as the key and type table, so
        ' the result must contain at least four tables or the indexer throws.
        If (DS_PreInscritas IsNot Nothing) AndAlso (DS_PreInscritas.Tables IsNot Nothing) AndAlso (DS_PreInscritas.Tables(0).Rows.Count > 0) AndAlso (DS_PreInscritas.Tables.Count > 0) Then
            list_matpreinscritas = Regresa_Lista_Materias_PreInscritas(DS_PreInscritas.Tables(0), int_ultimo_plan, carrera, DS_kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan_estudios, generacion, list_mat_revalidadas_encontrada, [error], CLAVE_ALUMNO, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, obj_proceso_realizar, list_mat_preinscritas, bandera_preinscritas_autorizadas, list_materias, esWin, DS_PreInscritas.Tables(3))
        End If

        ' Stays Nothing when no data set is available or its first table is empty.
        Return list_matpreinscritas

    End Function


    ''' <summary>
    ''' Funcion que genera listas de materias especificas
    ''' para el proceso de preinscripcion
    ''' </summary>
    ''' <param name="DT">Tabla de consulta de materias preinscritas</param>
    ''' <returns>Lista de materias_preinscritas</returns>
    Public Function Regresa_Lista_Materias_PreInscritas(ByRef DT As DataTable, ByVal int_ultimo_plan As Short, ByVal carrera As String, ByVal DS_Kardex As DataSet, _
                             ByVal list_mat_electivas_opcion As ArrayList, ByVal DT_MateriasxPlanEstudios As DataTable, _
                             ByVal plan As Short, ByVal generacion As Short, _
                             ByVal list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String, _
                             ByVal str_clave As String, ByVal cicloEscolarinscripcion As Calcular_Ciclo_Periodo.CicloEscolar, _
                             ByVal list_matrevalidadas As ArrayList, ByVal SqlConnection As SqlConnection, ByVal obj_proceso_realizar As PROCESO_REALIZAR, _
                             ByVal list_mat_preinscritas As ArrayList, ByRef bandera_preinscritas_autorizadas As Short, _
                             ByVal list_materias As ArrayList, ByVal esWin As Boolean, ByVal DT_ClavesxTiposMaterias As DataTable) As ArrayList
        'VERSION OPTIMIZADA 2.0
        '-------Inserta en la lista todas las materias altas encontradas en el kardex del alumno
        If (DT IsNot Nothing) Then
            ' The generator also receives the caller's pre-enrollment selection and list_materias.
            ' It can update bandera_preinscritas_autorizadas through the ByRef argument.
            Dim list_mat_preinscritas_encontradas As ArrayList
            'Revisa si el alumno esta inscribiendo (Selecciono materias a inscribir)
            list_mat_preinscritas_encontradas = Genera_lista_mat_pre_inscritas(DT, list_mat_preinscritas, bandera_preinscritas_autorizadas, list_materias, DT_ClavesxTiposMaterias)

            'Solo para los procesos de inscripcion o reinscripcion sustituir materias mezcladas

            Select Case (obj_proceso_realizar)
                ' Only these processes apply the revalidated-course step. For any other process,
                ' such as a drop, the generated list is returned as it is.
                Case PROCESO_REALIZAR.INSCRIBIR, PROCESO_REALIZAR.PREINSCRIBIR, PROCESO_REALIZAR.INSERTAR_KARDEX, PROCESO_REALIZAR.SIN_ESPECIFICAR, PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO, PROCESO_REALIZAR.INSCRIBIR_POSGRADO
                    'Inscripcion y/o Inicio de Ciclo
                    'Al insertar en el kardex todas las materias  se revisa si es una materia revalidada y
                    'se agrega a la revalidada que la ocasiono para el proceso de calificar

                    list_mat_preinscritas_encontradas = Actualiza_Revalidadas_lista_Materias_PreInscritas(list_mat_preinscritas_encontradas, int_ultimo_plan, carrera, DS_Kardex, list_mat_electivas_opcion, DT_MateriasxPlanEstudios, plan, generacion, DT, list_mat_revalidadas_encontrada, [error], str_clave, cicloEscolarinscripcion, list_matrevalidadas, SqlConnection, obj_proceso_realizar, esWin)
                    ' A non-empty error returns the partial list at once. On this path DT is not
                    ' disposed.
                    If ([error] <> "") Then
                        Return list_mat_preinscritas_encontradas
                    End If
            End Select

            '-------Destruye objeto Data table------------------------------
            If (DT IsNot Nothing) Then
                ' The table is disposed before the list is returned. Since the caller passed a
                ' DataSet table, that DataSet's table is the one disposed.
                DT.Dispose()
                DT = Nothing
            End If

            Return list_mat_preinscritas_encontradas
        End If
        ' Reached only when DT is Nothing.
        Return Nothing
    End Function

#End Region


End Class
