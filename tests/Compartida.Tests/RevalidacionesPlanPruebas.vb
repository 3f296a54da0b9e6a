''' <summary>
''' Tests ForAll's plan-level revalidation lookups against an in-memory catalog of MAT_REVALIDADAA
''' entries and small DataTables from NivelesPruebas.Tabla and EstadoKardexPruebas.Kardex. Each
''' catalog entry holds a revalidated key, a taken key, a plan and an inclusive flag.
''' BuscaMateriaRevalidada splits the revalidations of a plan subject into a main list and an
''' elective list according to the taken subject's type. Busca_Clave_Regresar_Revalidacion chooses
''' which revalidated key to return for a taken subject from plan levels and kardex approvals. Other
''' calls read revalidation keys and elective membership straight from tables, and each test builds
''' its own ForAll and data.
''' </summary>
Public Class RevalidacionesPlanPruebas
    ''' <summary>
    ''' Each subject's name is "M" followed by its key; the type is the only field the tests vary.
    ''' </summary>
    Private Shared Function Materia(clave As Integer, tipo As Short) As ForAll.MATERIAS
        Return New ForAll.MATERIAS(clave, "M" & clave, "", 1, 8, tipo, ForAll.AREAS.TEC, 1)
    End Function

    Private Shared Function Rev(revalidada As Integer, llevada As Integer, plan As String, Optional incluyente As Boolean = False) As ForAll.MAT_REVALIDADAA
        Return New ForAll.MAT_REVALIDADAA(revalidada, llevada, plan, 1, incluyente)
    End Function

    <Fact>
    Public Sub BuscaMateriaRevalidada_ReparteLasRevalidacionesDeUnaMateriaDelPlan()
        Dim f As New ForAll()
        ' 500 se revalida con 101 (obligatoria) y con 102 (electiva, tipo 4); 600 con 103.
        Dim catalogo As New ArrayList From {Rev(500, 101, "2006", True), Rev(500, 102, "2006"), Rev(600, 103, "2006")}
        Dim materias As New ArrayList From {Materia(101, 1), Materia(102, 4), Materia(103, 1)}
        ' Plan levels: 500 at level 3 and 600 at level 4.
        Dim nivelesPlan = NivelesPruebas.Tabla({"clave_materia", "nivel"}, {"500", 3}, {"600", 4})
        Dim encontro As Boolean
        Dim modalidad = ForAll.TIPO_MODALIDAD_PRE.NORMAL
        ' Both lists start as Nothing and are filled by the call.
        Dim principales As ArrayList = Nothing, electivas As ArrayList = Nothing
        ' 500 is found even though the year passed is 2013 and the entries are in plan 2006.
        f.BuscaMateriaRevalidada(catalogo, "500", 2013, "001", encontro, modalidad, ForAll.EDOMATERIAS.PRE, principales, New ArrayList,
                                 electivas, nivelesPlan, materias, ForAll.OPCION_PREINSCRIPCION.NORMAL)
        Assert.True(encontro)
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.REV_NORMAL, modalidad)
        Dim p = DirectCast(principales(0), ForAll.MAT_REV_USADAA), e = DirectCast(electivas(0), ForAll.MAT_REV_USADAA)
        Assert.Equal({1, 1}, {principales.Count, electivas.Count})
        ' The type 1 subject 101 goes to principales and keeps its inclusive flag and PRE state;
        ' the type 4 subject 102 goes to electivas.
        Assert.Equal({"101", "500", "2006"}, {p.Clave, p.CLaveRevalidada, CStr(p.Plan)})
        Assert.Equal(ForAll.EDOMATERIAS.PRE, p.Estado)
        Assert.True(p.incluyente)
        Assert.Equal({"102", "500"}, {e.Clave, e.CLaveRevalidada})

        ' Sin revalidación: encontro vuelve a False y la modalidad no cambia.
        modalidad = ForAll.TIPO_MODALIDAD_PRE.NORMAL
        ' 700 has no catalog entry.
        f.BuscaMateriaRevalidada(catalogo, "700", 2013, "001", encontro, modalidad, ForAll.EDOMATERIAS.PRE, principales, New ArrayList,
                                 electivas, nivelesPlan, materias, ForAll.OPCION_PREINSCRIPCION.NORMAL)
        Assert.False(encontro)
        Assert.Equal(ForAll.TIPO_MODALIDAD_PRE.NORMAL, modalidad)
    End Sub

    <Fact>
    Public Sub RevalidaElectiva_SoloLibreDelUltimoPlanYTablasDeElectivas()
        Dim f As New ForAll()
        ' Only 500 qualifies: its taken subject 201 has type 6 and its entry is in plan 2013.
        Dim catalogo As New ArrayList From {Rev(500, 201, "2013"), Rev(501, 202, "2013"), Rev(502, 201, "2006"), Rev(503, 203, "2013")}
        Dim materias As New ArrayList From {Materia(201, 6), Materia(202, 4)}
        Assert.True(f.Busca_Revalida_Electiva("500", 2013, "001", catalogo, 2013, materias))
        Assert.False(f.Busca_Revalida_Electiva("501", 2013, "001", catalogo, 2013, materias)) ' tipo 4
        Assert.False(f.Busca_Revalida_Electiva("502", 2013, "001", catalogo, 2013, materias)) ' otro plan
        Assert.False(f.Busca_Revalida_Electiva("503", 2013, "001", catalogo, 2013, materias)) ' llevada fuera del catálogo

        Dim dt = NivelesPruebas.Tabla({"clave_materia"}, {"300"}, {"301"})
        ' The result is the string "True" when the key is in the clave_materia column, and "False"
        ' when it is not or when the table is Nothing.
        Assert.Equal("True", f.Revalida_Electiva_Complementaria(dt, "301"))
        Assert.Equal("False", f.Revalida_Electiva_Complementaria(dt, "302"))
        Assert.Equal("False", f.Revalida_Electiva_Complementaria(Nothing, "301"))
        Assert.Equal("True", f.Revalida_Electiva_Profundizacion(dt, "300"))
    End Sub

    <Fact>
    Public Sub ClaveARegresar_NoAprobadaDeMenorNivelYRevalidacionesDeTablas()
        Dim f As New ForAll()
        ' The plan levels decide which revalidated key is returned; 504 has no level row.
        Dim plan = NivelesPruebas.Tabla({"clave_materia", "nivel"}, {"501", 3}, {"502", 5}, {"503", 2}, {"505", 4})
        ' La materia llevada 900 revalida a 501, 502 y 503 en el plan 2013; 800 a 504 en otro plan.
        Dim catalogo As New ArrayList From {Rev(501, 900, "2013"), Rev(502, 900, "2013"), Rev(503, 900, "2013"), Rev(504, 800, "2006")}
        Dim edo = ForAll.EDOMATERIAS.CUR, esta As Boolean
        Dim encontradas As New ArrayList
        ' With no approvals in the kardex, 503 (level 2, the lowest) is returned, all three
        ' matches are recorded under taken key 900, and edo moves from CUR to REV_CUR.
        Assert.Equal("503", f.Busca_Clave_Regresar_Revalidacion("900", "2013", "001", EstadoKardexPruebas.Kardex(), plan, 0, 0, catalogo, edo, esta, encontradas))
        Assert.Equal(ForAll.EDOMATERIAS.REV_CUR, edo)
        Assert.Equal(3, encontradas.Count)
        Assert.Equal("900", DirectCast(encontradas(0), ForAll.MAT_REV_USADAA).Clave)
        ' Vuelta a 501 (nivel 3) tras 502 (nivel 5), tampoco la reemplaza 505 (nivel 4).
        Dim tres As New ArrayList From {Rev(501, 900, "2013"), Rev(502, 900, "2013"), Rev(505, 900, "2013")}
        ' Across levels 3, 5 and 4, the lowest, 501, is returned.
        Assert.Equal("501", f.Busca_Clave_Regresar_Revalidacion("900", "2013", "001", EstadoKardexPruebas.Kardex(), plan, 0, 0, tres, edo, esta, New ArrayList))

        ' 501 ya aprobada: no se anota y la reemplaza la siguiente no aprobada aunque sea de nivel mayor.
        Dim ds = EstadoKardexPruebas.Kardex({501, "A", 1, 1})
        catalogo.RemoveAt(2)
        encontradas.Clear()
        edo = ForAll.EDOMATERIAS.PCU
        esta = False
        ' 501 is approved, so it is skipped and not recorded, and 503 was removed from the
        ' catalog; 502 is returned although its level is 5, and PCU is kept.
        Assert.Equal("502", f.Busca_Clave_Regresar_Revalidacion("900", "2013", "001", ds, plan, 0, 0, catalogo, edo, esta, encontradas))
        Assert.Equal(1, encontradas.Count)
        Assert.Equal("502", DirectCast(encontradas(0), ForAll.MAT_REV_USADAA).CLaveRevalidada)
        Assert.Equal(ForAll.EDOMATERIAS.PCU, edo)
        ' 800's only entry is in plan 2006, so an empty string is returned.
        Assert.Equal("", f.Busca_Clave_Regresar_Revalidacion("800", "2013", "001", ds, plan, 0, 0, catalogo, edo, esta, encontradas))

        ' Revalidación normal: primer renglón cuya clave se lee; un nulo pasa al siguiente.
        Dim dt = NivelesPruebas.Tabla({"clave_materia", "clave_materia_revalidacion_normal"}, {"10", DBNull.Value}, {"10", "77"}, {"11", "88"})
        ' The first row for 10 has a null key and is skipped, so 77 comes from the next row; an
        ' unknown key gives an empty string.
        Assert.Equal("77", f.Regresa_Clave_Materia_Revalidacion_Normal(dt, "10"))
        Assert.Equal("88", f.Regresa_Clave_Materia_Revalidacion_Normal(dt, "11"))
        Assert.Equal("", f.Regresa_Clave_Materia_Revalidacion_Normal(dt, "12"))

        ' Revalidación temporal en ambos sentidos; una electiva de tipo no listado no llega a la base.
        Dim temp = NivelesPruebas.Tabla({"clave_mat_plan", "clave_mat_reval", "rpe_autorizo"}, {"20", "30", "111"}, {"21", "31", "222"})
        Dim elec = NivelesPruebas.Tabla({"clave_mat_plan", "id_tipo_electiva"}, {"40", 9})
        Dim tiposE = NivelesPruebas.Tabla({"id_tipo_electiva", "nombre"}, {1, "Libre"})
        Dim esClave = True, rpe = ""
        ' A plan key maps forward through clave_mat_plan, and a revalidation key maps back through
        ' clave_mat_reval; each match sets rpe from rpe_autorizo.
        Assert.Equal("30", f.RegresaMateriaRev_DataTables(temp, elec, "20", tiposE, esClave, rpe, Nothing))
        Assert.Equal("111", rpe)
        Assert.Equal("21", f.RegresaMateriaRev_DataTables(temp, elec, "31", tiposE, esClave, rpe, Nothing))
        Assert.Equal("222", rpe)
        Assert.True(esClave)
        ' 40 is an elective of type 9, which the types table does not list, so the result is "0",
        ' esClave becomes False and rpe is not changed.
        Assert.Equal("0", f.RegresaMateriaRev_DataTables(temp, elec, "40", tiposE, esClave, rpe, Nothing))
        Assert.False(esClave)
        Assert.Equal("222", rpe)
    End Sub
End Class
