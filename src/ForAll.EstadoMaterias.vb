' Works out a subject's state code for a student's enrollment by combining the DS_Kardex rows of
' grades, the ArrayList of inscribed subjects and the revalidation lists. Regresa_Edo_Materia
' first asks EstaMateriaInscrita whether the subject is inscribed, then
' ObtenerEstadoMateriaCursada, which tries the approved reading of the kardex rows and only then
' the failed one, and last searches the revalidations. Esta_materia_Inscrita and
' Regresa_Edo_Materia_no_existia_preinscrita follow a similar order with index loops and a GoTo.
' The ArrayLists are shared, caller-owned state: inscribed entries get marked used, revalidations
' are rewritten and entries removed in place. Helpers add keys to a list without duplicates,
' remove a subject from a chosen list, and check by SQL whether a subject's name marks it as
' elective or optional.
#Region " Librerias "

Imports System.Data.SqlClient

#End Region

Partial Public Class ForAll

#Region " Metodos Publicos "



#Region "Funciones del Proceso de Servicio Social"

    ''' <summary>
    ''' Returns True when the Materias table holds a row with this subject key whose name starts
    ''' with one of the elective or optional prefixes. It returns False when there is no such row
    ''' and when any exception is raised.
    ''' </summary>
    Private Function Es_Optativa_o_Complementaria_TE(ByVal sqlconection As SqlConnection, ByVal clave_materia As String) As Boolean
        Dim dt_materias As New DataTable
        ' The subject key is bound as a parameter and COUNT(*) always yields one row, so
        ' Rows(0)(0) is the number of matching subjects.
        Dim str_sql As String = "select count(*) from Materias where (nombre like 'OPTATIVA LIBRE%'  or nombre Like 'ELECTIVA COMPLEMENTARIA%' or nombre like 'ELECTIVA LIBRE%'  or nombre like 'ELECTIVA DE PROFUNDIZACION%' or nombre like 'ELECTIVO%') and clave_materia = @clave_materia"
        Dim da_materias As New SqlDataAdapter(str_sql, sqlconection)
        da_materias.SelectCommand.CommandType = CommandType.Text
        da_materias.SelectCommand.Parameters.AddWithValue("@clave_materia", clave_materia)

        Try
            ' The connection is opened here and closed after the Fill, so it must be closed on
            ' entry, because SqlConnection.Open raises an exception on a connection that is
            ' already open.
            sqlconection.Open()
            da_materias.Fill(dt_materias)
            sqlconection.Close()

            ' A count of 1 or more, for example 1 for an elective key, returns True; a count of 0
            ' falls through to the False path.
            If Not dt_materias Is Nothing AndAlso dt_materias.Rows.Count > 0 AndAlso dt_materias.Rows(0)(0) > 0 Then
                da_materias.Dispose()
                dt_materias = Nothing
                Return True
            End If

            da_materias.Dispose()
            sqlconection.Close()
        Catch ex As Exception

        End Try

        ' Every path that does not return True ends here, including the empty Catch, so the
        ' adapter is disposed and the connection closed before False comes back.
        da_materias.Dispose()
        sqlconection.Close()
        Return False
    End Function

#End Region


#Region " Estado de materia busqueda en lista materias inscritas "


    '29AGO2014
    '10AGO2016
    Public Function Esta_materia_Inscrita(ByVal list_matinscritas As ArrayList, ByVal str_clave As String, ByRef edo_materia_inscripcion As EDO_INSCRIPCION, _
                                           ByVal list_mat_revalidadas_encontrada As ArrayList) As EDOMATERIAS


        ' Scans the inscribed list in order and stops at the first entry matched by plan key or by
        ' the revalidation pairing. It marks that entry used, copies its inscription state into
        ' the ByRef argument and returns CUR or REV_CUR.
        Dim materiaInscrita As MAT_INSCRITAA = Nothing
        Dim band_mat_encontrada As Boolean = False
        ' A match by plan key outside the revalidation modalities keeps this starting value, so
        ' CUR is returned.
        Dim estado As EDOMATERIAS = EDOMATERIAS.CUR


        If Not list_matinscritas Is Nothing Then
            Dim cont_lmatinscritas As Short
            For cont_lmatinscritas = 0 To list_matinscritas.Count - 1
                materiaInscrita = list_matinscritas.Item(cont_lmatinscritas)

                ' The plan key is compared first; the revalidation test runs only for entries
                ' whose plan key differs.
                If str_clave = materiaInscrita.RegresaMateriaPlanEstudio() Then
                    band_mat_encontrada = True

                    If materiaInscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.REV_NORMAL OrElse materiaInscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.REV_TEMPORAL Then
                        estado = EDOMATERIAS.REV_CUR
                    End If
                Else
                    ' Se revisa si es materia revalidada.
                    If Existe_Materia_lmaterias_revalidadas2(str_clave, list_mat_revalidadas_encontrada, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, materiaInscrita) = True Then
                        ' A key paired with this entry among the revalidations found, in state CUR
                        ' or REV_CUR, counts as inscribed through revalidation.
                        band_mat_encontrada = True
                        estado = EDOMATERIAS.REV_CUR
                    End If
                End If

                If band_mat_encontrada = True Then
                    materiaInscrita.MarcaUsada()

                    ' The marked entry is written back at its own index, so later lookups over the
                    ' same list see it as used.
                    list_matinscritas(cont_lmatinscritas) = materiaInscrita
                    edo_materia_inscripcion = materiaInscrita.Regresa_Edo_Inscripcion()
                    Return estado
                End If
            Next
        End If


        ' Also reached when the list is Nothing; edo_materia_inscripcion is then left as the
        ' caller passed it.
        Return EDOMATERIAS.NOC  ' Todavia no ha cursado la materia
    End Function


    '29AGO2014
    Public Function Regresa_Edo_Materia_no_existia_preinscrita(ByVal str_clave_materia As String, ByVal DS_Kardex As DataSet, ByRef list_matinscritas As ArrayList, _
                                                               ByVal clave_tipo_materia As TIPOS_MATERIAS, ByVal list_matrevalidadas As ArrayList, ByRef list_mat_preinscritas As ArrayList, _
                                                               ByRef obj_estado_inscripcion As ForAll.EDO_INSCRIPCION, ByVal str_ciclo_actual As String, ByVal str_ciclo_inscripcion As String, _
                                                               ByVal str_periodo_actual As String, ByVal str_periodo_inscripcion As String, ByVal obj_proceso_realizar As PROCESO_REALIZAR, _
                                                               ByRef list_mat_revalidadas_encontrada As ArrayList, ByRef list_mat_preinscritas_inicial As ArrayList, ByRef list_mat_preinscritasxsesion As ArrayList) As EDOMATERIAS


        ' PCU is the default result, and it is returned unchanged when DS_Kardex is Nothing.
        Dim estado_materia As EDOMATERIAS = EDOMATERIAS.PCU
        Dim band_mat_reprobada As Boolean = False

        Dim str_ciclo_reprobada As String = ""
        Dim str_periodo_reprobada As String = ""

        '20050920 CORRECCION entre 2002 - 2005
        If obj_proceso_realizar = ForAll.PROCESO_REALIZAR.INSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR_POSGRADO Then
            Dim edo_materia_inscrita As EDOMATERIAS = EDOMATERIAS.NOC
            If edo_materia_inscrita = EDOMATERIAS.CUR OrElse edo_materia_inscrita = EDOMATERIAS.REV_CUR Then
                If str_ciclo_actual = str_ciclo_inscripcion AndAlso str_periodo_actual = str_periodo_inscripcion Then
                    Return edo_materia_inscrita
                End If
            End If
            estado_materia = EDOMATERIAS.PCU
        End If

        Dim estado_mat_reprobada = EDOMATERIAS.NOC
        Dim tmatricula_reprobada As TIPOEXAMEN = ForAll.TIPOEXAMEN.DESCONOCIDO

        ' Revisa si la materia fue aprobada
        If Not DS_Kardex Is Nothing Then
            Dim cont_kardex As Short

            ' Every kardex row is visited, but only rows whose clave_materia equals the requested
            ' key are evaluated, so Tables(0) must exist and that column must be non-null.
            For cont_kardex = 0 To DS_Kardex.Tables(0).Rows.Count - 1
                If CStr(DS_Kardex.Tables(0).Rows(cont_kardex).Item("clave_materia")) = str_clave_materia Then
                    ' Any non-NOC result from Esta_materia_Aprobada ends the search at once.
                    ' Otherwise estado_materia becomes NOC, so a matched but neither approved nor
                    ' failed subject returns NOC at the end.
                    estado_materia = Esta_materia_Aprobada(cont_kardex, DS_Kardex, str_clave_materia, str_ciclo_reprobada, str_periodo_reprobada)
                    If estado_materia <> EDOMATERIAS.NOC Then
                        Return estado_materia
                    End If
                    ' The cycle, period and exam type left in the locals after this call drive the
                    ' cycle comparisons below.
                    estado_mat_reprobada = Me.Esta_materia_Reprobada(cont_kardex, DS_Kardex, str_clave_materia, str_ciclo_reprobada, str_periodo_reprobada, tmatricula_reprobada)
                    If estado_mat_reprobada = EDOMATERIAS.REP OrElse estado_mat_reprobada = EDOMATERIAS.SDE Then
                        ' Modificado 2015_08_10
                        '"SDE", "3ER INTENTO DE REPROBACION DE MATERIA"
                        If Me.CicloEscolar_Menor(str_ciclo_actual, str_periodo_actual, str_ciclo_reprobada, str_periodo_reprobada) Then
                            ' A REP or SDE state is taken over only when CicloEscolar_Menor holds
                            ' for the current and the failed cycle-period; otherwise
                            ' estado_materia stays NOC.
                            estado_materia = estado_mat_reprobada
                        End If
                    End If
                    If estado_materia <> EDOMATERIAS.NOC Then
                        ' SDE returns straight away, so the cycle checks below apply only to REP.
                        If estado_materia = EDOMATERIAS.SDE Then
                            ' Modificado 2015_08_10
                            ' Proceso de Baja de Calificacion de Examen Extraordinario por 2 veces.
                            Return estado_materia ' Ya no la pueden inscribir.
                        End If

                        ' A failure in the current cycle-period counts only when its exam type is
                        ' not REGU. Otherwise the CicloEscolar_Menor test is applied again, and
                        ' the remaining case continues at the label marked as failed.
                        If str_ciclo_reprobada = str_ciclo_actual AndAlso str_periodo_reprobada = str_periodo_actual AndAlso tmatricula_reprobada <> ForAll.TIPOEXAMEN.REGU Then
                            ' Se reprobo en su ciclo escolar y no fue examen ordinario
                            Return estado_materia
                        ElseIf Me.CicloEscolar_Menor(str_ciclo_actual, str_periodo_actual, str_ciclo_reprobada, str_periodo_reprobada) Then
                            ' Se reprobo en un ciclo anterior al que se pretende inscribir.
                            Return estado_materia
                        Else
                            ' Es un ciclo posterior al que se esta inscribiendo. 20090414 Por la ERROR 303 Los ciclos son menores.
                            ' Se debe permitir modificar esta materia.
                            band_mat_reprobada = True
                            ' With estado_materia set to REP and the flag on, the jump reaches the
                            ' first test below and returns RC2. For example, a subject failed in a
                            ' later cycle-period is reported as RC2.
                            GoTo Es_Materia_a_Reinscribir
                        End If
                    End If
                End If
            Next

            ' This block is entered when no matching kardex row moved estado_materia away from
            ' PCU, or by the jump above.
            If estado_materia = EDOMATERIAS.PCU Then
Es_Materia_a_Reinscribir:
                If estado_materia <> EDOMATERIAS.NOC Then
                    If band_mat_reprobada = True Then
                        ' Es Materia Reprobada y esta cargada ya la pone como Reprobada para que se modifique.
                        Return EDOMATERIAS.RC2
                    End If

                    ' PCU is returned here only when the current cycle-period equals the
                    ' inscription one. Otherwise control reaches the final Return, which also
                    ' yields PCU.
                    If str_ciclo_actual = str_ciclo_inscripcion AndAlso str_periodo_actual = str_periodo_inscripcion Then
                        ' Esta inscribiendo en el ciclo-periodo actual de la materia.
                        Return estado_materia
                    End If
                Else

                    If band_mat_reprobada = True Then
                        ' Es Materia Reprobada y dada de baja en el sistema por ser del mismo ultimo CICLO-PERIODO
                        Return EDOMATERIAS.REP
                    Else
                        ' Revisa si es una materia revalidada.
                        Dim mat_revalidada As MAT_REVALIDADAA
                        Dim cont_lmat_revalidada As Short

                        ' Each revalidation is matched on either its taken key or its revalidated
                        ' key, and the inscribed list is then searched for an entry in a
                        ' revalidation modality that carries either of the two keys.
                        For cont_lmat_revalidada = 0 To list_matrevalidadas.Count - 1
                            mat_revalidada = list_matrevalidadas.Item(cont_lmat_revalidada)

                            If mat_revalidada.MateriaLlevada = str_clave_materia OrElse mat_revalidada.MateriaRevalidada() = str_clave_materia Then

                                ' Como la encontro. Revisa si fue revalidada y la tienen ya inscrita
                                Dim materiaInscrita As MAT_INSCRITAA
                                Dim cont_mat_inscritas As Short

                                For cont_mat_inscritas = 0 To list_matinscritas.Count - 1
                                    materiaInscrita = list_matinscritas.Item(cont_mat_inscritas)

                                    If (materiaInscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.REV_NORMAL OrElse materiaInscrita.RegresaTipoModalidad = TIPO_MODALIDAD_PRE.REV_TEMPORAL) AndAlso _
                                        (mat_revalidada.MateriaLlevada = materiaInscrita.RegresaMateriaPlanEstudio() OrElse mat_revalidada.MateriaRevalidada = materiaInscrita.RegresaMateriaPlanEstudio()) Then

                                        If band_mat_reprobada = True Then
                                            ' Es Materia Reprobada y esta cargada ya la pone como Reprobada para que se modifique.
                                            Return EDOMATERIAS.RC2
                                        End If

                                        ' The inscribed, pre-inscribed and found-revalidation
                                        ' lists are updated to the revalidated key before REV_CUR
                                        ' is returned, so these lists change even though the
                                        ' return value alone does not show it.
                                        Actualiza_ClaveMateria_Revalidada(str_clave_materia, mat_revalidada.MateriaLlevada, obj_estado_inscripcion, list_matinscritas, list_mat_preinscritas, list_mat_revalidadas_encontrada, list_mat_preinscritas_inicial, list_mat_preinscritasxsesion, clave_tipo_materia, mat_revalidada.Incluyente)

                                        'LE ASIGNA EL ESTADO CUR = PARA QUE NO COBRE NINGUNA MATERIA
                                        Return EDOMATERIAS.REV_CUR
                                    End If
                                Next
                            End If
                        Next
                    End If

                    If band_mat_reprobada = False Then
                        ' A subject with no approval or failure falls back to its type: NOB for an
                        ' obligatory type, NOP for an optional one.
                        If Es_Obligatoria(clave_tipo_materia, False) = True Then
                            Return EDOMATERIAS.NOB
                        End If
                        If Es_Optativa(clave_tipo_materia) = True Then
                            Return EDOMATERIAS.NOP
                        End If
                    End If
                End If
            End If
        End If

        ' PCU when the kardex is Nothing or the key has no rows and no earlier branch returned;
        ' NOC when rows matched but none decided the state.
        Return estado_materia
    End Function

    '29AGO2014
    Public Function EstaMateriaInscrita(list_matinscritas As System.Collections.ArrayList, _
                                        claveMateria As String, list_mat_revalidadas_encontrada As ArrayList, _
                                        ByRef edo_materia_inscripcion As EDO_INSCRIPCION, _
                                        ByRef estado As EDOMATERIAS) As EDOMATERIAS

        ' Same lookup as Esta_materia_Inscrita, using For Each. The state is given both as the
        ' return value and through the ByRef estado, and both hold the same value on every path.
        Dim materiaInscrita As MAT_INSCRITAA = Nothing
        Dim band_mat_encontrada As Boolean = False

        ' Reset first, so a caller's earlier value never survives a Nothing list or a miss.
        estado = EDOMATERIAS.NOC

        If (list_matinscritas Is Nothing) Then
            Return EDOMATERIAS.NOC
        End If

        For Each materia_inscritaA As MAT_INSCRITAA In list_matinscritas
            materiaInscrita = materia_inscritaA

            ' A plain key match gives CUR, raised to REV_CUR when the entry's modality is
            ' REV_NORMAL or REV_TEMPORAL.
            If (claveMateria = materiaInscrita.RegresaMateriaPlanEstudio()) Then
                estado = EDOMATERIAS.CUR

                band_mat_encontrada = True
                If materiaInscrita.RegresaTipoModalidad() = TIPO_MODALIDAD_PRE.REV_NORMAL OrElse _
                   materiaInscrita.RegresaTipoModalidad() = TIPO_MODALIDAD_PRE.REV_TEMPORAL Then

                    estado = EDOMATERIAS.REV_CUR
                End If
            Else
                ' Se revisa si es materia revalidada.
                If (Existe_Materia_lmaterias_revalidadas2(claveMateria, list_mat_revalidadas_encontrada, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, materiaInscrita) = True) Then
                    ' The else branch runs only for entries whose plan key differs, and it depends
                    ' on the pairing recorded in list_mat_revalidadas_encontrada.
                    band_mat_encontrada = True
                    estado = EDOMATERIAS.REV_CUR
                End If
            End If

            If band_mat_encontrada Then
                materiaInscrita.MarcaUsada()

                ' IndexOf finds the first entry equal to the current item. ArrayList's indexer
                ' changes the list's version, so the Return right after is what keeps the For Each
                ' from advancing on a modified list.
                list_matinscritas(list_matinscritas.IndexOf(materia_inscritaA)) = materiaInscrita
                edo_materia_inscripcion = materiaInscrita.Regresa_Edo_Inscripcion()
                Return estado
            End If
        Next

        Return EDOMATERIAS.NOC  ' Todavia no ha cursado la materia
    End Function

    ''' <summary>
    ''' Approval wins over failure: the failed reading runs only when no approved row set a state.
    ''' When neither applies, estado stays NOC and ciclo, periodo and claveTipoExamen keep their
    ''' incoming values.
    ''' </summary>
    Public Sub ObtenerEstadoMateriaCursada(ByVal registros As DataRow(), ByRef ciclo As String, ByRef periodo As String, _
                                           ByRef claveTipoExamen As TIPOEXAMEN, ByRef estado As EDOMATERIAS)
        estado = EDOMATERIAS.NOC

        ObtenerInformacionAprobada(registros, ciclo, periodo, claveTipoExamen, estado)

        If estado = EDOMATERIAS.NOC Then
            ObtenerInformacionReprobada(registros, ciclo, periodo, claveTipoExamen, estado)
        End If
    End Sub

    Private Sub ObtenerInformacionAprobada(ByVal registros As DataRow(), ByRef ciclo As String, ByRef periodo As String, _
                                           ByRef claveTipoExamen As TIPOEXAMEN, ByRef estado As EDOMATERIAS)
        ' Only the first row whose estado_materia is "A" is used; a null estado_materia does not
        ' match "A".
        Dim registroAprobada As DataRow = registros.Where(Function(r) r.Field(Of String)("estado_materia") = "A").FirstOrDefault()

        If registroAprobada Is Nothing Then
            Return
        End If

        ciclo = CStr(registroAprobada("clave_ciclo_escolar"))
        periodo = CStr(registroAprobada("periodo"))
        ' The cycle, period and exam type of the approved row are passed back to the caller.
        claveTipoExamen = CType(CShort(registroAprobada("clave_tipo_examen")), TIPOEXAMEN)

        ' Field(Of Decimal) requires both columns to hold Decimal values; a null or another type
        ' raises an exception.
        Dim numeroOportunidad As Integer = Convert.ToInt32(registroAprobada.Field(Of Decimal)("numero_oportunidad"))
        Dim tipoExamen As Integer = Convert.ToInt32(registroAprobada.Field(Of Decimal)("clave_tipo_examen"))

        ' Opportunity 1 with ORDINARIO, EXTRA, TITULO, ACREDITACION or DOC_OFICIAL gives AP1.
        ' Opportunity 2 with ORDINARIO, EXTRA or TITULO gives AP2. Every other pair gives AP3, for
        ' example opportunity 2 with ACREDITACION or opportunity 3 with ORDINARIO.
        If numeroOportunidad = 1 AndAlso {ForAll.TIPOEXAMEN.ORDINARIO, ForAll.TIPOEXAMEN.EXTRA, ForAll.TIPOEXAMEN.TITULO, ForAll.TIPOEXAMEN.ACREDITACION, ForAll.TIPOEXAMEN.DOC_OFICIAL}.Contains(CType(tipoExamen, TIPOEXAMEN)) Then
            estado = EDOMATERIAS.AP1
        ElseIf numeroOportunidad = 2 AndAlso {ForAll.TIPOEXAMEN.ORDINARIO, ForAll.TIPOEXAMEN.EXTRA, ForAll.TIPOEXAMEN.TITULO}.Contains(CType(tipoExamen, TIPOEXAMEN)) Then
            estado = EDOMATERIAS.AP2
        Else
            estado = EDOMATERIAS.AP3
        End If
    End Sub

    Private Sub ObtenerInformacionReprobada(ByVal registros As DataRow(), ByRef ciclo As String, ByRef periodo As String, _
                                            ByRef claveTipoExamen As TIPOEXAMEN, ByRef estado As EDOMATERIAS)
        ' indiceReprobada starts at -1, so the row details are copied only when a failed row index
        ' is left in it.
        Dim numeroReprobadas As Short = 0
        Dim numeroOportunidad As Short = 0
        Dim indiceReprobada As Short = -1
        Dim cont_registros As Short

        For cont_registros = 0 To registros.Length - 1
            ' Every row, with its index, goes to CalculaNumeroOportunidadReprobadas; the counters
            ' read after the loop are whatever it leaves in these locals.
            CalculaNumeroOportunidadReprobadas(cont_registros, registros(cont_registros), numeroReprobadas, numeroOportunidad, indiceReprobada)
        Next

        ' 0 failures gives NOC and returns with the outputs untouched, 1 gives REP, and 2 or more
        ' give SDE.
        Select Case numeroReprobadas
            Case 0
                estado = EDOMATERIAS.NOC
                Return
            Case 1
                estado = EDOMATERIAS.REP
            Case Else
                estado = EDOMATERIAS.SDE
        End Select

        If Not indiceReprobada < 0 Then
            ' The cycle, period and exam type come from the single row at indiceReprobada.
            With registros(indiceReprobada)
                ciclo = .Item("clave_ciclo_escolar").ToString()
                periodo = .Item("periodo").ToString()
                claveTipoExamen = CType(CInt(.Item("clave_tipo_examen")), TIPOEXAMEN)
            End With
        End If
    End Sub

    Public Function Regresa_Edo_Materia(ByVal claveMateria As String, ByVal DS_Kardex As DataSet, ByRef lMateriasInscritas As ArrayList, _
                                        ByVal claveTipoMateria As Short, ByVal list_matrevalidadas As ArrayList, ByRef list_mat_preinscritas As ArrayList, _
                                        ByRef estadoInscripcion As EDO_INSCRIPCION, ByVal procesoRealizar As PROCESO_REALIZAR, _
                                        ByRef ciclo As String, ByRef periodo As String, ByRef lRevalidadasEncontradas As ArrayList, _
                                        ByVal cicloInscripcion As String, ByVal periodoInscripcion As String, _
                                        ByVal cicloActual As String, ByVal periodoActual As String, ByVal str_carrera As String, _
                                        ByRef list_mat_preinscritas_inicial As ArrayList, ByRef list_mat_preinscritasxsesion As ArrayList) As EDOMATERIAS

        ' Combines inscription and grade history. Approval returns AP1–AP3, and a failure returns
        ' RC2 when the subject is also inscribed, otherwise REP or SDE. Otherwise a revalidated
        ' inscription gives REV_CUR, then the inscribed state, then NOB, NOP or PCU by subject
        ' type.
        Dim estadoInscrita As EDOMATERIAS = EDOMATERIAS.NOC
        Dim estadoCursada As EDOMATERIAS = EDOMATERIAS.NOC
        Dim claveTipoExamen As TIPOEXAMEN = TIPOEXAMEN.DESCONOCIDO
        Dim estadosInscrita As New List(Of EDOMATERIAS) From {EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR}
        Dim estadosReprobada As New List(Of EDOMATERIAS) From {EDOMATERIAS.REP, EDOMATERIAS.SDE}
        Dim estadosAprobada As New List(Of EDOMATERIAS) From {EDOMATERIAS.AP1, EDOMATERIAS.AP2, EDOMATERIAS.AP3}

        ' Cleared so the caller gets empty strings when no approved or failed row supplies a cycle
        ' and period.
        ciclo = ""
        periodo = ""

        ' DS_Kardex must not be Nothing and must have a first table. A null clave_materia makes
        ' CStr raise an exception.
        Dim registros As DataRow() = DS_Kardex.Tables(0).AsEnumerable().Where(Function(r) CStr(r("clave_materia")) = claveMateria).ToArray()

        ' The state is taken from the ByRef argument; the function's own return value is not used.
        EstaMateriaInscrita(lMateriasInscritas, claveMateria, lRevalidadasEncontradas, estadoInscripcion, estadoInscrita)

        ' With no history and the inscription in the current cycle-period, an inscribed state is
        ' returned at once. Otherwise control falls through, and for empty rows
        ' ObtenerEstadoMateriaCursada gives NOC.
        If registros.Length = 0 Then
            If cicloActual = cicloInscripcion AndAlso periodoActual = periodoInscripcion Then
                If estadosInscrita.Contains(estadoInscrita) Then
                    Return estadoInscrita
                End If
            End If
        End If

        ObtenerEstadoMateriaCursada(registros, ciclo, periodo, claveTipoExamen, estadoCursada)

        If estadosAprobada.Contains(estadoCursada) Then
            Return estadoCursada
        ElseIf estadosReprobada.Contains(estadoCursada) Then
            ' Example: a single failed row gives REP, and if the subject is also inscribed as CUR
            ' the result is RC2; without inscription REP is returned.
            If estadosInscrita.Contains(estadoInscrita) Then
                Return EDOMATERIAS.RC2
            Else
                Return estadoCursada
            End If
        Else
            ' Revisa si es una materia revalidada.
            If Not lMateriasInscritas Is Nothing AndAlso Not list_matrevalidadas Is Nothing Then
                ' Searched only when both lists exist; the first revalidation and inscribed entry
                ' that pair up decide the result.
                For Each materiaRevalidada As MAT_REVALIDADAA In list_matrevalidadas
                    If materiaRevalidada.MateriaLlevada() = claveMateria OrElse materiaRevalidada.MateriaRevalidada() = claveMateria Then
                        Dim materiaInscrita As MAT_INSCRITAA
                        Dim cont_mat_inscritas As Short

                        For cont_mat_inscritas = 0 To lMateriasInscritas.Count - 1
                            materiaInscrita = lMateriasInscritas.Item(cont_mat_inscritas)

                            If (materiaInscrita.RegresaTipoModalidad() = TIPO_MODALIDAD_PRE.REV_NORMAL OrElse materiaInscrita.RegresaTipoModalidad() = TIPO_MODALIDAD_PRE.REV_TEMPORAL) AndAlso _
                               (materiaRevalidada.MateriaLlevada() = materiaInscrita.RegresaMateriaPlanEstudio() OrElse materiaRevalidada.MateriaRevalidada() = materiaInscrita.RegresaMateriaPlanEstudio()) Then

                                ' The subject type passed on comes from the revalidation entry,
                                ' not from claveTipoMateria.
                                Actualiza_ClaveMateria_Revalidada(claveMateria, materiaRevalidada.MateriaLlevada(), estadoInscripcion, lMateriasInscritas, list_mat_preinscritas, lRevalidadasEncontradas, list_mat_preinscritas_inicial, list_mat_preinscritasxsesion, CType(CInt(materiaRevalidada.TipoMateria()), TIPOS_MATERIAS), materiaRevalidada.Incluyente())

                                Return EDOMATERIAS.REV_CUR
                            End If
                        Next
                    End If
                Next
            End If

            ' This fallback order means an inscribed subject never reaches the NOB or NOP checks.
            If estadosInscrita.Contains(estadoInscrita) Then
                Return estadoInscrita
            ElseIf Es_Obligatoria(claveTipoMateria, False) Then
                Return EDOMATERIAS.NOB
            ElseIf Es_Optativa(claveTipoMateria) Then
                Return EDOMATERIAS.NOP
            Else
                Return EDOMATERIAS.PCU
            End If
        End If
    End Function


