''' <summary>
''' Tests ForAll's level helpers against small DataTables whose untyped columns hold every value as
''' a string. Plan rows give orden_niveles as "start-end". The start, final and cut-off level
''' functions combine that text with the career code, a one-letter grade and the plan year. Other
''' tests check the distinct-level list used to reset column numbers, the rule on how many subjects
''' a level requires, social-service levels and modalities, column adjustment, and the
''' graduate-career check.
''' </summary>
Public Class NivelesPruebas
    Private Const H As String = ForAll.HABITAT

    ''' <summary>
    ''' Columns are added without a type, so they are strings: 2006 is stored as "2006", while
    ''' DBNull stays DBNull. The helper is Friend Shared, so other test classes can use it.
    ''' </summary>
    Friend Shared Function Tabla(columnas As String(), ParamArray filas As Object()()) As DataTable
        Dim dt As New DataTable()
        For Each c In columnas
            dt.Columns.Add(c)
        Next
        For Each f In filas
            dt.Rows.Add(f)
        Next
        Return dt
    End Function

    Private Shared Function Planes(ParamArray filas As Object()()) As DataTable
        Return Tabla({"clave_carrera", "clave_plan_estudios", "orden_niveles"}, filas)
    End Function

    <Fact>
    Public Sub NivelesDelPlan_InicioFinYColumnasDeNivelesLargos()
        Dim f As New ForAll()
        Dim dtPlanes = Planes({"001", 2006, "1-9"}, {"001", 2013, "2-10"}, {"002", 2013, "3-8"})
        ' Career 001 with plan 2013 finds "2-10" and starts at II. An unknown career such as 003
        ' starts at CB.
        Assert.Equal(ForAll.NIVELES.II, f.Regresa_Nivel_Iniciar2("001", "L", dtPlanes, "001", 2013))
        Assert.Equal(ForAll.NIVELES.CB, f.Regresa_Nivel_Iniciar2("001", "L", dtPlanes, "003", 2013))
        Assert.Equal(ForAll.NIVELES.II, f.Regresa_Nivel_Iniciar2(H, "L", Planes({"015", 2013, "2-10"}), "015", 2013))
        ' With HABITAT and "M" the start is I, even though no plan row for 015 exists.
        Assert.Equal(ForAll.NIVELES.I, f.Regresa_Nivel_Iniciar2(H, "M", dtPlanes, "015", 2013))
        ' 9 is the end of the first row's "1-9".
        Assert.Equal(9S, f.Regresa_Nivel_Final_para_Niveles(dtPlanes))

        ' Niveles sin repetir en el orden del plan; un nivel listado pone la columna en 0.
        Dim lniveles = f.Genera_Lista_Niveles(Tabla({"clave_materia", "nivel"}, {"10", 1}, {"11", 1}, {"12", 2}, {"13", 1}, {"14", 5}))
        ' Distinct levels come back as Short, in order of first appearance, so 1, 1, 2, 1, 5 gives
        ' 1, 2, 5.
        Assert.Equal(New Object() {1S, 2S, 5S}, lniveles.ToArray())
        Assert.True(f.Es_Nivel_Largo(5, lniveles))
        Assert.False(f.Es_Nivel_Largo(3, lniveles))
        ' A listed level such as 2 turns column 7 into 0. Level 4 is not listed, so 7 is kept.
        Assert.Equal(0S, f.Es_Nivel_Largo_Modifica_Numero_Columna(2, 7, lniveles))
        Assert.Equal(7S, f.Es_Nivel_Largo_Modifica_Numero_Columna(4, 7, lniveles))
        f.Inserta_Nivel_lniveles(lniveles, 2)
        f.Inserta_Nivel_lniveles(lniveles, 8)
        ' Level 2 is already present and is not added again; 8 is appended at the end.
        Assert.Equal(New Object() {1S, 2S, 5S, 8S}, lniveles.ToArray())
    End Sub

    <Fact>
    Public Sub NivelFinal_PorFacultadGradoYPlan()
        Dim f As New ForAll()
        Dim dt = Planes({"001", 2011, "1-10"})
        ' HABITAT with "L" gives XI, although the row ends at 10. Career 001 gives X, and "8" with
        ' no dash gives VIII.
        Assert.Equal(ForAll.NIVELES.XI, f.Regresa_Nivel_Final(H, "L", dt))
        Assert.Equal(ForAll.NIVELES.X, f.Regresa_Nivel_Final("001", "L", dt))
        Assert.Equal(ForAll.NIVELES.VIII, f.Regresa_Nivel_Final("001", "L", Planes({"001", 2011, "8"})))
        Assert.Equal(ForAll.NIVELES.X, f.Regresa_Nivel_Final2(H, "L", dt, "001", 2006))
        Assert.Equal(ForAll.NIVELES.X, f.Regresa_Nivel_Final2(H, "M", dt, "001", 2011))
        Assert.Equal(ForAll.NIVELES.VI, f.Regresa_Nivel_Final2(H, "M", dt, "001", 2013))
        Assert.Equal(ForAll.NIVELES.X, f.Regresa_Nivel_Final2("001", "M", dt, "001", 2013))
        ' Text without a dash, or a DBNull, gives -1.
        Assert.Equal(-1S, f.Regresa_Nivel_Final_para_Niveles(Planes({"001", 2011, "8"})))
        Assert.Equal(-1S, f.Regresa_Nivel_Final_para_Niveles(Planes({"001", 2011, DBNull.Value})))

        Dim dt3 = Planes({"001", 2013, "3-10"})
        Assert.Equal(ForAll.NIVELES.III, f.Regresa_Nivel_Iniciar_Ciclo(H, "L", dt3))
        Assert.Equal(ForAll.NIVELES.I, f.Regresa_Nivel_Iniciar_Ciclo(H, "M", dt3))
        Assert.Equal(ForAll.NIVELES.III, f.Regresa_Nivel_Iniciar_Ciclo("001", "M", dt3))

        ' The enum values 0 to 11 map in order: 0 gives "Curso Básico" and 11 gives "".
        Dim cortes = {"Curso Básico", "3", "3", "3", "6", "6", "6", "8", "8", "9", "10", ""}
        For n = 0 To 11
            Assert.Equal(cortes(n), f.Regresa_Nivel_Linea_Corte(CType(n, ForAll.NIVELES)))
        Next
    End Sub

    <Fact>
    Public Sub RequisitosParaAdelantar_ListasCompletasYMateriasDelNivel()
        Dim f As New ForAll()
        Dim l As New ArrayList, dt As New DataTable
        Dim linea = ForAll.TIPO_DIBUJA_PLAN.LINEA_CONOCIMIENTO, areas = ForAll.TIPO_DIBUJA_PLAN.AREAS_DPTOS
        ' The result depends on the facultad, the grade and the drawing type: HABITAT with "L" and
        ' AREAS_DPTOS needs a table, but LINEA_CONOCIMIENTO does not.
        Assert.True(f.Tiene_Listas_Requisito_Completas(dt, l, l, l, 2013, H, "M", areas))
        Assert.True(f.Tiene_Listas_Requisito_Completas(Nothing, l, l, l, 2013, H, "L", linea))
        Assert.False(f.Tiene_Listas_Requisito_Completas(Nothing, l, l, l, 2013, H, "L", areas))
        Assert.True(f.Tiene_Listas_Requisito_Completas(dt, l, Nothing, l, 2013, "001", "L", areas))

        ' Nivel 4 pide 4: 2 preinscritas (el inglés no cuenta) y 1 aprobada no bastan; con otra aprobada sí.
        Dim pre As New ArrayList
        For Each c In {"401", "402", "3001", "501"}
            pre.Add(New ForAll.MAT_PRE_INSCRITAA(c, "", "", ForAll.AREAS.TEC, c, ForAll.TIPO_MODALIDAD_PRE.NORMAL, 1, If(c = "501", 5, 4),
                                                 ForAll.TIPOMATERIAS.OBLI_NCO, 0, "A"c, ForAll.ELECTIVA_LIBRE.NO_APLICA, "", 0, False, False))
        Next
        Dim ingles = Tabla({"clave_materia"}, {"3001"})
        Dim kardex = Tabla({"estado_materia", "nivel"}, {"A", 4}, {"R", 4}, {"A", 3})
        Dim caso = ForAll.CASOS_2013.TODO_BIEN
        Assert.Contains("Es requisito preinscribir", f.Valida_Materias_Totales_Nivel_llevar(pre, 4, 4, caso, ingles, kardex))
        Assert.Equal(ForAll.CASOS_2013.REQUISITO_TODAS_NIVEL, caso)
        kardex.Rows.Add("A", 4)
        caso = ForAll.CASOS_2013.TODO_BIEN
        Assert.Equal("", f.Valida_Materias_Totales_Nivel_llevar(pre, 4, 4, caso, ingles, kardex))
        Assert.Equal(ForAll.CASOS_2013.TODO_BIEN, caso)
        ' An empty list with 0 as the third argument still returns a message.
        Assert.NotEqual("", f.Valida_Materias_Totales_Nivel_llevar(New ArrayList, 4, 0, caso, ingles, kardex))
    End Sub

    <Fact>
    Public Sub ServicioSocialColumnasYPosgrado()
        Dim f As New ForAll()
        Dim ss = Tabla({"nivel"}, {7}, {8})
        Assert.True(f.Valida_NivelServicioSocial(ss, 7))
        Assert.False(f.Valida_NivelServicioSocial(ss, 8))
        Assert.False(f.Valida_NivelServicioSocial(Nothing, 7))
        Dim nivel As Short = 0
        Assert.True(f.Regresa_NivelServicioSocial(ss, nivel))
        Assert.Equal(7S, nivel)
        ' Clone copies only the columns, so with no rows the result is False and nivel is set to
        ' -1.
        Assert.False(f.Regresa_NivelServicioSocial(ss.Clone(), nivel))
        Assert.Equal(-1S, nivel)
        Assert.Equal("B"c, f.Calcula_Nivel_Servicio_Social_Extra(7, True, "B"c))
        Assert.Equal("A"c, f.Calcula_Nivel_Servicio_Social_Extra(7, False, "B"c))
        ' With False, level 7 gives A and level 8 gives C. With True, the passed modality B is
        ' kept.
        Assert.Equal("C"c, f.Calcula_Nivel_Servicio_Social_Extra(8, False, "B"c))
        Assert.Equal("C"c, f.Regresa_Modalidad_SS_con_Autorizacion("X"c, True))
        Assert.Equal("X"c, f.Regresa_Modalidad_SS_con_Autorizacion("X"c, False))

        Dim inc As Short = 2
        ' The result depends on the plan text and on the eighth argument. For 2013 with 2, inc is
        ' reset to 0. For 2006 with a fifth argument of 1, the result is 11 and inc stays 2.
        Assert.Equal(6S, f.Ajusta_num_col_x_Plan_Facultad("2013", H, 5, 6, inc, 0, ForAll.NIVELES.I, 1, "L"c))
        Assert.Equal(5S, f.Ajusta_num_col_x_Plan_Facultad("2006", H, 5, 6, inc, 0, ForAll.NIVELES.I, 1, "L"c))
        Assert.Equal(7S, f.Ajusta_num_col_x_Plan_Facultad("2013", H, 5, 6, inc, 0, ForAll.NIVELES.I, 2, "L"c))
        Assert.Equal(0S, inc)
        inc = 2
        Assert.Equal(11S, f.Ajusta_num_col_x_Plan_Facultad("2006", H, 5, 6, inc, 1, ForAll.NIVELES.I, 2, "L"c))
        Assert.Equal(2S, inc)
        Assert.Equal(6S, f.Ajusta_num_col_x_Plan_Facultad("2006", H, 5, 6, inc, 0, ForAll.NIVELES.CB, 3, "L"c))
        Assert.Equal(5S, f.Ajusta_num_col_x_Plan_Facultad("2013", "001", 5, 6, inc, 0, ForAll.NIVELES.I, 3, "L"c))

        Assert.True(f.Es_Carrera_Valida_Posgrado(ForAll.HABITAT) AndAlso f.Es_Carrera_Valida_Posgrado("026"))
        ' "18", "001" and Nothing are all rejected.
        Assert.False(f.Es_Carrera_Valida_Posgrado("18") OrElse f.Es_Carrera_Valida_Posgrado("001") OrElse f.Es_Carrera_Valida_Posgrado(Nothing))
    End Sub
End Class
