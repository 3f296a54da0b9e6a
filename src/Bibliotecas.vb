Imports System.Data.SqlClient

' Bibliotecas hermanas de Compartida que el primer commit nombra y no trae: ciclos escolares,
' niveles de generación y de alumno, último nivel de un plan, grupos de inglés del DUI, rangos de
' niveles de los planes y ajuste de nivel entre periodos lectivos. Solo los miembros que usa ForAll.
' Los planes son años ("2006") y los periodos "S1"/"S2"; un plan abre un nivel por periodo desde su
' año. Periodo lectivo: "S" semestral, "A" anual. orden_niveles de PlanesEstudios es "inicio-fin".

Namespace Global.Calcular_Ciclo_Periodo
    Public Class CicloEscolar
        Public Property Ciclo As String
        Public Property Periodo As String
        Public Property AnioInicio As Integer
        Public Property AnioFin As Integer
    End Class

    Public Class CiclosEscolaresFacade
        ' La cadena de conexión no hace falta: el ciclo se calcula de su texto.
        Public Sub New(ByVal cadenaConexion As String)
        End Sub

        ' ciclo "2024-2025" da AnioInicio 2024 y AnioFin 2025.
        Public Function Crear(ByVal ciclo As String, ByVal periodo As String) As CicloEscolar
            Dim anios As String() = ciclo.Trim().Split("-"c)
            Return New CicloEscolar With {.Ciclo = ciclo.Trim(), .Periodo = periodo.Trim(), .AnioInicio = CInt(anios(0)), .AnioFin = CInt(anios(anios.Length - 1))}
        End Function
    End Class
End Namespace

Namespace Global.Generar_Nivel_Actual
    Public Class NivelesFacade
        Private ReadOnly conexion As String

        Public Sub New(ByVal conexion As String, ByVal facultad As String)
            Me.conexion = conexion
        End Sub

        ' Nivel que alcanza una generación (año de ingreso) en el ciclo: uno por periodo.
        Public Function GetNivelGeneracion(ByVal carrera As String, ByVal plan As Short, ByVal areaEspecializacion As Short, ByVal generacion As Short, ByVal ciclo As Calcular_Ciclo_Periodo.CicloEscolar) As Short
            Return Math.Max(1, (ciclo.AnioInicio - generacion) * 2 + If(ciclo.Periodo = "S2", 2, 1))
        End Function

        ' Primer nivel del plan, de PlanesEstudios.orden_niveles.
        Public Function GetNivelInicial(ByVal carrera As String, ByVal plan As Short) As Int16
            Using sqlconexion As New SqlConnection(conexion)
                Return Valida_Ultimo_Nivel.UltimoNivel.Regresa_Orden_Niveles(carrera, plan, sqlconexion).X
            End Using
        End Function

        ' Nivel actual del alumno, de AlumnosDatosFacultad; sin renglón, el que su generación terminó antes del ciclo.
        Public Function GetNivelActual(ByVal clave_unica As String, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short, ByVal areaEspecializacion As Short, ByVal ciclo As Calcular_Ciclo_Periodo.CicloEscolar) As Short
            Using sqlcomando As New SqlCommand("select nivel from AlumnosDatosFacultad where clave_unica = @clave_unica and clave_carrera = @carrera and clave_plan_estudios = @plan and generacion = @generacion", New SqlConnection(conexion))
                sqlcomando.Parameters.Add("@clave_unica", SqlDbType.Int).Value = clave_unica
                sqlcomando.Parameters.Add("@carrera", SqlDbType.Char, 3).Value = carrera
                sqlcomando.Parameters.Add("@plan", SqlDbType.Int).Value = plan
                sqlcomando.Parameters.Add("@generacion", SqlDbType.Int).Value = generacion
                sqlcomando.Connection.Open()
                Dim nivel As Object = sqlcomando.ExecuteScalar()
                sqlcomando.Connection.Close()
                If nivel Is Nothing OrElse IsDBNull(nivel) Then Return GetNivelGeneracion(carrera, plan, areaEspecializacion, generacion, ciclo) - 1
                Return CShort(nivel)
            End Using
        End Function

        ' Nivel que el alumno debe llevar: el siguiente al actual.
        Public Function GetNivelLlevar(ByVal clave_unica As Long, ByVal carrera As String, ByVal plan As Short, ByVal generacion As Short, ByVal areaEspecializacion As Short, ByVal ciclo As Calcular_Ciclo_Periodo.CicloEscolar) As Integer
            Return GetNivelActual(clave_unica, carrera, plan, generacion, areaEspecializacion, ciclo) + 1
        End Function
    End Class
End Namespace

