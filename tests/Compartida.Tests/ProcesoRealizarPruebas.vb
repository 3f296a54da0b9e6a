Imports E = Compartida.ForAll.EDOMATERIAS
Imports PR = Compartida.ForAll.PROCESO_REALIZAR
Imports PF = Compartida.ForAll.PROCESO_FINAL_REALIZAR
Imports EI = Compartida.ForAll.EDO_INSCRIPCION
Imports PC = Compartida.ForAll.PRIMER_PROCESO_CALENDARIO
Imports PM = Compartida.ForAll.PROCESOMATERIA

''' <summary>
''' Checks how ForAll.Valida_EdoMateria_ProcesoRealizar picks a PROCESOMATERIA action from a set of
''' inputs, and whether it clears its ByRef message flag. The inputs are a subject's state, the
''' process being run, the final-process type, the enrolment state, a web flag and the first
''' calendar process. The tests also check how Regresa_Modificar_Lista folds a pending list into a
''' running modify flag. Decide writes each call as the action name plus "-" when the flag was
''' cleared, so the tests compare whole tables of outcomes. Several tests loop over enum members, so
''' their expected arrays follow the enum declaration order.
''' </summary>
Public Class ProcesoRealizarPruebas

    Private ReadOnly fa As New ForAll()

    ' Resultado y, con "-", si se apagó mostrar_mensaje.
    Private Function Decide(edo As E, proceso As PR, tipo As PF,
                            edoInsertada As EI, Optional esWeb As Boolean = False,
                            Optional primero As PC = PC.ALTAS) As String
        Dim mostrar As Boolean = True
        ' The callee takes the flag third and esWeb last, which differs from Decide's own
        ' parameter order, so this mapping must be kept if either signature changes.
        Dim r = fa.Valida_EdoMateria_ProcesoRealizar(edo, proceso, mostrar, edoInsertada, tipo, primero, esWeb)
        ' For example, PRE under E_INSCRIPCION gives "NADA-", while NOB in web pre-enrolment gives
        ' "INSERTA" and leaves the flag untouched.
        Return r.ToString() & If(mostrar, "", "-")
    End Function

    <Fact>
    Public Sub MapaDelAlumno_DecideQueHacerConCadaMateria()
        ' Index 0 (NOB) should be inserted, index 1 (PRE) removed, and AP1 and CUR left alone.
        Dim kardex = {E.NOB, E.PRE, E.AP1, E.CUR}
        Dim inserta As New List(Of Integer), elimina As New List(Of Integer)
        Dim faltantes As New ArrayList
        Dim modificar As Boolean = True
        For i As Integer = 0 To kardex.Length - 1
            Dim mostrar As Boolean = True
            Select Case fa.Valida_EdoMateria_ProcesoRealizar(kardex(i), PR.PREINSCRIBIR, mostrar, EI.DESCONOCIDO, PF.I_PRE_INSCRIPCION, PC.PREINS_NORM, True)
                Case PM.INSERTA : inserta.Add(i) : faltantes.Add(kardex(i))
                Case PM.ELIMINA : elimina.Add(i)
            End Select
            Assert.True(mostrar)
            ' Folded after every subject: once NOB is added to faltantes, the flag turns False and
            ' stays False for the rest of the loop.
            modificar = fa.Regresa_Modificar_Lista(modificar, faltantes)
        Next
        Assert.Equal({0}, inserta.ToArray())
        Assert.Equal({1}, elimina.ToArray())
        Assert.False(modificar)
    End Sub

    <Fact>
    Public Sub Preinscripcion_EliminaPreNadaAprobadasOCursandoInsertaLoDemas()
        For Each proceso In {PR.PREINSCRIBIR, PR.PREINSCRIBIR_POSGRADO}
            Dim r As New List(Of String)
            ' Iterates every EDOMATERIAS member in declaration order, so adding or reordering
            ' members changes the expected string.
            For Each edo As E In [Enum].GetValues(GetType(E))
                r.Add(edo.ToString() & "=" & Decide(edo, proceso, PF.TODO, EI.INSCRITA))
            Next
            ' Only PRE is removed. AP1-AP3, CUR, RC2 and REV_CUR stay, every other state is
            ' inserted, and no result clears the flag.
            Assert.Equal("NOC=INSERTA AP1=NADA AP2=NADA AP3=NADA REP=INSERTA SDE=INSERTA CUR=NADA PCU=INSERTA NOP=INSERTA " &
                         "NOB=INSERTA RC2=NADA SIG=INSERTA PRE=ELIMINA REV_CUR=NADA AUTO=INSERTA", String.Join(" ", r))
        Next
    End Sub

    <Fact>
    Public Sub Inscripcion_PreSeInsertaSoloEnInscripcionOTodo()
        Dim I = PR.INSCRIBIR, P = PR.INSCRIBIR_POSGRADO
        Dim pre = E.PRE, des = EI.DESCONOCIDO
        Assert.Equal({"INSERTA", "INSERTA", "NADA-", "NADA-"},
                     {Decide(pre, I, PF.I_INSCRIPCION, des), Decide(pre, P, PF.TODO, des),
                      Decide(pre, I, PF.E_INSCRIPCION, des), Decide(pre, P, PF.I_PRE_INSCRIPCION, des)})
        ' Estados que no son PRE ni se cursan, y procesos que no son de (pre)inscripción: NADA sin tocar el aviso.
        Assert.Equal({"NADA", "NADA", "NADA", "NADA"},
                     {Decide(E.AP1, I, PF.TODO, des), Decide(E.NOB, P, PF.TODO, des, True),
                      Decide(E.NOB, PR.BAJA, PF.TODO, des), Decide(pre, PR.SIN_ESPECIFICAR, PF.TODO, des)})
    End Sub

    <Fact>
    Public Sub Inscripcion_CursandoEnWeb_BajasEInscripcionNormalEliminan()
        Dim I = PR.INSCRIBIR, todo = PF.TODO
        Dim r As New List(Of String)
        ' A CUR subject requesting addition on the web is removed after BAJAS, BAJAS_DUI or
        ' INSC_NORM, but ALTAS gives NADA and clears the flag.
        For Each primero In {PC.BAJAS, PC.BAJAS_DUI, PC.INSC_NORM, PC.ALTAS}
            r.Add(Decide(E.CUR, I, PF.E_INSCRIPCION, EI.SOLICITA_ALTA, True, primero))
        Next
        For Each edoIns In {EI.INSCRITA, EI.DESCONOCIDO, EI.SOLICITA_ALTA}
            ' REV_CUR with the default ALTAS is removed for INSCRITA and DESCONOCIDO but not for
            ' SOLICITA_ALTA.
            r.Add(Decide(E.REV_CUR, I, todo, edoIns, True))
        Next
        r.Add(Decide(E.RC2, PR.INSCRIBIR_POSGRADO, PF.I_INSCRIPCION, EI.INSCRITA, True))
        Assert.Equal({"ELIMINA", "ELIMINA", "ELIMINA", "NADA-", "ELIMINA", "ELIMINA", "NADA-", "NADA-"}, r.ToArray())
    End Sub

    <Fact>
    Public Sub Inscripcion_CursandoEnComunidad_SegunTipoYEstadoInscrito()
        Dim r As New List(Of String)
        ' The outer loop runs over the type and the inner one over the enrolment state, so each
        ' row of four in the expected array is one type; I_PRE_INSCRIPCION gives NADA- in every
        ' column.
        For Each tipo In {PF.E_INSCRIPCION, PF.I_INSCRIPCION, PF.TODO, PF.I_PRE_INSCRIPCION}
            For Each edoIns As EI In [Enum].GetValues(GetType(EI))
                r.Add(Decide(E.CUR, PR.INSCRIBIR, tipo, edoIns, False, PC.BAJAS))
            Next
        Next
        ' Orden de EDO_INSCRIPCION: SOLICITA_ALTA, INSCRITA, SOLICITA_BAJA, DESCONOCIDO.
        Assert.Equal({"NADA-", "INSERTA", "ELIMINA", "NADA-",
                      "ELIMINA", "NADA-", "NADA-", "INSERTA",
                      "INSERTA", "ELIMINA", "NADA-", "ELIMINA",
                      "NADA-", "NADA-", "NADA-", "NADA-"}, r.ToArray())
    End Sub

    <Fact>
    Public Sub ModificarLista_SoloPasaAFalsoConListaConElementos()
        Dim conElementos As New ArrayList From {1, 2}
        ' Only True with a non-empty list gives False; an empty or Nothing list keeps True, and
        ' False stays False.
        Assert.Equal({False, True, True, False},
                     {fa.Regresa_Modificar_Lista(True, conElementos), fa.Regresa_Modificar_Lista(True, New ArrayList()),
                      fa.Regresa_Modificar_Lista(True, Nothing), fa.Regresa_Modificar_Lista(False, conElementos)})
    End Sub

End Class