#End Region


#Region " Inserta Materia a lista_temporal a Materias Inscritas "

    '20AGO2014
    'Agrega a la lista una clave de materia si aun no existe en ella.
    Public Function Inserta_Lista_Tmp(ByVal l As ArrayList, ByVal cve_materia As String) As ArrayList
        ' A list that is Nothing comes back unchanged; the key is added when no key in the list
        ' is equal to it.
        If Not l Is Nothing Then
            Dim cont_lmat_pre_inscritas As Short
            For cont_lmat_pre_inscritas = 0 To l.Count - 1
                ' Each existing key is compared with the new one, and the first equal key returns
                ' the list unchanged.
                If cve_materia = l.Item(cont_lmat_pre_inscritas) Then
                    Return l
                End If
            Next

            ' Reached only after the whole list was scanned. The same instance passed in is
            ' extended and returned.
            l.Add(cve_materia)
        End If

        Return l
    End Function
#End Region

#Region " Elimina_Materia_lMaterias "
    '' 2015-08-09
    ''Elimina_Materia_lMaterias
    Public Function Elimina_materia_lMaterias(ByVal tipo_lista As LMATERIAS, ByVal clave As String, ByRef lista As ArrayList, ByRef list_mat_electivas_opcion As ArrayList, ByRef list_mat_revalidadas_encontrada As ArrayList, ByRef [error] As String) As ArrayList

        ' Removes only the first match from the list selected by tipo_lista and returns it. When
        ' nothing matches, or the list is Nothing, the list comes back as it was. An exception
        ' sets [error] and returns the list in whatever state it reached.
        Try
            Select Case tipo_lista

                ' A subject is matched by its plan key, or when clave is paired with it among the
                ' revalidations found, in state CUR or REV_CUR.
                Case ForAll.LMATERIAS.INSCRITAS

                    If Not lista Is Nothing Then
                        Dim materiaInscrita As New MAT_INSCRITAA()
                        Dim cont_materia_inscrita As Integer

                        For cont_materia_inscrita = 0 To lista.Count - 1
                            materiaInscrita = lista.Item(cont_materia_inscrita)

                            If materiaInscrita.RegresaMateriaPlanEstudio = clave OrElse _
                               Existe_Materia_lmaterias_revalidadas2(clave, list_mat_revalidadas_encontrada, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, materiaInscrita) Then

                                ' The loop's upper bound is fixed at its start; the Return right
                                ' after the removal keeps the index from ever going past the
                                ' shortened list.
                                lista.RemoveAt(cont_materia_inscrita)

                                ' The electives list is updated with the entry's revalidated key,
                                ' taken from the removed entry.
                                list_mat_electivas_opcion = Actualiza_List_Mat_Electivas_Opcion(list_mat_electivas_opcion, materiaInscrita.RegresaMateriaRevalidada, False, False)
                                Return lista
                            End If
                        Next
                    End If

                Case ForAll.LMATERIAS.REVALIDADAS


                Case ForAll.LMATERIAS.PREINSCRITAS_ENCONTRADA, ForAll.LMATERIAS.RELACION_MATERIAS_ULTIMO_CICLO

                    If Not lista Is Nothing Then
                        Dim mat_pre_inscritaA As New MAT_PRE_INSCRITAA
                        Dim cont_pre_inscritaA As Integer

                        For cont_pre_inscritaA = 0 To lista.Count - 1
                            mat_pre_inscritaA = lista.Item(cont_pre_inscritaA)

                            If mat_pre_inscritaA.ClaveMateria = clave Then
                                Dim mat_rev_usada As New MAT_REV_USADAA()

                                ' Revalidations found for this key that are still in state PRE are
                                ' reset to NOC before the pre-inscription is removed.
                                If Not list_mat_revalidadas_encontrada Is Nothing AndAlso list_mat_revalidadas_encontrada.Count > 0 Then
                                    Dim cont_lista_revalidadas As Short

                                    For cont_lista_revalidadas = 0 To list_mat_revalidadas_encontrada.Count - 1
                                        If CType(list_mat_revalidadas_encontrada.Item(cont_lista_revalidadas), MAT_REV_USADAA).Clave = clave AndAlso _
                                           CType(list_mat_revalidadas_encontrada.Item(cont_lista_revalidadas), MAT_REV_USADAA).Estado = EDOMATERIAS.PRE Then

                                            mat_rev_usada = list_mat_revalidadas_encontrada.Item(cont_lista_revalidadas)
                                            ' Removing and reinserting at the same index keeps the
                                            ' list's count and order unchanged, so the loop index
                                            ' stays valid.
                                            list_mat_revalidadas_encontrada.RemoveAt(cont_lista_revalidadas)

                                            ' Ya no se considera la revalidada en su primer estado.
                                            mat_rev_usada.Estado(EDOMATERIAS.NOC)
                                            list_mat_revalidadas_encontrada.Insert(cont_lista_revalidadas, mat_rev_usada)
                                        End If
                                    Next
                                End If

                                ' The pre-inscription itself is removed after its revalidations
                                ' were reset, and the electives list is updated with its key.
                                lista.RemoveAt(cont_pre_inscritaA)

                                'ELIMINA LA INSCRITA de list_mat_electivas_opcion
                                list_mat_electivas_opcion = Actualiza_List_Mat_Electivas_Opcion(list_mat_electivas_opcion, mat_pre_inscritaA.ClaveMateria, False, False)
                                Return lista
                            End If
                        Next
                    End If

            End Select

        Catch ex As Exception
            ' Changes made before the exception stay in the ByRef lists.
            [error] = "ocurrió una excepción."
        End Try

        Return lista
    End Function

#End Region

#End Region

End Class