Namespace Global.Valida_Ultimo_Nivel
    Public Class UltimoNivel
        Public Function Es_Ultimo_Nivel(ByVal nivel As Short, ByVal carrera As String, ByVal plan As Short, ByVal sqlconexion As SqlConnection) As Boolean
            Return nivel = Regresa_Orden_Niveles(carrera, plan, sqlconexion).Y
        End Function

        ' orden_niveles "inicio-fin" del plan como punto (X inicio, Y fin); sin renglón, (1, 0).
        Friend Shared Function Regresa_Orden_Niveles(ByVal carrera As String, ByVal plan As Short, ByVal sqlconexion As SqlConnection) As Drawing.Point
            Using sqlcomando As New SqlCommand("select orden_niveles from PlanesEstudios where clave_carrera = @carrera and clave_plan_estudios = @plan", sqlconexion)
                sqlcomando.Parameters.Add("@carrera", SqlDbType.Char, 3).Value = carrera
                sqlcomando.Parameters.Add("@plan", SqlDbType.Int).Value = plan
                sqlconexion.Open()
                Try
                    Return Calcular_NivelPlanEstudios.calcular.Orden_Niveles(sqlcomando.ExecuteScalar())
                Finally
                    sqlconexion.Close()
                End Try
            End Using
        End Function
    End Class
End Namespace

Namespace Global.InformacionDUI
    Public Class ClassDUI
        Public Class GRUPOSINGLES
            Public grupo As String
            Public materia As String
            Public lista_DIASXHORAINGLES As New List(Of DIASXHORAINGLES)
        End Class

        Public Class DIASXHORAINGLES
            Public horai As String
            Public horaf As String
            Public dias As String
        End Class
    End Class
End Namespace

Namespace Global.Calcular_NivelPlanEstudios
    Public Class calcular
        Public Structure Struct_Planes
            Public plan As Short
            Public periodoLectivo As Char
            Public rango_niveles As Drawing.Point
            Public ultimo_plan As Boolean
            Public nivel As Short
        End Structure

        ' Un Struct_Planes por plan de la carrera en DT_Planes_Estudios (clave_carrera,
        ' clave_plan_estudios, orden_niveles, periodo_lectivo). El plan más nuevo ofrece de su primer
        ' nivel al que ha alcanzado; uno anterior ya no recibe generaciones desde que abrió el nuevo,
        ' así que su nivel más bajo sube uno por periodo desde entonces.
        Public Function Iniciar2(ByVal cadena As String, ByVal grado As Char, ByVal todos As Boolean, ByVal carrera As String, ByVal ciclo As String, ByVal periodo As String,
                                 ByVal periodo_lectivo As Char, ByVal plan As Short, ByVal DT_Plan_Estudios As DataTable, ByVal DT_Planes_Estudios As DataTable) As ArrayList
            Dim lplanes As New ArrayList
            If DT_Planes_Estudios Is Nothing Then Return lplanes
            Dim renglones = DT_Planes_Estudios.Rows.Cast(Of DataRow).Where(Function(r) CStr(r("clave_carrera")).Trim() = carrera.Trim()).ToList()
            If renglones.Count = 0 Then Return lplanes
            Dim ultimo As Short = renglones.Max(Function(r) CShort(r("clave_plan_estudios")))
            Dim anio As Integer = CInt(ciclo.Split("-"c)(0))
            For Each renglon As DataRow In renglones
                Dim estruct As New Struct_Planes
                Dim orden As Drawing.Point = Orden_Niveles(renglon("orden_niveles"))
                estruct.plan = CShort(renglon("clave_plan_estudios"))
                estruct.periodoLectivo = CChar(renglon("periodo_lectivo"))
                estruct.ultimo_plan = estruct.plan = ultimo
                estruct.nivel = Math.Min(orden.Y, orden.X - 1 + Periodos(anio - estruct.plan, periodo, estruct.periodoLectivo))
                If estruct.ultimo_plan Then
                    estruct.rango_niveles = New Drawing.Point(orden.X, estruct.nivel)
                Else
                    estruct.rango_niveles = New Drawing.Point(Math.Min(orden.Y, orden.X + Periodos(anio - ultimo, periodo, estruct.periodoLectivo) - 1), orden.Y)
                End If
                lplanes.Add(estruct)
            Next
            Return lplanes
        End Function

        ' Periodos abiertos tras "anios" años completos, en el periodo dado del ciclo.
        Private Function Periodos(ByVal anios As Integer, ByVal periodo As String, ByVal periodoLectivo As Char) As Integer
            If periodoLectivo = "A"c Then Return anios + 1
            Return anios * 2 + If(periodo.Trim() = "S2", 2, 1)
        End Function

        Friend Shared Function Orden_Niveles(ByVal orden As Object) As Drawing.Point
            If orden Is Nothing OrElse IsDBNull(orden) Then Return New Drawing.Point(1, 0)
            Dim partes As String() = CStr(orden).Split("-"c)
            Return New Drawing.Point(CInt(partes(0)), CInt(partes(1)))
        End Function
    End Class
End Namespace

Namespace Global.Ajustar_Nivel
    Public Class CAjustarNivel
        ' Dos semestres hacen un año.
        Public Function AjustaNivelxPeriodoLectivo(ByVal nivel As Short, ByVal periodoLectivoAlumno As Char, ByVal periodoLectivoPlan As Char) As Short
            If periodoLectivoAlumno = periodoLectivoPlan Then Return nivel
            If periodoLectivoPlan = "A"c Then Return CShort((nivel + 1) \ 2)
            Return CShort(nivel * 2 - 1)
        End Function
    End Class
End Namespace
