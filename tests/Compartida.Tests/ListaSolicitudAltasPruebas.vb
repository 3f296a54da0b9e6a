' lista de solicitudes de alta (ArrayList de ForAll.MAT_SOL_ALTAS).
Public Class ListaSolicitudAltasPruebas
    Private ReadOnly f As New ForAll()

    ''' <summary>
    ''' Builds four requests shared by both tests. Clave 1003 appears twice: at index 1 with
    ''' revalidated key "2005", and again at index 3. This lets the tests tell a match on
    ''' clave_materia apart from a match on the revalidated key, and shows that only the first
    ''' duplicate is touched. The states are mixed to show that marking ignores them.
    ''' </summary>
    Private Shared Function Solicitudes() As ArrayList
        Return New ArrayList From {New ForAll.MAT_SOL_ALTAS("1001", "", ForAll.EDO_INSCRIPCION.SOLICITA_ALTA),
                                   New ForAll.MAT_SOL_ALTAS("1003", "2005", ForAll.EDO_INSCRIPCION.SOLICITA_ALTA),
                                   New ForAll.MAT_SOL_ALTAS("1002", "", ForAll.EDO_INSCRIPCION.INSCRITA),
                                   New ForAll.MAT_SOL_ALTAS("1003", "", ForAll.EDO_INSCRIPCION.SOLICITA_BAJA)}
    End Function

    ' "clave:usada" de cada solicitud, en el orden de la lista.
    Private Shared Function Resumen(l As ArrayList) As String
        ' Each entry prints as clave:usada. Entries that have not been touched print False.
        Return String.Join(",", l.Cast(Of ForAll.MAT_SOL_ALTAS)().Select(Function(s) s.RegresaClaveMateria & ":" & s.RegresaUsada.ToString()))
    End Function

    <Fact>
    Public Sub BuscarYMarcarSolicitud_ComoElPrograma()
        Dim l = Solicitudes()
        Assert.True(f.Existe_Materia_Lista_Solicitadas(l, "1002"))
        Assert.False(f.Existe_Materia_Lista_Solicitadas(l, "9999"))

        Dim r = f.MarcarUsada_Lista_Mat_Solicita_Altas(l, "1002", True)
        ' The returned list is the same instance, so marking changes its entries in place and does
        ' not build a copy.
        Assert.Same(l, r)
        Assert.Equal("1001:False,1003:False,1002:True,1003:False", Resumen(l))
        ' Marking index 2 as used leaves its inscription state INSCRITA.
        Assert.Equal(ForAll.EDO_INSCRIPCION.INSCRITA, CType(l(2), ForAll.MAT_SOL_ALTAS).RegresaEdoInscripcion)
    End Sub

    <Fact>
    Public Sub Solicitudes_SoloPorClave_PrimeraCoincidencia_y_ListasVacias()
        Dim l = Solicitudes()
        ' Sólo cuenta la clave de la materia, no la revalidada.
        Assert.False(f.Existe_Materia_Lista_Solicitadas(l, "2005"))
        ' Con clave repetida se marca sólo la primera; False la desmarca; una clave ausente no cambia nada.
        f.MarcarUsada_Lista_Mat_Solicita_Altas(l, "1003", True)
        Assert.Equal("1001:False,1003:True,1002:False,1003:False", Resumen(l))
        Assert.Equal("2005", CType(l(1), ForAll.MAT_SOL_ALTAS).clave_materia_revalidada1)
        ' "2005" is only the revalidated key of index 1, so this call marks nothing, as the next
        ' summary confirms.
        f.MarcarUsada_Lista_Mat_Solicita_Altas(l, "2005", True)
        f.MarcarUsada_Lista_Mat_Solicita_Altas(l, "1003", False)
        Assert.Equal("1001:False,1003:False,1002:False,1003:False", Resumen(l))

        ' With a Nothing or empty list the search gives False. Marking returns Nothing for Nothing
        ' and an empty list for an empty one.
        Assert.False(f.Existe_Materia_Lista_Solicitadas(Nothing, "1001"))
        Assert.False(f.Existe_Materia_Lista_Solicitadas(New ArrayList, "1001"))
        Assert.Null(f.MarcarUsada_Lista_Mat_Solicita_Altas(Nothing, "1001", True))
        Assert.Empty(f.MarcarUsada_Lista_Mat_Solicita_Altas(New ArrayList, "1001", True))
    End Sub
End Class
