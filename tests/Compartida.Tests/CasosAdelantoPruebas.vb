Imports C13 = Compartida.ForAll.CASOS_2013
Imports Caso = Compartida.ForAll.CASO_ALUMNO_ADELANTADO

' J19: reglas de adelanto de materias (casos del alumno, niveles 9 y 10) contra el sustituto de SQL Server.
Public Class CasosAdelantoPruebas
    Implements IClassFixture(Of BaseDatosPrueba)
    Private ReadOnly bd As BaseDatosPrueba
    Private ReadOnly f As New ForAll()
    Private ReadOnly ingles As DataTable = NivelesPruebas.Tabla({"clave_materia"}, {"3500"})
    Private ReadOnly dtKardex As DataTable = NivelesPruebas.Tabla({"estado_materia", "nivel"})
    Private ReadOnly materias As New ArrayList From {New ForAll.MATERIAS(1001, "Proyecto II", "", 1, 8, 1, ForAll.AREAS.TAL, 10)}

    ' Carrera 003, plan 2014 de niveles 1 a 10: antes del nivel 9 están 101, 102, 201, 501 y 801.
    Public Sub New(bd As BaseDatosPrueba)
        Me.bd = bd
        If CInt(bd.Valor("select count(*) from PlanesEstudios where clave_carrera = '003'")) > 0 Then Return
        Dim sql = "insert into PlanesEstudios values ('003', 2014, '1-10', 'S', 'Plan 2014');"
        For Each m In {"101 Álgebra", "102 Cálculo", "201 Física", "501 Dibujo", "801 Estática", "901 Proyecto I", "902 Ética", "1001 Proyecto II", "1002 Seminario"}
            Dim p = m.Split(" "c)
            sql &= $"insert into Materias (clave_materia, nombre) values ({p(0)}, '{String.Join(" ", p.Skip(1))}');" &
                   $"insert into MateriasxPlanEstudios (clave_carrera, clave_plan_estudios, clave_materia, nivel) values ('003', 2014, {p(0)}, {CInt(p(0)) \ 100});"
        Next
        bd.Ejecuta(sql)
    End Sub

    Private Sub Alumno(clave As Integer, promedio As String, Optional ss As Integer = 0, Optional pp As Integer = 0)
        bd.Ejecuta($"insert into AlumnosDatosFacultad (clave_unica, clave_carrera, clave_plan_estudios, generacion, promedio, servicio_social_liberado, practicas_liberadas) values ({clave}, '003', 2014, 2019, {promedio}, {ss}, {pp})")
    End Sub

    Private Sub Kardex(clave As Integer, estado As String, ParamArray claves As Integer())
        For Each m In claves
            bd.Ejecuta($"insert into kardex (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_materia, clave_ciclo_escolar, periodo, estado_materia) values ({clave}, '003', 2014, 2019, {m}, '2023-2024', 'S2', '{estado}')")
        Next
    End Sub

    ' Pre-inscritas con nivel = clave \ 100.
    Private Shared Function Lista(ParamArray claves As Integer()) As ArrayList
        Dim l As New ArrayList
        For Each c In claves
            l.Add(New ForAll.MAT_PRE_INSCRITAA(c.ToString(), "", "", ForAll.AREAS.TEC, c.ToString(), ForAll.TIPO_MODALIDAD_PRE.NORMAL, 1, CShort(c \ 100),
                                             ForAll.TIPOMATERIAS.OBLI_NCO, 0, "A"c, ForAll.ELECTIVA_LIBRE.NO_APLICA, "", 0, False, False))
        Next
        Return l
    End Function

    ' Como la llama el programa de pre-inscripción: 3 materias por nivel, ciclo 2024-2025 S1, nivel a llevar 10.
    Private Function Valida(caso As Caso, pre As ArrayList, clave As Integer, materia As Integer, adelantar As Short, ByRef c As C13,
                            Optional xGen As Short = 6, Optional ingreso As ForAll.TINGRESO = ForAll.TINGRESO.EXAMEN_ADM,
                            Optional tipo As ForAll.TIPOS_MATERIAS = ForAll.TIPOS_MATERIAS.OBLIGATORIA, Optional cadena As String = "preinscritas") As String
        c = C13.TODO_BIEN
        Return f.Valida_Materia_x_Caso_Alumno_v2(caso, pre, "M", materia.ToString(), CShort(If(materia = 3500, 7, materia \ 100)), adelantar, "", 3, cadena, New ArrayList From {1, 2}, c, ingles,
                                                 clave.ToString(), "003", 2014, "2024-2025", "S1", 2019, dtKardex, bd.CadenaConexion, New Valida_Ultimo_Nivel.UltimoNivel, 10,
                                                 ingreso, bd.Conexion(), "003", materias, xGen, tipo)
    End Function

    <Fact>
    Public Sub AdelantaMateriasSegunElCasoDelAlumno()
        Alumno(3001, "8.5")
        Dim c As C13
        Dim pre = Lista(501, 502, 503, 601)
        Assert.Equal("", Valida(Caso.APARTIR_NIVEL_3, pre, 3001, 602, 6, c)) : Assert.Equal(C13.TODO_BIEN, c)
        Assert.Equal("", Valida(Caso.NIVEL_CASI_9, pre, 3001, 602, 6, c))
        Assert.Equal("No es posible adelantar materias, de este nivel. ", Valida(Caso.NINGUNO, pre, 3001, 602, 6, c)) : Assert.Equal(C13.QUIERE_ADELANTAR, c)
        Assert.Equal("", Valida(Caso.NINGUNO, pre, 3001, 3500, 6, c))
        Assert.Equal("", Valida(Caso.NINGUNO, pre, 3001, 602, 6, c, ingreso:=ForAll.TINGRESO.INTERCAMBIO))
        Assert.Equal("", Valida(Caso.NIVEL_5, pre, 3001, 602, 6, c))
        pre.AddRange(Lista(602))
        Assert.Equal("No es posible adelantar mas de 2 materias.", Valida(Caso.APARTIR_NIVEL_3, pre, 3001, 603, 6, c)) : Assert.Equal(C13.EXCEDE_LIM_MATERIAS, c)
        Assert.Equal("No es posible adelantar mas de 2 materias.", Valida(Caso.APARTIR_NIVEL_3, pre, 3001, 503, 6, c))
        Assert.True(f.Es_Materia_Adelantada(6, 6, "")) : Assert.False(f.Es_Materia_Adelantada(5, 6, ""))
    End Sub

    <Fact>
    Public Sub RequisitosParaAdelantarDesdeNivel3()
        Alumno(3002, "7.5") : Alumno(3004, "9") : Alumno(3011, "8.5")
        Dim c As C13, pre = Lista(501, 502, 503, 601)
        Assert.Equal("No cumples los requisitos para adelantar materias.", Valida(Caso.APARTIR_NIVEL_3, pre, 3002, 602, 6, c)) : Assert.Equal(C13.ERROR, c)
        Assert.Equal("Error al validar los requisitos", Valida(Caso.APARTIR_NIVEL_3, pre, 3003, 602, 6, c)) : Assert.Equal(C13.ERROR, c)
        Assert.Equal("No es posible adelantar materias.", Valida(Caso.APARTIR_NIVEL_3, pre, 3011, 402, 4, c)) : Assert.Equal(C13.EXCEDE_LIM_MATERIAS, c)
        Assert.Equal("", Valida(Caso.APARTIR_NIVEL_3, pre, 3011, 3500, 4, c))
        Assert.Equal("Es requisito preinscribir el total de las materias del nivel que debe llevar, para poder adelantar materias.",
                     Valida(Caso.APARTIR_NIVEL_3, Lista(501, 601), 3011, 602, 6, c))
        Assert.Equal(C13.REQUISITO_TODAS_NIVEL, c)
        ' Pendientes (reprobadas sin aprobar): solo quien cambió de carrera, universidad o plan adelanta, si son de su nivel o antes.
        Const pend = "Tienes materias pendientes. No puedes adelantar materias."
        Kardex(3004, "R", 201)
        Assert.Equal(pend, Valida(Caso.APARTIR_NIVEL_3, pre, 3004, 602, 6, c)) : Assert.Equal(C13.ERROR, c)
        Assert.Equal("", Valida(Caso.APARTIR_NIVEL_3, pre, 3004, 602, 6, c, ingreso:=ForAll.TINGRESO.CAMBIO_CARRERA_I))
        Assert.Equal(pend, Valida(Caso.APARTIR_NIVEL_3, pre, 3004, 602, 6, c, xGen:=9, ingreso:=ForAll.TINGRESO.CAMBIO_UNIV))
        Kardex(3004, "R", 801)
        Assert.Equal(pend, Valida(Caso.APARTIR_NIVEL_3, pre, 3004, 602, 6, c, ingreso:=ForAll.TINGRESO.CAMBIO_PLAN))
        Kardex(3004, "A", 201, 801)
        Assert.Equal("", Valida(Caso.APARTIR_NIVEL_3, pre, 3004, 602, 6, c))
    End Sub

    <Fact>
    Public Sub ListasDeMasDeNueveYElectivasLibres()
        Dim c As C13, nueve = Lista(501, 502, 503, 504, 505, 506, 507, 508, 509)
        Assert.Equal("Excede el límite de 9 materias preinscritas por semestre.", Valida(Caso.APARTIR_NIVEL_3, nueve, 3001, 602, 6, c)) : Assert.Equal(C13.EXCEDE_LIM_MATERIAS, c)
        Assert.Equal("Excede el límite de 9 materias preinscritas por semestre.", Valida(Caso.NIVEL_9, nueve, 3001, 901, 9, c))
        Assert.Equal("", Valida(Caso.NINGUNO, nueve, 3001, 501, 6, c, cadena:="inscritas"))
        Assert.Equal("No es posible adelantar materias, de este nivel.", Valida(Caso.APARTIR_NIVEL_3, Lista(501), 3001, 702, 6, c)) : Assert.Equal(C13.QUIERE_ADELANTAR, c)
        Assert.Equal("No es posible adelantar materias electivas libres, de este nivel.", Valida(Caso.NIVEL_9, Lista(501), 3001, 702, 6, c, tipo:=ForAll.TIPOS_MATERIAS.E_LIBRE))
        Assert.Equal("No es posible adelantar electiva libre, de este nivel.", Valida(Caso.NINGUNO, Lista(501), 3001, 602, 6, c, tipo:=ForAll.TIPOS_MATERIAS.E_LIBRE))
        Assert.Equal("No es posible adelantar materias.", Valida(Caso.NINGUNO, Nothing, 3001, 602, 6, c))
        Assert.Equal("", Valida(Caso.NINGUNO, Nothing, 3001, 602, 6, c, tipo:=ForAll.TIPOS_MATERIAS.E_LIBRE))
        Assert.Equal("Es necesario que preinscriba todas las materias de su nivel, para poder adelantar materias.", Valida(Caso.APARTIR_NIVEL_3, Nothing, 3001, 602, 6, c))
        Assert.Equal(C13.REQUISITO_TODAS_NIVEL, c)
        Assert.Equal("", Valida(Caso.APARTIR_NIVEL_3, Nothing, 3001, 602, 6, c, cadena:="inscritas"))
        ' Valida_LIMITE_MATERIAS: el límite, la lista inscrita y un error que ya venía.
        Dim err = ""
        Assert.False(f.Valida_LIMITE_MATERIAS(nueve, err, "preinscritas", Nothing, c)) : Assert.Equal("Excede el límite de 9 materias preinscritas por semestre.", err)
        err = "" : Assert.True(f.Valida_LIMITE_MATERIAS(nueve, err, "inscritas", Lista(501), c))
        err = "previo" : Assert.False(f.Valida_LIMITE_MATERIAS(Nothing, err, "preinscritas", Nothing, c))
    End Sub

    <Fact>
    Public Sub RequisitosDelNivel9()
        Alumno(3005, "8.2") : Alumno(3006, "9.5")
        Kardex(3005, "A", 101, 102, 201, 501) : Kardex(3006, "A", 101, 102, 201, 501)
        bd.Ejecuta("insert into AlumnosPre_Inscripciones (clave_unica, cve_carrera, cve_plan_estudios, generacion, clave_ciclo_escolar, periodo, clave_materia) values (3006, '003', 2014, 2019, '2024-2025', 'S1', 801)")
        Dim ds = f.Regresa_Requisitos_Nivel_9_BD("3006", "003", "2014", "2024-2025", "S1", 2019, 9, bd.Conexion())
        Assert.Equal({5L, 4L, 1L}, {ds.Tables(0).Rows(0)(0), ds.Tables(1).Rows(0)(0), ds.Tables(2).Rows(0)(0)}.Select(Function(x) CLng(x)))
        Assert.Equal(9.5, CDbl(ds.Tables(3).Rows(0)(0)))
        Assert.False(f.ValidaRequisitosNivel9("3005", "003", "2014", "2024-2025", "S1", 2019, 9, bd.Conexion(), Caso.NIVEL_9))
        Dim c As C13, pre = Lista(901, 902, 903)
        Assert.Equal("No cumples los requisitos para llevar NIVEL 9." & vbCrLf & vbCrLf & "(Es necesario tener aprobadas todas las materias anteriores al nivel).",
                     Valida(Caso.NIVEL_9, pre, 3005, 901, 10, c))
        Assert.Equal(C13.ERROR, c)
        Assert.Equal("No cumples los requisitos para adelantar despues del NIVEL 9.", Valida(Caso.NIVEL_9, pre, 3005, 1001, 10, c))
        Assert.Equal("No cumples los requisitos para adelantar NIVEL 9.", Valida(Caso.NIVEL_9, Lista(801, 802, 803), 3005, 901, 9, c))
        ' Desde el nivel 9 (V2): con promedio de 9 o menos cuentan solo las aprobadas; arriba de 9, también las que lleva.
        Assert.Equal("No cumples los requisitos para llevar NIVEL 9", Valida(Caso.APARTIR_NIVEL_9, pre, 3005, 901, 9, c)) : Assert.Equal(C13.REQUISITO_TODAS_NIVEL, c)
        Assert.Equal("", Valida(Caso.APARTIR_NIVEL_9, pre, 3006, 901, 9, c))
        Kardex(3005, "A", 801)
        Assert.True(f.ValidaRequisitosNivel9("3005", "003", "2014", "2024-2025", "S1", 2019, 9, bd.Conexion(), Caso.NIVEL_9))
        Assert.Equal("", Valida(Caso.NIVEL_9, pre, 3005, 901, 10, c))
        Assert.Equal("", Valida(Caso.NIVEL_9, pre, 3005, 1001, 10, c))
        Assert.Equal("", Valida(Caso.APARTIR_NIVEL_9, pre, 3005, 901, 9, c))
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.Null(f.Regresa_Requisitos_Nivel_9_BD("3005", "003", "2014", "2024-2025", "S1", 2019, 9, abierta))
        End Using
    End Sub

    <Fact>
    Public Sub RequisitosDelUltimoNivel()
        Alumno(3007, "8", 0, 0) : Alumno(3008, "8", 1, 0) : Alumno(3009, "8", 1, 1)
        For Each a In {3007, 3008, 3009}
            Kardex(a, "A", 101, 102, 201, 501)
        Next
        Dim c As C13, pre = Lista(901, 902, 903)
        Assert.Equal("Faltan materias requisito por cursar: Estática,  Proyecto I,  Ética", Valida(Caso.NIVEL_10, pre, 3007, 1001, 10, c, xGen:=10))
        Assert.Equal(C13.ERROR, c)
        Assert.Equal("Faltan materias requisito por cursar: Estática", Valida(Caso.NIVEL_10, pre, 3007, 1001, 10, c, xGen:=11))
        For Each a In {3007, 3008, 3009}
            Kardex(a, "A", 801, 901, 902)
        Next
        Assert.Equal("Es requisito tener liberado el Servicio Social.", Valida(Caso.NIVEL_10, pre, 3007, 1001, 10, c, xGen:=10))
        Assert.Equal("Es requisito tener liberadas las Prácticas Profesionales.", Valida(Caso.NIVEL_10, pre, 3008, 1001, 10, c, xGen:=10))
        Assert.Equal("", Valida(Caso.NIVEL_10, pre, 3009, 1001, 10, c, xGen:=10)) : Assert.Equal(C13.TODO_BIEN, c)
        Assert.Equal("", Valida(Caso.NIVEL_10, pre, 3007, 1001, 10, c, xGen:=10, cadena:="inscritas"))
        ' Un nivel que no es el último revisa hacia atrás con las reglas del nivel 9.
        Assert.Equal("", Valida(Caso.NIVEL_10, pre, 3007, 901, 10, c, xGen:=10))
        Using abierta = bd.Conexion()
            abierta.Open()
            Dim err = ""
            Assert.Null(f.Regresa_Requisitos_Nivel_10_BD("3007", "003", "2014", 2019, 10, abierta, err))
            Assert.Equal("Ocurrió un error al validar los requisitos.", err)
        End Using
    End Sub

    <Fact>
    Public Sub PendientesDelUltimoNivelYBorrarAdelantadas()
        Kardex(3010, "R", 901, 1001) : Kardex(3010, "A", 902, 801) : Kardex(3010, "R", 901)
        Dim consejo As New ArrayList
        Assert.Equal("NO es posible pre-inscribirlo, es necesario que apruebes las Materias: " & vbNewLine & "Proyecto I, Proyecto II",
                     f.Existen_Materias_Pendiendtes_Ultimo_Nivel_TE("3010", bd.Conexion(), "1002", "2014", "003", 2019, consejo, "1002"))
        Dim cond = CType(consejo(0), ForAll.INSCRIPCIONXCONSEJO)
        Assert.Equal("1002", cond.RegresaClaveMateria) : Assert.Equal(ForAll.TIPOSCONDICION.FALTAN_MAT_PENDIENTES, cond.RegresaTipoCondicion)
        Assert.Equal({"901", "1001"}, cond.Regresa_lMateriasCondicionales.Cast(Of Object).Select(Function(x) CStr(x)))
        Assert.Equal("NO es posible pre-inscribirlo, es necesario que apruebes la Materia: " & vbNewLine & "Proyecto I",
                     f.Existen_Materias_Pendiendtes_Ultimo_Nivel_TE("3010", bd.Conexion(), "1001", "2014", "003", 2019, New ArrayList, "1001"))
        Kardex(3010, "A", 901, 1001)
        Assert.Equal("", f.Existen_Materias_Pendiendtes_Ultimo_Nivel_TE("3010", bd.Conexion(), "1002", "2014", "003", 2019, consejo, "1002"))
        Using abierta = bd.Conexion()
            abierta.Open()
            Assert.Equal("Ocurrió un error al validar la Materia.", f.Existen_Materias_Pendiendtes_Ultimo_Nivel_TE("3010", abierta, "1002", "2014", "003", 2019, consejo, "1002"))
        End Using
        ' Borrar una materia del nivel que lleva avisa si hay adelantadas (el inglés no cuenta).
        Dim msg = f.Valida_Permitir_Borrar_Materia(Lista(501, 601), 5, 6, 5, ingles, False)
        Assert.StartsWith("Tiene materias adelantadas preinscritas.", msg) : Assert.EndsWith("¿Desea continuar?", msg)
        Assert.Equal("", f.Valida_Permitir_Borrar_Materia(Lista(501, 601), 6, 6, 5, ingles, False))
        Dim ins As New ArrayList From {New ForAll.MAT_INSCRITAA("501", 1, "501", 4, 5, ForAll.TIPOMATERIAS.OBLI_NCO, ForAll.EDO_INSCRIPCION.INSCRITA, "", "001", 1),
                                       New ForAll.MAT_INSCRITAA("3500", 1, "3500", 4, 6, ForAll.TIPOMATERIAS.OBLI_NCO, ForAll.EDO_INSCRIPCION.INSCRITA, "", "001", 1)}
        Assert.Equal("", f.Valida_Permitir_Borrar_Materia(ins, 5, 6, 5, ingles, True))
        ins.Add(New ForAll.MAT_INSCRITAA("601", 1, "601", 4, 6, ForAll.TIPOMATERIAS.OBLI_NCO, ForAll.EDO_INSCRIPCION.INSCRITA, "", "001", 1))
        Assert.StartsWith("Tiene materias adelantadas inscritas.", f.Valida_Permitir_Borrar_Materia(ins, 5, 6, 5, ingles, True))
    End Sub
End Class
