' Validation helpers for pre-enrolling or enrolling a student in study-plan subjects, all part of
' the partial ForAll class. Some methods query SQL Server through the caller's SqlConnection for
' pending kardex subjects, linked laboratories or the professor of an inscribed group, and turn
' the results into Spanish messages or DataTables. Others only scan in-memory ArrayLists of
' inscribed, pre-inscribed or revalidated subjects. Existira_Materia_Vs_PlanEstudios4 builds the
' plan list and passes the matching plan's level range to Validar_Rango_Niveles_PlanEstudios,
' which picks the VALIDA_NIVEL_PLAN_ESTUDIO outcome. Outcomes and messages reach the caller
' through return values and ByRef arguments such as error strings and mostrarMensaje flags.
Imports System.Security.Cryptography
Imports system.Drawing
Imports System.Drawing.Color
Imports System.Drawing.Printing
Imports System.Drawing.Bitmap
Imports System.Drawing.Drawing2D
Imports System.Drawing.Graphics
Imports System.Drawing.Imaging.ImageFormat
Imports System.Runtime.InteropServices
Imports Compartida.ForAll.INSCRIPCIONXCONSEJO
Imports Compartida.ForAll.MATERIA_MATRICULA


Partial Public Class ForAll

    ''' <summary>
    ''' Returns a blocking message naming every subject the student still has pending in this plan
    ''' and career, or "" when none are pending. It also records the pending keys as conditions for
    ''' clave_materia in lInscripcionxConsejoLocal.
    ''' </summary>
    Public Function Existen_Materias_Pendiendtes_Ultimo_Nivel_TE(ByVal clave_unica As String, ByVal sqlconexion As SqlClient.SqlConnection, ByVal clave_materia As String, ByVal plan As String, ByVal carrera As String, ByVal generacion As Int16, ByRef lInscripcionxConsejoLocal As ArrayList, ByVal claveMateriaRev As String) As String
        Dim sqlAdaptador As SqlClient.SqlDataAdapter
        Dim dt As New DataTable
        Dim nombremateria As String = ""
        ' Selects the distinct name and key of each kardex subject for the student, plan and
        ' career that has no approved record. The subject being validated is excluded. The LEFT
        ' JOIN keeps kardex keys even when Materias has no matching row.
        Dim sql As String = " select distinct m.nombre, k.clave_materia  " & _
                               "from kardex k left join Materias m on k.clave_materia = m.clave_materia " & _
                                " where clave_unica = @clave_unica" & _
                                " and k.cve_plan_estudios = @plan" & _
                                " and k.cve_carrera = @carrera " & _
                                "and k.clave_materia not in (select distinct clave_materia "
        ' The plan and career filters in this subquery use the outer alias k, so each outer row is
        ' compared against approved ('A') records of the same generation for its own plan and
        ' career.
        sql &= " from kardex  where clave_unica = @clave_unica and estado_materia = 'A'" & _
               " and k.cve_plan_estudios = @plan" & _
                                " and k.cve_carrera = @carrera and generacion = @generacion" & _
                                ") " & _
                                " and k.clave_materia <> @clave_materia"
        sqlAdaptador = New SqlClient.SqlDataAdapter(sql, sqlconexion)
        sqlAdaptador.SelectCommand.CommandType = CommandType.Text
        sqlAdaptador.SelectCommand.Parameters.AddWithValue("@clave_unica", clave_unica)
        sqlAdaptador.SelectCommand.Parameters.AddWithValue("@plan", plan)
        sqlAdaptador.SelectCommand.Parameters.AddWithValue("@carrera", carrera)
        sqlAdaptador.SelectCommand.Parameters.AddWithValue("@generacion", generacion)
        sqlAdaptador.SelectCommand.Parameters.AddWithValue("@clave_materia", clave_materia)
        Dim inscripcionCondicional As INSCRIPCIONXCONSEJO
        Try
            ' The connection is opened explicitly, so Fill leaves it open. It is closed on the
            ' rows path just below, or by the state check after the Try.
            sqlconexion.Open()
            sqlAdaptador.Fill(dt)
            ' A message is built only when pending rows exist; otherwise the result stays "".
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                sqlconexion.Close()
                If Not sqlAdaptador Is Nothing Then
                    sqlAdaptador.Dispose() : sqlAdaptador = Nothing
                End If
                nombremateria = ""
                If dt.Rows.Count > 0 Then
                    ' Names are joined with ", ". For example, rows "Álgebra" and "Física" give
                    ' "Álgebra, Física".
                    For i As Int16 = 0 To CShort(dt.Rows.Count - 1)
                        If nombremateria = "" Then
                            nombremateria = CType(dt.Rows.Item(i).Item("nombre"), String)
                        Else
                            nombremateria = nombremateria & ", " & dt.Rows.Item(i).Item("nombre")
                        End If
                        ' With a single pending row the record gets that row's clave_materia as its fourth
                        ' argument and no keys are inserted; with several rows the first creates
                        ' it with "" and every row's key, the first included, is added through
                        ' InsertalMateriasCondicionales.
                        If dt.Rows.Count = 1 Then
                            inscripcionCondicional = New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.FALTAN_MAT_PENDIENTES, CType(dt.Rows.Item(i).Item("clave_materia"), String), claveMateriaRev)
                        Else
                            If i = 0 Then
                                inscripcionCondicional = New INSCRIPCIONXCONSEJO(clave_materia, 0, TIPOSCONDICION.FALTAN_MAT_PENDIENTES, "", claveMateriaRev)
                                inscripcionCondicional.InsertalMateriasCondicionales(CType(dt.Rows.Item(i).Item("clave_materia"), String))
                            Else
                                inscripcionCondicional.InsertalMateriasCondicionales(CType(dt.Rows.Item(i).Item("clave_materia"), String))
                            End If
                        End If
                    Next
                    ' After the loop, the condition record and its list of conditional keys are
                    ' stored in the caller's list through Inserta_Actualiza_lInscripcionxConsejo.
                    inscripcionCondicional.Inserta_Actualiza_lInscripcionxConsejo(lInscripcionxConsejoLocal, inscripcionCondicional.Regresa_lMateriasCondicionales)
                End If

                ' Picks the singular wording for one pending subject and the plural wording for
                ' two or more.
                If dt.Rows.Count < 2 Then
                    nombremateria = "NO es posible pre-inscribirlo, es necesario que apruebes la Materia: " & vbNewLine & _
                     nombremateria
                Else
                    nombremateria = "NO es posible pre-inscribirlo, es necesario que apruebes las Materias: " & vbNewLine & _
                      nombremateria
                End If

                Return nombremateria
            Else
                nombremateria = ""
            End If
        Catch ex As Exception
            ' Any exception, including query or conversion failures, becomes this generic message
            ' instead of propagating.
            nombremateria = "Ocurrió un error al validar la Materia."
        End Try
        ' Covers the no-rows and exception paths, where the connection was not closed inside the
        ' Try.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If
        Return nombremateria
    End Function

    ''' <summary>
    ''' Runs the stored procedure ConsultarLaboratoriosAsociados for a subject, career and plan.
    ''' Returns the table only when it has rows. An empty result and a failure both return Nothing,
    ''' and only a failure fills errror, so the caller can tell them apart.
    ''' </summary>
    Function RetornaDetalleLaboratorio(claveMateria As String, carrera As String, plan As String, ByRef errror As String, ByVal sqlconexion As SqlClient.SqlConnection) As DataTable

        Try
            Dim sqlcomm As New SqlClient.SqlDataAdapter("ConsultarLaboratoriosAsociados", sqlconexion)
            Dim dt_laboratorios As New DataTable

            sqlcomm.SelectCommand.CommandType = CommandType.StoredProcedure
            ' The key and plan arrive as strings but are bound as Int parameters. ADO.NET converts
            ' them when the command runs, so non-numeric text throws and is reported through
            ' errror.
            sqlcomm.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5).Value = claveMateria
            sqlcomm.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3).Value = carrera
            sqlcomm.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4).Value = plan

            ' Fill opens a closed connection itself and closes it again afterwards.
            sqlcomm.Fill(dt_laboratorios)
            sqlcomm.Dispose()
            sqlconexion.Close()

            If dt_laboratorios IsNot Nothing AndAlso dt_laboratorios.Rows.Count > 0 Then
                Return dt_laboratorios
            Else
                Return Nothing
            End If

        Catch ex As Exception

            errror = ex.Message
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns the group key of the first inscribed subject whose plan key or revalidated key
    ''' equals claveMateria. Returns "" when nothing matches or the list is Nothing or empty.
    ''' </summary>
    Function BuscaGrupoMateriaInscrita(ByVal claveMateria As String, ByVal listMateriaInscrita As ArrayList) As String

        If Not listMateriaInscrita Is Nothing AndAlso listMateriaInscrita.Count > 0 Then
            For index As Int16 = 0 To CShort(listMateriaInscrita.Count - 1)
                If claveMateria = CType(listMateriaInscrita.Item(index), MAT_INSCRITAA).RegresaMateriaPlanEstudio OrElse _
                    claveMateria = CType(listMateriaInscrita.Item(index), MAT_INSCRITAA).RegresaMateriaRevalidada Then
                    Return CType(listMateriaInscrita.Item(index), MAT_INSCRITAA).Regresa_Clave_Grupo
                End If
            Next
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Looks up the group the student is inscribed in for the subject, then asks
    ''' ProfesoresMateriasHorario for that group's professor in the given cycle and period. Returns
    ''' "" when there is no group, no row, a NULL value or an error. Only an error sets errror.
    ''' </summary>
    Public Function BuscaProfesorMateriaInscrita(ByVal clave_ciclo_escolar As String, periodo As String, ByVal claveMateria As String, ByVal listMateriaInscrita As ArrayList, sqlconexion As SqlClient.SqlConnection,
                                                 ByRef errror As String) As String

        Dim grupo As String = BuscaGrupoMateriaInscrita(claveMateria, listMateriaInscrita)
        Dim profs As String = ""

        If grupo <> "" Then

            ' Uses a new connection built from the caller's connection string, so the caller's
            ' connection keeps its state.
            Using conc As New SqlClient.SqlConnection(sqlconexion.ConnectionString)

                Dim sqlquery As String = ""

                ' TOP 1 returns a single professor even if several rows match the subject, cycle,
                ' period and group.
                sqlquery &= vbNewLine & "            SELECT TOP 1 rpe_profesor "
                sqlquery &= vbNewLine & "            FROM ProfesoresMateriasHorario "
                sqlquery &= vbNewLine & "            WHERE "
                sqlquery &= vbNewLine & "                clave_materia = @clave_materia "
                sqlquery &= vbNewLine & "                AND clave_ciclo_escolar = @ciclo "
                sqlquery &= vbNewLine & "                AND periodo = @periodo "
                sqlquery &= vbNewLine & "                AND clave_grupo = @grupo"

                Using conm As New SqlClient.SqlCommand(sqlquery, conc)

                    conm.Parameters.AddWithValue("@clave_materia", claveMateria)
                    conm.Parameters.AddWithValue("@ciclo", clave_ciclo_escolar)
                    conm.Parameters.AddWithValue("@periodo", periodo)
                    conm.Parameters.AddWithValue("@grupo", grupo)

                    Try

                        conc.Open()

                        ' ExecuteScalar yields Nothing when no row matches and DBNull when the
                        ' column is NULL; both leave profs as "".
                        Dim val = conm.ExecuteScalar()

                        If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                            profs = val.ToString()
                        End If

                    Catch ex As Exception
                        errror = "No se pudo validar el profesor"
                    End Try

                End Using
            End Using
        End If

        Return profs

    End Function

    ''' <summary>
    ''' Returns a confirmation question when deleting would also drop advanced subjects, and ""
    ''' otherwise. The question is returned only for the first list item whose level equals
    ''' nivel_adelantada and whose key is not in the English table.
    ''' </summary>
    Function Valida_Permitir_Borrar_Materia(ByVal lista_materias As ArrayList, ByVal nivel_preinscrita As Int16, ByVal nivel_adelantada As Int16, ByVal nivel_a_llevar As Int16, ByVal DT_Ingles As DataTable, ByVal esInscripcion As Boolean) As String
        If Not lista_materias Is Nothing AndAlso lista_materias.Count > 0 Then
            ' The warning only applies when the pre-inscribed level equals the level to be taken;
            ' in any other case the method returns "".
            If nivel_preinscrita = nivel_a_llevar Then
                Dim Nivel As Int16
                Dim claveMateria As String
                ' esInscripcion decides the item type. True casts items to MAT_INSCRITAA; False
                ' casts them to MAT_PRE_INSCRITAA. The list must hold the matching type, or the
                ' cast throws.
                For index As Int16 = 0 To CShort(lista_materias.Count - 1)
                    If esInscripcion = True Then
                        Nivel = CType(lista_materias.Item(index), MAT_INSCRITAA).Regresa_Nivel
                        claveMateria = CType(lista_materias.Item(index), MAT_INSCRITAA).RegresaMateriaPlanEstudio
                    Else
                        Nivel = CType(lista_materias.Item(index), MAT_PRE_INSCRITAA).Nivel
                        claveMateria = CType(lista_materias.Item(index), MAT_PRE_INSCRITAA).ClaveMateriaPlan
                    End If
                    If Nivel = nivel_adelantada Then ' Tiene Materia Adelantada inscrita
                        ' English subjects found in DT_Ingles never trigger the warning.
                        If Not Valida_Clave_Ingles(claveMateria, DT_Ingles) Then
                            If nivel_preinscrita = nivel_a_llevar Then ' ultimo plan
                                If esInscripcion = True Then
                                    Return "Tiene materias adelantadas inscritas. Si elimina la inscripción actual,también se eliminarán las inscripciones de las materias adelantadas." & vbNewLine & _
                                   "¿Desea continuar?"
                                Else
                                    Return "Tiene materias adelantadas preinscritas. Si elimina la inscripción actual,también se eliminarán las preinscripciones de las materias adelantadas." & vbNewLine & _
                                  "¿Desea continuar?"
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Builds the student's plan list, finds the entry for the requested plan, adjusts the
    ''' pre-inscribed level by lective period, and delegates the decision to
    ''' Validar_Rango_Niveles_PlanEstudios. The plan list is handed back through lplanes.
    ''' </summary>
    Public Function Existira_Materia_Vs_PlanEstudios4(ByVal grado As Char, ByVal str_carrera As String, ByVal cicloEscolarInscripcion As Calcular_Ciclo_Periodo.CicloEscolar, ByRef periodo_lectivo As Char,
                                                     ByVal plan As Int16, ByRef ultimo_plan As Int16, ByVal clave_materia As String, ByRef mensaje As String, ByRef mostrarMensaje As Boolean, ByVal nivel_ultimo_plan As Int16,
                                                     ByVal DT_Plan_Estudios As DataTable, ByVal DT_Planes_Estudios As DataTable, ByVal DTIngles As DataTable,
                                                      ByRef lplanes As ArrayList, ByRef seAbriraPlanEstudios As Boolean, ByVal nivel_preinscrita As Int16, ByVal cadena As String, ByVal opcionPreinscripcion As OPCION_PREINSCRIPCION) As VALIDA_NIVEL_PLAN_ESTUDIO

        Dim estruct As Calcular_NivelPlanEstudios.calcular.Struct_Planes
        Dim objeto As New Calcular_NivelPlanEstudios.calcular
        Dim ajustarnivel As New Ajustar_Nivel.CAjustarNivel


        ' The computed list is also returned to the caller through the ByRef lplanes argument.
        lplanes = objeto.Iniciar2(cadena, grado, False, str_carrera, cicloEscolarInscripcion.Ciclo, cicloEscolarInscripcion.Periodo, periodo_lectivo, plan, DT_Plan_Estudios, DT_Planes_Estudios)


        ' With no plans computed there is no range to check, so the subject continues to the
        ' revalidation path.
        If lplanes Is Nothing OrElse lplanes.Count = 0 Then
            ' Sigue Revalidaciones
            Return VALIDA_NIVEL_PLAN_ESTUDIO.SIGUE_REVALIDACIONES
        End If

        ' Takes the first entry whose plan field equals the requested plan. Its level range,
        ' last-plan flag and lective period drive the checks that follow.
        estruct = lplanes.OfType(Of Calcular_NivelPlanEstudios.calcular.Struct_Planes).FirstOrDefault(Function(st) st.plan = plan)

        ' Converts the pre-inscribed level between the caller's periodo_lectivo and the plan's own
        ' period before comparing it with the plan's range.
        Dim nvl_pre_inscrita As Short = ajustarnivel.AjustaNivelxPeriodoLectivo(nivel_preinscrita, periodo_lectivo, estruct.periodoLectivo)
        Return Validar_Rango_Niveles_PlanEstudios(mostrarMensaje, mensaje, nvl_pre_inscrita, estruct.rango_niveles, estruct.ultimo_plan, clave_materia, DTIngles, grado, opcionPreinscripcion)

    End Function

    ''' <summary>
    ''' Decides whether a level fits a plan's range. mostrarMensaje is only ever set to True here,
    ''' so when no message applies the caller's value is left unchanged.
    ''' </summary>
    Private Function Validar_Rango_Niveles_PlanEstudios(ByRef mostrarMensaje As Boolean, ByRef mensajeMostrar As String, ByVal nivelPreinscrita As Short, ByVal rangoNiveles As Point, ByVal ultimoPlan As Boolean,
                                          ByVal claveMateria As String, ByVal DTIngles As DataTable, ByVal grado As String, ByVal opcionPreinscripcion As OPCION_PREINSCRIPCION) As VALIDA_NIVEL_PLAN_ESTUDIO

        ' Grades outside this list are rejected before any range check.
        Dim ls_grados As String() = {"L", "M", "E", "D", "T"}
        If Not ls_grados.Contains(grado) Then
            mostrarMensaje = True
            mensajeMostrar = "El Grado del Alumno, no esta validado"
            Return VALIDA_NIVEL_PLAN_ESTUDIO.NO_VALIDO
        End If

        ' rangoNiveles.Y, es Nivel Máximo, en punto.
        Dim nvl_max As Short = CShort(rangoNiveles.Y)

        ' The revalidation option skips the range checks but runs after the grade check, so an
        ' invalid grade still returns NO_VALIDO.
        If opcionPreinscripcion = OPCION_PREINSCRIPCION.REVALIDACION Then
            Return VALIDA_NIVEL_PLAN_ESTUDIO.SIGUE_REVALIDACIONES
        End If

        ' On the last plan only the maximum matters. With maximum 6, a level of 7 for a
        ' non-English subject gives NO_VALIDO with the warning; an English subject at level 7
        ' stays ES_VALIDO.
        If ultimoPlan Then
            If nivelPreinscrita > nvl_max AndAlso Not Valida_Clave_Ingles(claveMateria, DTIngles) Then
                mostrarMensaje = True
                mensajeMostrar = AVISO_NO_ABRIRA_PLAN
                Return VALIDA_NIVEL_PLAN_ESTUDIO.NO_VALIDO
            Else
                Return VALIDA_NIVEL_PLAN_ESTUDIO.ES_VALIDO
            End If

        Else
            ' rangoNiveles.X, es Nivel Mínimo, en punto.
            Dim nvl_min As Short = CShort(rangoNiveles.X)

            ' On other plans, a level at or above the minimum, or the CLAVE_PLAN option, is
            ' accepted. With range (3,6): level 7 returns ES_VALIDO but sets the warning, level 4
            ' returns ES_VALIDO silently, and level 2 with CLAVE_PLAN returns ES_VALIDO.
            If nivelPreinscrita >= nvl_min OrElse opcionPreinscripcion = OPCION_PREINSCRIPCION.CLAVE_PLAN Then
                If nivelPreinscrita > nvl_min Then
                    If nivelPreinscrita > nvl_max Then
                        mostrarMensaje = True
                        mensajeMostrar = AVISO_NO_ABRIRA_PLAN
                    End If
                End If

                Return VALIDA_NIVEL_PLAN_ESTUDIO.ES_VALIDO

            Else
                ' A level below the minimum without the CLAVE_PLAN option, such as 2 with range
                ' (3,6), is sent to revalidation.
                Return VALIDA_NIVEL_PLAN_ESTUDIO.SIGUE_REVALIDACIONES

            End If

        End If

    End Function

    ''' <summary>
    ''' Reports whether any MAT_REV_USADAA in the list has a revalidated key equal to clave_materia.
    ''' A Nothing or empty list gives False.
    ''' </summary>
    Function Busca_Materia_Revalidada_encontrada(ByVal clave_materia As String, ByVal list_mat_revalidadas_encontrada As ArrayList) As Boolean
        Dim mat_rev_usadas As MAT_REV_USADAA

        If Not list_mat_revalidadas_encontrada Is Nothing AndAlso list_mat_revalidadas_encontrada.Count > 0 Then
            For i As Int16 = 0 To CShort(list_mat_revalidadas_encontrada.Count - 1)
                mat_rev_usadas = CType(list_mat_revalidadas_encontrada.Item(i), MAT_REV_USADAA)
                If mat_rev_usadas.CLaveRevalidada = clave_materia Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False only when the subject's state is SDE; every other state returns True and
    ''' leaves the ByRef arguments untouched. For SDE, mostrar_mensaje is cleared, and errore is
    ''' filled only when the pre-inscription is not automatic.
    ''' </summary>
    Function Esta_Materia_SDE2(ByVal obj_edo_materia As ForAll.EDOMATERIAS, ByRef mostrar_mensaje As Boolean, ByVal preinscribir_automatico As Boolean, ByRef errore As String) As Boolean
        If obj_edo_materia = ForAll.EDOMATERIAS.SDE Then
            mostrar_mensaje = False
            If preinscribir_automatico = False Then errore = "NO puede Pre-Inscribir la Materia, agotó las oportunidades de cursarla"
            Return False ' no la puede volver a cursar 
        End If
        Return True
    End Function

End Class
