' Decides, per subject, whether an enrollment or pre-enrollment run should insert it, remove it or
' leave it, from the subject's state, the requested inscription type and whether the call comes
' from the web or the community channel. It also classifies subject types, checks postgraduate
' career codes and adjusts column counts for one faculty's study plans. The database methods each
' open and close the SqlConnection they are given, so that connection must arrive closed. Error
' text goes to a log file: Inserta_Archivo_Texto finds the folder with regresaRUTAValida, tests
' exclusive access with EstaAbiertoArchivo and sends its own failures to
' Inserta_Archivo_Texto_Extra, which writes the same way but reports nothing.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.Win32

Partial Public Class ForAll

    ''' <summary>
    ''' Second fallback folder: regresaRUTAValida checks it only when neither the folder picked from
    ''' the OS and processor nor RUTA1 exists.
    ''' </summary>
    Private Const RUTA2 As String = "c:\Program Files (x86)\Instituto Ejemplo\SIAE\"
    ''' <summary>
    ''' First fallback folder, checked right after the folder picked from the OS and processor.
    ''' </summary>
    Private Const RUTA1 As String = "c:\Archivos de Programa\Instituto Ejemplo\SIAE\"

    ''' <summary>
    ''' Valida_EdoMateria_ProcesoRealizar
    ''' Función para validar que que operación se debe de realizar, dependiendo del estado
    '''     de las materias 
    ''' </summary>
    ''' <param name="edo_materia"></param>Materia a validar
    ''' <param name="obj_proceso_realizar"></param>El proceso que esta ejecutando
    ''' <returns></returns>Inserta o elimia la matería
    ''' <remarks></remarks>
    Public Function Valida_EdoMateria_ProcesoRealizar(ByVal edo_materia As EDOMATERIAS,
                                                      ByVal obj_proceso_realizar As PROCESO_REALIZAR,
                                                      ByRef mostrar_mensaje As Boolean,
                                                      ByVal obj_edo_inscripcion_insertada As EDO_INSCRIPCION,
                                                      ByVal tipo_inscripcion As PROCESO_FINAL_REALIZAR,
                                                      ByVal obj_primer_proceso_calendario As PRIMER_PROCESO_CALENDARIO,
                                                      ByVal esWeb As Boolean) As PROCESOMATERIA
        ' Pre-enrollment: a subject already pre-enrolled (PRE) is removed, and one in any other
        ' listed state (passed or being taken) is left alone. Any state outside the list is
        ' inserted.
        If obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO Then
            Select Case edo_materia
                Case EDOMATERIAS.AP1, EDOMATERIAS.AP2, EDOMATERIAS.AP3, EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, EDOMATERIAS.RC2, EDOMATERIAS.PRE
                    ' The other listed states fall out of the Select with no return and reach the
                    ' final NADA. For example, CUR during pre-enrollment gives NADA.
                    If edo_materia = EDOMATERIAS.PRE Then
                        Return PROCESOMATERIA.ELIMINA
                    End If
                ' States not in the list above, i.e. subjects with no pass, course or
                ' pre-enrollment record, are offered for insertion.
                Case Else
                    Return PROCESOMATERIA.INSERTA
            End Select

        ElseIf obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.INSCRIBIR_POSGRADO Then
            If edo_materia = EDOMATERIAS.PRE Then
                If tipo_inscripcion = PROCESO_FINAL_REALIZAR.I_INSCRIPCION OrElse tipo_inscripcion = PROCESO_FINAL_REALIZAR.TODO Then
                    Return PROCESOMATERIA.INSERTA
                Else
                    ' The method only ever sets mostrar_mensaje to False, so on every path that
                    ' does not touch it the caller's value stands.
                    mostrar_mensaje = False
                End If
            Else
                ' Only the in-course states are handled here. Any other non-PRE state drops out
                ' with NADA, and mostrar_mensaje is left unchanged.
                Select Case edo_materia
                    Case EDOMATERIAS.CUR, EDOMATERIAS.REV_CUR, EDOMATERIAS.RC2
                        ' Web requests are decided by the first calendar process and the
                        ' full-process case. Community requests use the table of inscription type
                        ' against current inscription state below.
                        If esWeb Then 'WEB
                            ' During the drop windows and the normal inscription window an
                            ' in-course subject is always removed, whatever the inscription type.
                            Select Case obj_primer_proceso_calendario
                                Case PRIMER_PROCESO_CALENDARIO.BAJAS, PRIMER_PROCESO_CALENDARIO.BAJAS_DUI, PRIMER_PROCESO_CALENDARIO.INSC_NORM
                                    Return PROCESOMATERIA.ELIMINA
                                Case Else
                                    If tipo_inscripcion = PROCESO_FINAL_REALIZAR.TODO Then
                                        If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.INSCRITA Then
                                            Return PROCESOMATERIA.ELIMINA
                                        End If
                                        If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.DESCONOCIDO Then
                                            Return PROCESOMATERIA.ELIMINA
                                        End If
                                    End If
                                    mostrar_mensaje = False
                            End Select
                        Else 'COMUNIDAD
                            ' Community channel, removal request (E_INSCRIPCION): INSCRITA gives
                            ' INSERTA and SOLICITA_BAJA gives ELIMINA.
                            If tipo_inscripcion = PROCESO_FINAL_REALIZAR.E_INSCRIPCION Then
                                If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.INSCRITA Then
                                    Return PROCESOMATERIA.INSERTA
                                End If
                                If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.SOLICITA_BAJA Then
                                    Return PROCESOMATERIA.ELIMINA
                                End If
                            End If
                            ' Inscription request: DESCONOCIDO gives INSERTA and SOLICITA_ALTA
                            ' gives ELIMINA.
                            If tipo_inscripcion = PROCESO_FINAL_REALIZAR.I_INSCRIPCION Then
                                If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.DESCONOCIDO Then
                                    Return PROCESOMATERIA.INSERTA 'ver
                                End If
                                If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.SOLICITA_ALTA Then
                                    Return PROCESOMATERIA.ELIMINA
                                End If
                            End If
                            ' Full process: INSCRITA and DESCONOCIDO give ELIMINA, and
                            ' SOLICITA_ALTA gives INSERTA. Each tipo_inscripcion block is tested
                            ' in turn, but at most one can match, because the type holds a single
                            ' value.
                            If tipo_inscripcion = PROCESO_FINAL_REALIZAR.TODO Then
                                If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.INSCRITA Then
                                    Return PROCESOMATERIA.ELIMINA
                                End If
                                If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.SOLICITA_ALTA Then
                                    Return PROCESOMATERIA.INSERTA
                                End If
                                If obj_edo_inscripcion_insertada = EDO_INSCRIPCION.DESCONOCIDO Then
                                    Return PROCESOMATERIA.ELIMINA
                                End If
                            End If
                            ' Reached by a community combination that none of the three blocks
                            ' matched. For example, E_INSCRIPCION with DESCONOCIDO clears the flag
                            ' and ends in NADA.
                            mostrar_mensaje = False
                        End If
                End Select
            End If
        ElseIf obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR OrElse obj_proceso_realizar = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO Then
        End If

        ' Shared result for every combination that did not return above, including process values
        ' other than the four pre-enrollment and enrollment kinds.
        Return PROCESOMATERIA.NADA
    End Function

    ''' <summary>
    ''' Regresa_Modificar_Lista
    ''' </summary>
    ''' <param name="modificar_lista"></param>Valor inicial para la clave de modificar lista
    ''' <param name="list_matfaltantesynivel"></param>Lista de materias
    ''' <returns></returns>true si se debe de eliminar la materia de la lista, false si no se debe de eliminar
    ''' <remarks></remarks>
    Public Function Regresa_Modificar_Lista(ByVal modificar_lista As Boolean, ByVal list_matfaltantesynivel As ArrayList) As Boolean
        ' Turns a True request into False whenever the list holds at least one item. For example,
        ' True with 3 items gives False, True with an empty list or Nothing gives True, and False
        ' always stays False.
        If modificar_lista AndAlso list_matfaltantesynivel IsNot Nothing AndAlso list_matfaltantesynivel.Count > 0 Then
            modificar_lista = False
        End If
        Return modificar_lista
    End Function

    ''' <summary>
    ''' Ajusta_num_col_x_Plan_Facultad
    ''' </summary>
    ''' <param name="plan_estudios"></param>String, plan de estudios
    ''' <param name="facultad"></param>String, facultad
    ''' <param name="num_col"></param>Short, número de columnas
    ''' <param name="int_num_max"></param>Short, número máximo de materias en cada semestre de la carrera
    ''' <param name="int_incremento"></param>Short, cantidad de incremento
    ''' <param name="obj_estruc_areaxdepto"></param>Short, estructura de cada semestre
    ''' <param name="nivel_inicial"></param>NIVELES, por lo general es una referencia != 1 es adelantada
    ''' <param name="num_caso"></param>Short, número de caso posibles, validación que incrementa, tambien cuando va incrementar y ya no se incrementa
    ''' <returns></returns>Regresa el número cálculado de columnas
    ''' <remarks></remarks> 
    Public Function Ajusta_num_col_x_Plan_Facultad(ByVal plan_estudios As String,
                                                   ByVal facultad As String,
                                                   ByVal num_col As Short,
                                                   ByVal int_num_max As Short,
                                                   ByRef int_incremento As Short,
                                                   ByVal obj_estruc_areaxdepto As Short,
                                                   ByVal nivel_inicial As NIVELES,
                                                   ByVal num_caso As Short,
                                                   ByVal clave_grado As Char) As Short
        ' Each case changes num_col only when facultad equals HABITAT. Any other faculty, or a
        ' num_caso other than 1 to 3, returns num_col unchanged.
        Select Case num_caso
            Case 1 'valida que debe de incrementar en 1 la cantidad de columnas
                ' Case 1 adds one column for every HABITAT plan except "2006". For example, plan
                ' "2010" with num_col 4 gives 5, and plan "2006" keeps 4.
                If facultad = HABITAT Then
                    If plan_estudios <> "2006" Then
                        num_col += 1
                    End If
                End If
            Case 2 'valida cuando no debe de incrementar el número de columnas
                If facultad = HABITAT Then
                    ' For plan "2006" at grade "L", the semester maximum is added only when the
                    ' area structure value is non-zero. Otherwise nothing is added and
                    ' int_incremento is kept for later.
                    If plan_estudios = "2006" AndAlso clave_grado = "L" Then
                        If obj_estruc_areaxdepto <> 0 Then
                            num_col += int_num_max
                        End If
                    Else
                        ' For other HABITAT plans or grades, the pending increment is added once
                        ' and int_incremento is reset through ByRef, so a second case-2 call adds
                        ' nothing until the caller builds it up again. For example, num_col 6 and
                        ' int_incremento 2 give 8, and the caller's increment becomes 0.
                        num_col += int_incremento
                        int_incremento = 0
                    End If
                End If
            Case 3 'Le suma el número máximo de materias por semestre de cada carrera
                If facultad = HABITAT Then
                    If plan_estudios = "2006" AndAlso clave_grado = "L" Then
                        ' Plan "2006", grade "L": a zero starting level with a zero structure
                        ' value adds a single column, and any other combination adds the full
                        ' semester maximum. For example, nivel 0, structure 0 and num_col 3 give
                        ' 4, while nivel 2 with int_num_max 7 gives 10.
                        If nivel_inicial = 0 AndAlso obj_estruc_areaxdepto = 0 Then
                            num_col += 1
                        Else
                            num_col += int_num_max
                        End If
                    Else
                        num_col += int_num_max
                    End If
                End If
        End Select
        ' The caller gets the adjusted count back; only int_incremento is changed in place.
        Return num_col

    End Function

    ''' <summary>
    ''' Linear scan of the requirement table for a row whose "clave_materia_r" equals the subject
    ''' key. A Nothing or empty table gives False, and the first match stops the scan.
    ''' </summary>
    Private Function Es_Materia_Requisito(ByVal str_claveMateria As String, ByVal dt_reqtaller As DataTable) As Boolean
        If dt_reqtaller IsNot Nothing Then
            For h As Int16 = 0 To dt_reqtaller.Rows.Count - 1
                If str_claveMateria = dt_reqtaller.Rows(h).Item("clave_materia_r") Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Maps a numeric subject type to a TIPOMATERIAS value. Membership in the requirement table
    ''' takes priority over the numeric type.
    ''' </summary>
    Public Function Regresa_Tipo_Materia(ByVal int_tipo As Short, ByVal bool_comun As Boolean, ByVal dt_reqtaller As DataTable, ByVal str_clave As String) As TIPOMATERIAS
        ' Type codes treated as obligatory. They are matched by value, so the order in the array
        ' does not matter.
        Dim arr_tipos() As Short = {1, 4, 6, 7, 10, 9}

        ' A subject found in dt_reqtaller is OBLI_TAL even when its type is 2 or 5. For example,
        ' type 5 listed in the table gives OBLI_TAL, not NO_VALIDO.
        If Es_Materia_Requisito(str_clave, dt_reqtaller) Then
            Return TIPOMATERIAS.OBLI_TAL
        ElseIf arr_tipos.Contains(int_tipo) Then
            ' bool_comun picks the common or the individual variant. For example, type 7 with
            ' bool_comun False gives OBLI_IND_TAL, and type 2 with True gives OPTA_COM_TAL.
            Return If(bool_comun, TIPOMATERIAS.OBLI_COM_TAL, TIPOMATERIAS.OBLI_IND_TAL)
        ElseIf int_tipo = 2 Then
            Return If(bool_comun, TIPOMATERIAS.OPTA_COM_TAL, TIPOMATERIAS.OPTA_IND_TAL)
        ElseIf int_tipo = 5 Then
            Return TIPOMATERIAS.NO_VALIDO
        Else
            ' Any code not listed, such as 3 or 8, falls back to OBLI_TAL.
            Return TIPOMATERIAS.OBLI_TAL
        End If
    End Function

    Public Function Regresa_Edo_Inscripcion(ByVal tipo_inscripcion As PROCESO_FINAL_REALIZAR) As EDO_INSCRIPCION
        Select Case tipo_inscripcion
            Case PROCESO_FINAL_REALIZAR.E_INSCRIPCION
                Return EDO_INSCRIPCION.SOLICITA_BAJA
            Case PROCESO_FINAL_REALIZAR.I_INSCRIPCION
                Return EDO_INSCRIPCION.SOLICITA_ALTA
            Case PROCESO_FINAL_REALIZAR.TODO
                Return EDO_INSCRIPCION.INSCRITA
            Case Else
                Return EDO_INSCRIPCION.DESCONOCIDO
        End Select
    End Function

    Public Function Es_Carrera_Valida_Posgrado(ByVal carrera As String) As Boolean

        ' The match is an exact, case-sensitive string comparison, so a code must keep its leading
        ' zeros. For example, "012" is accepted but "12" is not.
        Dim arr_carrerasvalidas_posgrado() As String = {"012", "014", HABITAT, "016",
                                                   "017", CONTADURIA, ECONOMIA, "006",
                                                   ENFERMERIA, "008", "005", "022",
                                                   "023", "024", "025", "026", MEDICINA}

        'MODO = "018" = contaduria, "019"=economia, HABITAT="015" = habitat
        '       "010" = enfermeria, "009" = medicina, 

        Return arr_carrerasvalidas_posgrado.Contains(carrera)
    End Function


    'Valida_Caso_Adelantada_Electiva_Profundizacion
    Public Function Valida_Caso_Adelantada_Electiva_Profundizacion(ByVal claveMateriaInsertarKardex As String, ByVal DTKardex As DataTable, ByVal lPreinscritas As ArrayList, ByRef encontroKardex As String, ByRef encontroPreinscrita As String) As Boolean
        ' Only subject "1604" triggers the search. For it, the method looks for the related
        ' subject "1600" in the kardex and in the pre-enrolled list and hands back the linked key
        ' through the ByRef outputs.
        Dim cm_tronco_comun As String = "1600"

        If claveMateriaInsertarKardex = "1604" Then 'Caso materia electiva
            'Caso kardex materia 1600 para poder validar la materia electiva
            If DTKardex IsNot Nothing AndAlso DTKardex.Rows.Count > 0 Then
                For l As Int16 = 0 To DTKardex.Rows.Count - 1
                    ' The first kardex row whose "clave_materia" is "1600" supplies its
                    ' revalidated key, and the scan stops there.
                    If cm_tronco_comun = DTKardex.Rows(l).Item("clave_materia") Then
                        encontroKardex = DTKardex.Rows(l).Item("clave_materia_revalidada")
                        Exit For
                    End If
                Next
            End If

            'Coaso preinscrita materia 1600 confacultad para poder validar la materia electiva
            If lPreinscritas IsNot Nothing AndAlso lPreinscritas.Count > 0 Then
                For a As Int16 = 0 To lPreinscritas.Count - 1
                    ' A pre-enrolled entry can list "1600" either as its plan key or as its own
                    ' key. Each case returns the other key of the pair, so the caller always gets
                    ' the counterpart of "1600".
                    If cm_tronco_comun = CType(lPreinscritas(a), MAT_PRE_INSCRITAA).ClaveMateriaPlan Then
                        encontroPreinscrita = CType(lPreinscritas(a), MAT_PRE_INSCRITAA).ClaveMateria
                        Exit For
                    ElseIf cm_tronco_comun = CType(lPreinscritas(a), MAT_PRE_INSCRITAA).ClaveMateria Then
                        encontroPreinscrita = CType(lPreinscritas(a), MAT_PRE_INSCRITAA).ClaveMateriaPlan
                        Exit For
                    End If
                Next
            End If
        End If

        ' The return value is True on every path. Whether anything was found shows only in
        ' encontroKardex and encontroPreinscrita, which keep the caller's values when there is no
        ' match, so the caller has to set them before the call.
        Return True
    End Function

    ''' <summary>
    ''' Regresa_Profesores_Autorizan
    ''' </summary>
    ''' <param name="sqlconection"></param>Variable coneccion 
    ''' <returns></returns>tabla de profesores que pueden autorizar
    ''' <remarks></remarks>
    Private Function Regresa_Profesores_Autorizan_BD(ByVal sqlconection As SqlConnection,
                                                     ByRef [error] As String) As DataTable
        ' Runs a stored procedure on the given connection and returns its rows. It returns Nothing
        ' both for an empty result and for a failure, and only the failure sets [error].
        Dim dt_profesores As New DataTable
        Dim sqldap_profesores As New SqlDataAdapter("Regresa_Profesores_Autorizan2", sqlconection)

        ' CommandTimeout is in seconds for SqlCommand.
        sqldap_profesores.SelectCommand.CommandTimeout = 20000
        sqldap_profesores.SelectCommand.CommandType = CommandType.StoredProcedure

        Try
            ' Opening a SqlConnection that is already open throws. That throw is caught below, so
            ' an open connection on entry ends with [error] set and Nothing returned.
            sqlconection.Open()
            sqldap_profesores.Fill(dt_profesores)
            sqlconection.Close()

            ' Only a non-empty table is returned. The adapter is released first, and the table
            ' stays with the caller.
            If dt_profesores IsNot Nothing AndAlso dt_profesores.Rows.Count > 0 Then
                If sqldap_profesores IsNot Nothing Then
                    sqldap_profesores.Dispose()
                    sqldap_profesores = Nothing
                End If

                Return dt_profesores
            End If
        Catch ex As Exception
            [error] = "Ocurrió un error al buscar la modalidad"
        End Try

        ' Reached after an exception or an empty result. The table and adapter are released and
        ' the connection is closed, in case the exception came after Open.
        If dt_profesores IsNot Nothing Then
            dt_profesores.Dispose()
            dt_profesores = Nothing
        End If
        If sqldap_profesores IsNot Nothing Then
            sqldap_profesores.Dispose()
            sqldap_profesores = Nothing
        End If
        If sqlconection.State = ConnectionState.Open Then
            sqlconection.Close()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' EstaAbiertoArchivo
    ''' </summary>
    ''' <param name="filename"></param>Nombre del archivo
    ''' <returns></returns>Regresa true si se encuentra abierto, false en otro caso
    ''' <remarks></remarks>
    Private Function EstaAbiertoArchivo(ByVal filename As String, ByVal RUTA As String) As Boolean
        ' The exclusive-access open is only a test. Using releases the stream at once, so the
        ' caller can open the same file again right away.
        Try
            ' The file is open while another writer holds it, and then it cannot be opened for
            ' exclusive writing. Both log writers skip their write when this returns True.
            Using New IO.FileStream(filename, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)
            End Using
        Catch ex As Exception
            ' Not logged: both log writers call this method before they write, so logging the
            ' failure from here would come back to it.
            Return True
        End Try

        ' The exclusive open succeeded and was closed, so the file is free to be written.
        Return False
    End Function


    ''' <summary>
    ''' Appends one message to the error log. Write failures are passed on to
    ''' Inserta_Archivo_Texto_Extra, which does not report again, so logging never loops.
    ''' </summary>
    Public Sub Inserta_Archivo_Texto(ByVal mensaje_registro As String, ByVal nom_archivo As String)
        Dim myTextListener As TextWriterTraceListener = Nothing 'original System.Diagnostics.TextWriterTraceListener 
        Dim sw As System.IO.FileStream = Nothing 'original System.IO.FileStream

        ' An empty result from regresaRUTAValida (no folder found) leaves nom_archivo as
        ' REG_ERRORES alone, which resolves against the process's current directory.
        Dim RUTA As String = regresaRUTAValida()
        ' The incoming file name is replaced, so every call writes to the REG_ERRORES file in the
        ' resolved folder.
        nom_archivo = RUTA + REG_ERRORES
        ' When another writer holds the file, the message is skipped rather than waited on.
        If Not EstaAbiertoArchivo(nom_archivo, RUTA) Then
            Try
                Try
                    ' Abre el archivo para agregar al final, si no existe lo crea
                    sw = New IO.FileStream(nom_archivo, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)

                    'Se evalua que se haya creado
                    If sw IsNot Nothing AndAlso Not sw.SafeFileHandle.IsClosed AndAlso Not sw.SafeFileHandle.IsInvalid Then
                        ' The listener writes through the same FileStream, so FileShare.None keeps
                        ' other writers out until the Finally block.
                        myTextListener = New TextWriterTraceListener(sw)

                        Try
                            If myTextListener IsNot Nothing Then
                                myTextListener.WriteLine(mensaje_registro) 'graba el registro
                                myTextListener.Flush()
                                ' Flush before Close makes sure the line reaches the file before
                                ' the stream is released.
                                myTextListener.Close()
                            Else
                                Inserta_Archivo_Texto_Extra("No se pudo crear el apuntador al archivo" &
                                                vbCrLf & " Fecha: " & Today.Date.ToShortDateString() & " Hora: " & Now.TimeOfDay.ToString(), RUTA + REG_ERRORES, RUTA)
                            End If
                        Catch ex As Exception
                            ' Failures are given a date and time stamp and sent to the silent
                            ' writer.
                            Inserta_Archivo_Texto_Extra(ex.Message & vbCrLf & "  Fecha: " & Today.Date.ToShortDateString() & " Hora: " & Now.TimeOfDay.ToString(), RUTA + REG_ERRORES, RUTA)
                        End Try
                    Else
                        Inserta_Archivo_Texto_Extra("NO se logró crear el archivo auxiliar" &
                                            vbCrLf & "  Fecha: " & Today.Date.ToShortDateString() & " Hora: " & Now.TimeOfDay.ToString(), RUTA + REG_ERRORES, RUTA)
                    End If

                Catch ex As Exception
                    Inserta_Archivo_Texto_Extra(ex.Message & vbCrLf & "  Fecha: " & Today.Date.ToShortDateString() & " Hora: " & Now.TimeOfDay.ToString(), RUTA + REG_ERRORES, RUTA)
                End Try
            Finally
                ' Runs whether or not the write failed, so the exclusive lock is released before
                ' the next log call.
                If sw IsNot Nothing Then
                    sw.Dispose()
                    sw.Close()
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same append sequence as Inserta_Archivo_Texto, but it writes to the file name it is given
    ''' and drops every failure without reporting it. That is what keeps the error path from calling
    ''' itself.
    ''' </summary>
    Private Sub Inserta_Archivo_Texto_Extra(ByVal mensaje_registro As String, ByVal nom_archivo As String, ByVal RUTA As String)
        Dim myTextListener As TextWriterTraceListener = Nothing 'original System.Diagnostics.TextWriterTraceListener 
        Dim sw As System.IO.FileStream = Nothing 'original System.IO.FileStream

        ' A locked file means the message is dropped.
        If Not EstaAbiertoArchivo(nom_archivo, RUTA) Then
            Try
                Try
                    ' Abre el archivo para agregar al final, si no existe lo crea
                    sw = New IO.FileStream(nom_archivo, IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.None)

                    'Se evalua que se haya creado
                    If sw IsNot Nothing AndAlso Not sw.SafeFileHandle.IsClosed AndAlso Not sw.SafeFileHandle.IsInvalid Then
                        myTextListener = New TextWriterTraceListener(sw)

                        Try
                            If myTextListener IsNot Nothing Then
                                myTextListener.WriteLine(mensaje_registro) 'graba el registro
                                myTextListener.Flush()
                                myTextListener.Close()
                            Else

                            End If
                        Catch ex As Exception

                        End Try
                    Else

                    End If

                Catch ex As Exception

                End Try
            Finally
                ' Releases the exclusive handle on every path, matching the main writer.
                If sw IsNot Nothing Then
                    sw.Dispose()
                    sw.Close()
                End If
            End Try
        End If
    End Sub

    ' Verifica las rutas para buscar el archivo SIAE_log, que guarda la información de los errores.
    Public Function regresaRUTAValida() As String
        'Se saca la versión del Sistema Operativo para guardar el Log de errores en el directorio donde se ejecuta.
        'A todos los Windows Mayores a la versión de Windows 2003 (version 5.2) es importante colocar el archivo en la ruta correcta.
        'SE BUSCA EN ESTAS RUTAS LAS 2 CARPETAS [C:\Archivos de programa] y [C:\Program Files (x86)]
        Dim ruta_siae, ruta_encontrada As String
        Dim key As String
        Dim value As String
        ruta_siae = ""
        ruta_encontrada = ""

        ' Windows NT 5.x with a non-zero minor version uses the Spanish-named program folder
        ' directly; every other OS version goes through the registry check.
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major = 5 AndAlso Environment.OSVersion.Version.Minor <> 0 Then
            ruta_siae = "C:\Archivos de programa\Instituto Ejemplo\SIAE\"
        Else
            ' Reads the first processor's identifier text from HKEY_LOCAL_MACHINE. No Try
            ' surrounds this, so a missing key or value reaches the caller as an exception.
            key = "Hardware\Description\System\CentralProcessor\0"
            Using subclave As RegistryKey = Registry.LocalMachine.OpenSubKey(key)
                value = subclave.GetValue("Identifier").ToString()
            End Using

            ' The test is a case-sensitive substring check. An identifier containing "x86" selects
            ' Program Files, and any other text selects Program Files (x86).
            If value.Contains("x86") Then
                ruta_siae = "C:\Program Files\Instituto Ejemplo\SIAE\"
            Else
                ruta_siae = "C:\Program Files (x86)\Instituto Ejemplo\SIAE\"
            End If
        End If


        ' Candidates are tried in order: the folder chosen above, then RUTA1, then RUTA2. The
        ' first one that exists wins.
        If System.IO.Directory.Exists(ruta_siae) Then
            ruta_encontrada = ruta_siae
        Else
            If System.IO.Directory.Exists(RUTA1) Then
                ruta_encontrada = RUTA1
            Else
                If System.IO.Directory.Exists(RUTA2) Then
                    ruta_encontrada = RUTA2
                End If
            End If
        End If

        ' Returns an empty string when none of the three folders exists. Callers that append a
        ' file name then get a bare relative name.
        Return ruta_encontrada
    End Function

    ''' <summary>
    ''' Looks up the English subject key for a career, plan and subject. It returns -1 when nothing
    ''' usable comes back, and it opens and closes the connection itself, so the connection must be
    ''' closed on entry.
    ''' </summary>
    Private Function ConsultaClaveMateriaInglesxPlanEstudio_BD(ByVal clave_carrera As String, ByVal plan As Int16, ByVal sqlconexion As SqlClient.SqlConnection, ByVal claveMateria As String, ByRef errore As String) As Int32
        Dim DAConsultaMateriaIng As New SqlClient.SqlDataAdapter("ConsultaClaveMateriaInglesxPlanEstudio", sqlconexion)
        Dim DTConsultaMateriaIng As DataTable = Nothing
        ' -1 is both the default and the procedure's own failure marker, so the caller can use one
        ' check for both cases.
        Dim claveMateriaIngles As Int32 = -1

        ' Timeout in seconds, set well above the other lookups in this file.
        DAConsultaMateriaIng.SelectCommand.CommandTimeout = 200000
        DAConsultaMateriaIng.SelectCommand.CommandType = CommandType.StoredProcedure

        'Parametro de la Carrera
        DAConsultaMateriaIng.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
        DAConsultaMateriaIng.SelectCommand.Parameters("@carrera").Value = clave_carrera
        'Parametro del Plan
        DAConsultaMateriaIng.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
        DAConsultaMateriaIng.SelectCommand.Parameters("@plan").Value = plan
        'Parametro de la Materia
        DAConsultaMateriaIng.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
        ' The subject key is a string assigned to an Int parameter. It is converted when Fill runs
        ' inside the Try, so a non-numeric key is caught and reported through errore.
        DAConsultaMateriaIng.SelectCommand.Parameters("@clave_materia").Value = claveMateria

        Try
            ' As in the other lookups, an already-open connection makes Open throw, and that ends
            ' in the Catch.
            sqlconexion.Open()
            DTConsultaMateriaIng = New DataTable
            DAConsultaMateriaIng.Fill(DTConsultaMateriaIng)
            DAConsultaMateriaIng.Dispose()
            sqlconexion.Close()
            'Chequeo que no tenga un error la consulta [<>-1]
            If DTConsultaMateriaIng IsNot Nothing Then
                If DTConsultaMateriaIng.Rows.Count > 0 Then
                    ' Only the first cell of the first row is read. For example, a first cell of
                    ' 3210 returns 3210, and a first cell of -1 sets errore and leaves the result
                    ' at -1.
                    If DTConsultaMateriaIng.Rows(0).Item(0) <> -1 Then
                        claveMateriaIngles = DTConsultaMateriaIng.Rows(0).Item(0)
                        'Libero Memoria
                        If DTConsultaMateriaIng IsNot Nothing Then
                            DTConsultaMateriaIng.Dispose()
                            DTConsultaMateriaIng = Nothing
                        End If
                    ElseIf DTConsultaMateriaIng.Rows(0).Item(0) = -1 Then
                        ' A result set with no rows skips both branches: the method returns -1 and
                        ' leaves errore unchanged.
                        errore = "Ocurrió una excepción, al validar el inglés"
                    End If
                End If
            Else
                errore = "Ocurrió una excepción, al validar el inglés"
            End If
        Catch ex As Exception
            errore = "Ocurrió una excepción, al validar el inglés"
        End Try

        ' Closes the connection if an exception came after Open. Disposing the adapter a second
        ' time below has no further effect.
        If sqlconexion.State = ConnectionState.Open Then
            sqlconexion.Close()
        End If

        DAConsultaMateriaIng.Dispose()

        'Libero Memoria
        If DTConsultaMateriaIng IsNot Nothing Then
            DTConsultaMateriaIng.Dispose()
            DTConsultaMateriaIng = Nothing
        End If

        Return claveMateriaIngles
    End Function


    ''' <summary>
    ''' Writes one enrollment log row through a stored procedure and returns the procedure's
    ''' DataSet. It returns Nothing when the first table is empty or when any exception occurs,
    ''' because exceptions are swallowed.
    ''' </summary>
    Public Function InsertaLogInscripciones_INGLES_BD(ByVal clave_unica As String,
                                                   ByVal id_estado_log As Int16,
                                                   ByVal ciclo As String,
                                                   ByVal periodo As String,
                                                   ByVal id_proceso As PROCESO_REALIZAR,
                                                   ByVal modifico As String,
                                                   ByVal errror As String,
                                                   ByVal id_logproceso As Int16,
                                                   ByVal id_logtramite As Int16,
                                                   ByVal ciclo_tramite As String,
                                                   ByVal periodo_tramite As String,
                                                   ByVal idTipoProceso As PROCESO_CALENDARIO,
                                                   ByVal plan As Int16,
                                                   ByVal carrera As String,
                                                   ByVal generacion As String,
                                                   ByVal sqlconexion As SqlClient.SqlConnection,
                                                   ByVal dir As String, ByVal maquina As String, ByVal otros As String, ByVal claveMateria As String, ByVal claveGrupo As String) As System.Data.DataSet


        Dim DS_insert_log As DataSet = Nothing
        Dim id_proc As String = "00"
        ' Translates the process kind into the two-character code the procedure stores. Kinds
        ' other than the four listed keep "00".
        If id_proceso = PROCESO_REALIZAR.INSCRIBIR Then
            id_proc = "01"
        ElseIf id_proceso = PROCESO_REALIZAR.INSCRIBIR_POSGRADO Then
            id_proc = "17"
        ElseIf id_proceso = PROCESO_REALIZAR.PREINSCRIBIR Then
            id_proc = "02"
        ElseIf id_proceso = PROCESO_REALIZAR.PREINSCRIBIR_POSGRADO Then
            id_proc = "16"
        End If

        ' Inserta en la tabla BITACORA_LOG_INSCRIPCIONES_LIC
        Dim DA_insert_log As New SqlClient.SqlDataAdapter("InsertaLogInscripciones5", sqlconexion)

        Try
            ' If either the trámite cycle or the trámite period is blank, both are replaced
            ' together, so the logged pair always comes from the same source. For example,
            ' ciclo_tramite "" with periodo_tramite "2" becomes ciclo and periodo.
            If ciclo_tramite = "" OrElse periodo_tramite = "" Then
                ciclo_tramite = ciclo
                periodo_tramite = periodo
            End If

            ' Timeout in seconds.
            DA_insert_log.SelectCommand.CommandTimeout = 20000

            'Parametros
            'Clave Unica
            DA_insert_log.SelectCommand.Parameters.Add("@clave_unica", SqlDbType.Int, 7)
            DA_insert_log.SelectCommand.Parameters("@clave_unica").Value = clave_unica
            'Clave de la Materia
            DA_insert_log.SelectCommand.Parameters.Add("@clave_materia", SqlDbType.Int, 5)
            DA_insert_log.SelectCommand.Parameters("@clave_materia").Value = claveMateria
            'Clave del Grupo
            DA_insert_log.SelectCommand.Parameters.Add("@clave_grupo", SqlDbType.Char, 3)
            DA_insert_log.SelectCommand.Parameters("@clave_grupo").Value = claveGrupo
            'Clave del Ciclo
            DA_insert_log.SelectCommand.Parameters.Add("@clave_ciclo_escolar", SqlDbType.Char, 9)
            DA_insert_log.SelectCommand.Parameters("@clave_ciclo_escolar").Value = ciclo
            'Clave del periodo
            DA_insert_log.SelectCommand.Parameters.Add("@periodo", SqlDbType.Char, 2)
            DA_insert_log.SelectCommand.Parameters("@periodo").Value = periodo
            'Estado en que se encuentra
            DA_insert_log.SelectCommand.Parameters.Add("@id_estado_log", SqlDbType.Int, 2)
            DA_insert_log.SelectCommand.Parameters("@id_estado_log").Value = id_estado_log
            'Codigo del proceso que lleva a cabo
            DA_insert_log.SelectCommand.Parameters.Add("@id_proceso", SqlDbType.Char, 2)
            DA_insert_log.SelectCommand.Parameters("@id_proceso").Value = id_proc
            'Nombre que modifico
            DA_insert_log.SelectCommand.Parameters.Add("@modifico", SqlDbType.VarChar, 80)
            DA_insert_log.SelectCommand.Parameters("@modifico").Value = modifico
            'Mensaje de error que se genero
            DA_insert_log.SelectCommand.Parameters.Add("@errror", SqlDbType.VarChar, 200)
            DA_insert_log.SelectCommand.Parameters("@errror").Value = errror

            'Codigo del id_logaplicacion 3-WEB
            DA_insert_log.SelectCommand.Parameters.Add("@id_logaplicacion", SqlDbType.Int, 2)
            ' The application id is fixed to WEB for every row this method writes.
            DA_insert_log.SelectCommand.Parameters("@id_logaplicacion").Value = LOGAPLICACION.WEB

            DA_insert_log.SelectCommand.Parameters.Add("@id_logproceso", SqlDbType.Int, 2)
            DA_insert_log.SelectCommand.Parameters("@id_logproceso").Value = id_logproceso

            DA_insert_log.SelectCommand.Parameters.Add("@id_logtramite", SqlDbType.Int, 2)
            DA_insert_log.SelectCommand.Parameters("@id_logtramite").Value = id_logtramite

            DA_insert_log.SelectCommand.Parameters.Add("@clave_ciclo_escolar_tramite", SqlDbType.Char, 9)
            DA_insert_log.SelectCommand.Parameters("@clave_ciclo_escolar_tramite").Value = ciclo_tramite

            DA_insert_log.SelectCommand.Parameters.Add("@periodo_tramite", SqlDbType.Char, 2)
            DA_insert_log.SelectCommand.Parameters("@periodo_tramite").Value = periodo_tramite

            DA_insert_log.SelectCommand.Parameters.Add("@plan", SqlDbType.Int, 4)
            ' Plans below 1901 are stored as 0. For example, plan 98 becomes 0 and plan 2006 is
            ' kept.
            DA_insert_log.SelectCommand.Parameters("@plan").Value = IIf(plan < 1901, 0, plan)

            DA_insert_log.SelectCommand.Parameters.Add("@carrera", SqlDbType.Char, 3)
            ' A missing career is stored as "XXX", so the three-character column always receives a
            ' value.
            DA_insert_log.SelectCommand.Parameters("@carrera").Value = IIf(carrera Is Nothing OrElse carrera = "", "XXX", carrera)

            DA_insert_log.SelectCommand.Parameters.Add("@generacion", SqlDbType.Int, 4)
            ' generacion is a string bound to an Int parameter. A non-numeric value fails when
            ' Fill runs, is caught, and makes the method return Nothing.
            DA_insert_log.SelectCommand.Parameters("@generacion").Value = generacion

            DA_insert_log.SelectCommand.Parameters.Add("@dir", SqlDbType.VarChar, 40)
            DA_insert_log.SelectCommand.Parameters("@dir").Value = dir

            DA_insert_log.SelectCommand.Parameters.Add("@maquina", SqlDbType.VarChar, 120)
            DA_insert_log.SelectCommand.Parameters("@maquina").Value = maquina

            DA_insert_log.SelectCommand.Parameters.Add("@otros", SqlDbType.VarChar, 180)
            DA_insert_log.SelectCommand.Parameters("@otros").Value = otros

            DA_insert_log.SelectCommand.Parameters.Add("@id_logtipo_proceso", SqlDbType.Int, 2)
            ' NADA is sent as SQL NULL.
            DA_insert_log.SelectCommand.Parameters("@id_logtipo_proceso").Value = If(idTipoProceso = PROCESO_CALENDARIO.NADA,
                                                                               DBNull.Value, idTipoProceso)

            DA_insert_log.SelectCommand.CommandType = CommandType.StoredProcedure
            ' The connection is opened here, so it must be closed on entry. An open connection
            ' throws and the method returns Nothing.
            sqlconexion.Open()
            DS_insert_log = New DataSet
            DA_insert_log.Fill(DS_insert_log)

            ' A procedure that returns no result set makes Tables(0) throw. That is caught too, so
            ' no rows and no table both lead to Nothing.
            If DS_insert_log.Tables(0).Rows.Count > 0 Then
                sqlconexion.Close()
                DA_insert_log.Dispose()
                DA_insert_log = Nothing

                Return DS_insert_log
            End If
        Catch ex As Exception
        Finally
            If sqlconexion.State = ConnectionState.Open Then
                sqlconexion.Close()
            End If
        End Try

        ' Every path that does not return the DataSet ends here, after the Finally has closed the
        ' connection.
        Return Nothing
    End Function

End Class
