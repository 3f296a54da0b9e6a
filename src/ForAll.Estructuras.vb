' Holds record types nested in ForAll. Most are structures that store keys, states and levels
' passed to their constructors and expose them through public fields or Regresa/Asigna-style
' accessor methods. Because structures are copied on assignment and on every read from a
' collection, setters such as AsignaUsada or MarcaUsada change only the variable they are called
' on. INSCRIPCIONXCONSEJO is the one class and the one with real logic: it keeps a subject key, an
' id, a condition type and a string list of conditional keys. Its methods find entries in an
' ArrayList of such objects by key, and in one case by condition type too, merge conditional keys
' without duplicates, and append the object itself when nothing matches. Lists filled through
' InsertaLista never end empty; they get a "0" placeholder, which later merges skip.
Partial Public Class ForAll

    Partial Public Structure ELECTIVASXDPTO

        ''' <summary>
        ''' Copies the three arguments into the structure's fields. As with any structure, the
        ''' implicit parameterless form also exists and leaves every field at its default.
        ''' </summary>
        Public Sub New(ByVal cve_materia As String, ByVal cve_dpto As Short, ByVal cve_carrera As String)
            clave_materia = cve_materia
            clave_departamento = cve_dpto
            clave_carrera = cve_carrera
        End Sub
    End Structure

    ''' <summary>
    ''' Every field is public, so any holder can change a value directly. A copy taken from a
    ''' collection or returned from a method is independent, so a change must be stored back to take
    ''' effect.
    ''' </summary>
    Public Structure MAT_REQUISITO
        Public mrequisito As Integer
        Public mAcursar As Integer
        Public nivel_requisito As NIVELES
        Public edo_requisito As EDOMATERIAS
        Public tipoRequisito As String
        Public cadena_estado As String

        ''' <summary>
        ''' tipoRequisito needs the Me qualifier because the parameter has the same name and shadows
        ''' the field. Without it, the line would only assign the parameter to itself.
        ''' </summary>
        Public Sub New(ByVal materia_req As Integer, ByVal materia As Integer, ByVal nivel As NIVELES, ByVal edo As EDOMATERIAS, ByVal tipoRequisito As String, ByVal cadena As String)
            mrequisito = materia_req
            mAcursar = materia
            nivel_requisito = nivel
            edo_requisito = edo
            cadena_estado = cadena
            Me.tipoRequisito = tipoRequisito
        End Sub

        ''' <summary>
        ''' Returns the text passed to the constructor as cadena. It is not derived from
        ''' edo_requisito, so the two can disagree if either public field is later changed by hand.
        ''' </summary>
        Public Function Regresa_Cadena_Edo() As String
            Return cadena_estado
        End Function
    End Structure

    Public Structure MAT_TMP
        Public clave_materia As String
        Public nombre As String
        Public es_ingless As Short
        Public horaI As Decimal
        Public horaF As Decimal

        ''' <summary>
        ''' horaI and horaF default to 0 when omitted. Me separates these fields from the same-named
        ''' parameters.
        ''' </summary>
        Public Sub New(ByVal cve As String, ByVal nombr As String, ByVal ingles As Short, ByVal nada As Boolean, Optional ByVal horaI As Decimal = 0, Optional ByVal horaF As Decimal = 0)
            clave_materia = cve
            nombre = nombr
            es_ingless = ingles
            Me.horaI = horaI
            Me.horaF = horaF
        End Sub
    End Structure

    Public Structure MAT_SOL_ALTAS
        Public clave_materia As String
        Public clave_materia_revalidada1 As String
        Public edo_inscripcion As EDO_INSCRIPCION
        Public usada As Boolean

        ''' <summary>
        ''' A new request always starts with usada False; only AsignaUsada changes it afterwards.
        ''' </summary>
        Public Sub New(ByVal clave_materia1 As String, ByVal clave_mat_rev As String, ByVal edo_inscripcion1 As EDO_INSCRIPCION)
            clave_materia = clave_materia1
            clave_materia_revalidada1 = clave_mat_rev
            edo_inscripcion = edo_inscripcion1
            usada = False
        End Sub

        Public Function RegresaEdoInscripcion() As EDO_INSCRIPCION
            Return edo_inscripcion
        End Function

        Public Sub AsignaEdoInscripcion(ByVal edo_inscripcion1 As EDO_INSCRIPCION)
            edo_inscripcion = edo_inscripcion1
        End Sub

        Public Function RegresaUsada() As Boolean
            Return usada
        End Function

        ''' <summary>
        ''' MAT_SOL_ALTAS is a structure, so calling this on an element read from an ArrayList marks
        ''' only the unboxed copy. The changed value must be written back into the list for the mark
        ''' to persist.
        ''' </summary>
        Public Sub AsignaUsada(ByVal usada1 As Boolean)
            usada = usada1
        End Sub

        Public Function RegresaClaveMateria() As String
            Return clave_materia
        End Function
    End Structure

    ''' <summary>
    ''' Unlike the surrounding structures, this is a reference type. Lists therefore hold shared
    ''' instances, and changes made through a list entry are seen by every holder of that instance.
    ''' </summary>
    Public Class INSCRIPCIONXCONSEJO
        Private claveMateria As String
        Private id_inscripcionxConsejoTecnico As Long
        ''' <summary>
        ''' Holds conditional subject keys as strings. It stays Nothing for objects built with the
        ''' parameterless constructor until CreaObjeto or InsertaLista creates it, and the public
        ''' InsertalMateriasCondicionales needs it to exist.
        ''' </summary>
        Friend lMateriasCondicionales As ArrayList
        Private tipoCondicion As TIPOSCONDICION
        Private claveMateriaRev As String
        ''' <summary>
        ''' Kept as text: the parameterised constructor and CreaObjeto set it to CStr(False), which
        ''' is "False", and PUsado reads and writes it with no conversion.
        ''' </summary>
        Private usado As String

        Public Sub Asigna_claveMateriaRev(ByVal claveMateriaRev As String)
            Me.claveMateriaRev = claveMateriaRev
        End Sub

        Public Function Regresa_claveMateriaRev() As String
            Return claveMateriaRev
        End Function

        ''' <summary>
        ''' Leaves every field at its default, including a Nothing conditional list and a Nothing
        ''' usado; CreaObjeto or InsertaLista later gives the object a list.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Property PUsado() As String
            Get
                Return usado
            End Get
            Set(ByVal value As String)
                usado = value
            End Set
        End Property

        ''' <summary>
        ''' The conditional list always exists after this constructor, either empty or holding one
        ''' key. An empty or Nothing key is not added, because VB string comparison treats Nothing
        ''' as "". Example: claveMateriaCondicional "" gives a list with Count 0.
        ''' </summary>
        Public Sub New(ByVal claveMateria As String, ByVal id_inscripcionxConsejoTecnico As Long, ByVal tipoCondicion As TIPOSCONDICION, ByVal claveMateriaCondicional As String, ByVal claveMateriaRev As String)
            Me.claveMateria = claveMateria
            Me.id_inscripcionxConsejoTecnico = id_inscripcionxConsejoTecnico
            lMateriasCondicionales = New ArrayList
            If claveMateriaCondicional <> "" Then
                lMateriasCondicionales.Add(claveMateriaCondicional)
            End If
            Me.tipoCondicion = tipoCondicion
            usado = CStr(False)
            Me.claveMateriaRev = claveMateriaRev
        End Sub

        ''' <summary>
        ''' Copies another entry's fields into this one. Conditional keys are appended after any
        ''' this object already holds, with no duplicate check, and usado is reset to "False" rather
        ''' than copied. If obj has no list, this object's list is left as it was.
        ''' </summary>
        Public Sub CreaObjeto(ByVal obj As INSCRIPCIONXCONSEJO)
            claveMateria = obj.claveMateria
            id_inscripcionxConsejoTecnico = obj.id_inscripcionxConsejoTecnico
            tipoCondicion = obj.tipoCondicion
            claveMateriaRev = obj.claveMateriaRev
            If obj.lMateriasCondicionales IsNot Nothing Then
                If lMateriasCondicionales Is Nothing Then
                    lMateriasCondicionales = New ArrayList
                End If
                ' Elements are added one by one to this object's own ArrayList, so later additions
                ' to obj's list do not show up here.
                For i As Short = 0 To obj.lMateriasCondicionales.Count - 1
                    lMateriasCondicionales.Add(obj.lMateriasCondicionales(i))
                Next
            End If
            usado = CStr(False)
        End Sub

        ''' <summary>
        ''' Uses none of this instance's fields. It searches the given list for the first entry
        ''' whose key equals claveMateria, adds the conditional key through the private ByRef
        ''' overload, then stops. Nothing changes when no key matches, and the same list reference
        ''' is returned. Each element must be an INSCRIPCIONXCONSEJO, or CType throws
        ''' InvalidCastException.
        ''' </summary>
        Public Function Inserta_MateriaCondicional_INSCRIPCIONXCONSEJO(ByVal lInscripcionxConsejo As ArrayList, ByVal claveMateria As String, ByVal claveMateriaCondicional As String) As ArrayList
            For indice As Short = 0 To lInscripcionxConsejo.Count - 1
                If CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).RegresaClaveMateria = claveMateria Then
                    CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).InsertalMateriasCondicionales(CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).lMateriasCondicionales, claveMateriaCondicional)
                    Exit For
                End If
            Next
            Return lInscripcionxConsejo
        End Function

        ''' <summary>
        ''' Adds claveMateria to the passed list only if an equal string is not already present.
        ''' Both branches end in the same add; the first one just skips the scan when the list is
        ''' empty. ByRef lets it take another entry's field directly.
        ''' </summary>
        Private Sub InsertalMateriasCondicionales(ByRef lMateriasCondicionales As ArrayList, ByVal claveMateria As String)
            If lMateriasCondicionales.Count = 0 Then
                lMateriasCondicionales.Add(claveMateria)
            Else
                For indice As Short = 0 To lMateriasCondicionales.Count - 1
                    If lMateriasCondicionales(indice) = claveMateria Then
                        Exit Sub
                    End If
                Next
                lMateriasCondicionales.Add(claveMateria)
            End If
        End Sub

        ''' <summary>
        ''' Performs the same duplicate-free add on this object's own list. Example: {"A"} plus "A"
        ''' stays {"A"}, while {"A"} plus "B" gives {"A","B"}. It throws NullReferenceException
        ''' while the list is still Nothing.
        ''' </summary>
        Public Sub InsertalMateriasCondicionales(ByVal claveMateria As String)
            If lMateriasCondicionales.Count = 0 Then
                lMateriasCondicionales.Add(claveMateria)
            Else
                For indice As Short = 0 To lMateriasCondicionales.Count - 1
                    If lMateriasCondicionales(indice) = claveMateria Then
                        Exit Sub
                    End If
                Next
                lMateriasCondicionales.Add(claveMateria)
            End If
        End Sub

        Public Function RegresaTipoCondicion() As TIPOSCONDICION
            Return tipoCondicion
        End Function

        ''' <summary>
        ''' Unlike Asigna_id_inscripcionxConsejoTecnico, this setter accepts 0 and so can clear the
        ''' id.
        ''' </summary>
        Public Sub AsignaID(ByVal id_inscripcionxConsejoTecnico As Long)
            Me.id_inscripcionxConsejoTecnico = id_inscripcionxConsejoTecnico
        End Sub

        Public Function RegresaClaveMateria() As String
            Return claveMateria
        End Function

        Public Function Regresa_id_inscripcionxConsejoTecnico() As Long
            Return id_inscripcionxConsejoTecnico
        End Function

        ''' <summary>
        ''' A zero argument is ignored, so the id cannot be cleared through this method. Because
        ''' Inserta_Actualiza_lInscripcionxConsejo calls it, copying a zero id leaves the target
        ''' entry unchanged.
        ''' </summary>
        Public Sub Asigna_id_inscripcionxConsejoTecnico(ByVal id_inscripcionxConsejoTecnico As Long)
            If id_inscripcionxConsejoTecnico <> 0 Then
                Me.id_inscripcionxConsejoTecnico = id_inscripcionxConsejoTecnico
            End If
        End Sub

        ''' <summary>
        ''' Matches on subject key only, not on condition type. It updates just the first matching
        ''' entry and returns True. It returns False for a Nothing or empty list or when no key
        ''' matches. Unlike Inserta_Actualiza_lInscripcionxConsejo, it never appends this object,
        ''' and the ByRef list is never replaced.
        ''' </summary>
        Public Function Inserta_lInscripcionxConsejo(ByRef lInscripcionxConsejo As ArrayList, ByVal claveMateriaCondicional As String) As Boolean
            If lInscripcionxConsejo IsNot Nothing AndAlso lInscripcionxConsejo.Count > 0 Then
                For indice As Short = 0 To lInscripcionxConsejo.Count - 1
                    If CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).RegresaClaveMateria = RegresaClaveMateria() Then
                        CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).InsertalMateriasCondicionales(claveMateriaCondicional)
                        Return True
                    End If
                Next
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns the live list, not a copy, so callers that add to it change this object.
        ''' </summary>
        Public Function Regresa_lMateriasCondicionales() As ArrayList
            Return lMateriasCondicionales
        End Function

        ''' <summary>
        ''' Merges the given conditional subjects into every entry with this object's subject key
        ''' and condition type, not just the first match. This object is appended when no entry has
        ''' both its key and its type (or the list is Nothing or empty).
        ''' </summary>
        Public Sub Inserta_Actualiza_lInscripcionxConsejo(ByRef lInscripcionxConsejo As ArrayList, ByVal listaMateriasCondicionales As ArrayList)
            ' Set when any entry matches. Unlike Inserta_lInscripcionxConsejo, the loop does not
            ' stop at the first match, so repeated entries with the same key and type all receive
            ' the merge.
            Dim encontrado As Boolean = False
            If lInscripcionxConsejo IsNot Nothing AndAlso lInscripcionxConsejo.Count > 0 Then
                For indice As Short = 0 To lInscripcionxConsejo.Count - 1
                    If CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).RegresaClaveMateria = claveMateria AndAlso
                        CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).RegresaTipoCondicion = tipoCondicion Then
                        encontrado = True
                        ' The merge goes into the matched entry's list, which changes in place
                        ' because ArrayList is a reference type. This object's own list is not
                        ' touched on this path.
                        InsertaLista(listaMateriasCondicionales, CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).Regresa_lMateriasCondicionales)
                        ' The Long id is compared with the string "0" after value conversion, so
                        ' an entry still holding 0 takes this object's id. Example: entry id 0 and
                        ' this id 57 make the entry's id 57. If this id is also 0, Asigna_id
                        ' ignores it and the entry keeps 0.
                        If CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).Regresa_id_inscripcionxConsejoTecnico = "0" Then
                            CType(lInscripcionxConsejo(indice), INSCRIPCIONXCONSEJO).Asigna_id_inscripcionxConsejoTecnico(id_inscripcionxConsejoTecnico)
                        End If
                    End If
                Next
            End If
            If Not encontrado Then
                ' When no entry matched, this object's own conditional list receives the
                ' merge, and then the object itself is added to the list.
                InsertaLista(listaMateriasCondicionales, lMateriasCondicionales)
                ' This is the only place the list is created. Because the parameter is ByRef, a
                ' Nothing argument comes back to the caller as a new list holding just this
                ' object.
                If lInscripcionxConsejo Is Nothing Then
                    lInscripcionxConsejo = New ArrayList
                End If
                ' Adds this instance itself, not a copy, so later changes to this object appear
                ' through the list entry.
                lInscripcionxConsejo.Add(Me)
            End If
        End Sub

        ''' <summary>
        ''' Merges listaExistente into listaInsertar. Each key other than "0" is appended unless
        ''' already present, so the added keys keep their first-seen order. The result is never
        ''' empty: if nothing was added, it receives "0". A "0" already in listaInsertar stays there
        ''' when real keys are added.
        ''' </summary>
        Private Function InsertaLista(ByVal listaExistente As ArrayList, ByRef listaInsertar As ArrayList) As ArrayList
            ' An object made with the parameterless constructor has no list yet; it gets one here.
            If listaInsertar Is Nothing Then listaInsertar = New ArrayList
            If listaExistente IsNot Nothing AndAlso listaExistente.Count > 0 Then
                Dim existe As Boolean = False
                For i As Short = 0 To listaExistente.Count - 1
                    ' "0" is the placeholder this method writes itself, so it is never copied
                    ' across. Example: merging {"0","A","B"} into {"B"} gives {"B","A"}.
                    If listaExistente(i) <> "0" Then
                        If listaInsertar IsNot Nothing AndAlso listaInsertar.Count > 0 Then
                            existe = False
                            For j As Short = 0 To listaInsertar.Count - 1
                                If listaInsertar(j) = listaExistente(i) Then
                                    existe = True
                                    Exit For
                                End If
                            Next
                            If Not existe Then
                                listaInsertar.Add(listaExistente(i))
                            End If
                        Else
                            listaInsertar.Add(listaExistente(i))
                        End If
                    End If
                Next
            End If
            ' Example: merging Nothing or {"0"} into an empty list gives {"0"}.
            If listaInsertar.Count = 0 Then
                listaInsertar.Add("0")
            End If
            Return listaInsertar
        End Function
    End Class

    ''' <summary>
    ''' Every field is private and set only by the constructor, except the revalidated key, which
    ''' Asigna_Clave_Materia_Revalidada can replace. Hours, days and validity dates are kept as the
    ''' strings passed in.
    ''' </summary>
    Public Structure GRUPO_INSCRITO
        Private clave_materia As String
        Private clave_grupo As String
        Private hora_inicio As String
        Private hora_final As String
        Private dias As String
        Private clave_materia_revalidada As String
        Private vigencia_i As String
        Private vigencia_f As String
        Private modular As Boolean

        Public Sub New(ByVal materia As String, ByVal grupo As String, ByVal h_inicio As String, ByVal h_final As String, ByVal dias1 As String, ByVal clave_materia_revalidada1 As String, ByVal vigencia_i As String, ByVal vigencia_f As String, ByVal modular As Boolean)
            clave_materia = materia
            clave_grupo = grupo
            hora_inicio = h_inicio
            hora_final = h_final
            dias = dias1
            clave_materia_revalidada = clave_materia_revalidada1
            Me.vigencia_i = vigencia_i
            Me.vigencia_f = vigencia_f
            Me.modular = modular
        End Sub

        Public Function Regresa_Clave_Materia() As String
            Return clave_materia
        End Function

        Public Function Regresa_Clave_Grupo() As String
            Return clave_grupo
        End Function

        Public Function Regresa_Hora_Inicio() As String
            Return hora_inicio
        End Function

        Public Function Regresa_Hora_Final() As String
            Return hora_final
        End Function

        Public Function Regresa_Dias() As String
            Return dias
        End Function

        Public Function Regresa_Clave_Materia_Revalidada() As String
            Return clave_materia_revalidada
        End Function

        Public Sub Asigna_Clave_Materia_Revalidada(ByVal clave_materia_revalidada1 As String)
            clave_materia_revalidada = clave_materia_revalidada1
        End Sub

        ''' <summary>
        ''' Declared As Object, so callers receive the String boxed as Object and need a cast or
        ''' late binding to use it as text.
        ''' </summary>
        Public Function Regresa_vigencia_i() As Object
            Return vigencia_i
        End Function

        Public Function Regresa_vigencia_f() As Object
            Return vigencia_f
        End Function

        ''' <summary>
        ''' Returns the Boolean boxed as Object, so callers should convert it with CBool or a cast
        ''' before testing it.
        ''' </summary>
        Public Function Regresa_modular() As Object
            Return modular
        End Function
    End Structure

    Public Structure MAT_FALTANTES
        Public mfaltante As Integer
        Public nivel As NIVELES
        Public edo_materia As EDOMATERIAS

        Public Sub New(ByVal materia_falt As Integer, ByVal nivel1 As NIVELES, ByVal edo As EDOMATERIAS)
            mfaltante = materia_falt
            nivel = nivel1
            edo_materia = edo
        End Sub
    End Structure

    ''' <summary>
    ''' pasada always starts False, and MarcaUsada only sets it. Because this is a structure,
    ''' marking an element taken from a collection affects just that copy.
    ''' </summary>
    Public Structure MAT_SIGUIENTE
        Public mllevada As Integer
        Public msiguiente As Integer
        Public nivel_siguiente As NIVELES
        Public nivel_llevada As NIVELES
        Public mtipo_base As String
        Public mtipo_siguiente As String
        Public mcomun As Boolean
        Public pasada As Boolean
        Public edo_mllevada As EDOMATERIAS

        Public Sub New(ByVal materia_llev As Integer, ByVal materia_sig As Integer, ByVal nivel_sig As NIVELES, ByVal matcomun As Short, ByVal tipo_base As String, ByVal tipo_sig As String, ByVal nivel_llev As NIVELES, ByVal edo As EDOMATERIAS)
            mllevada = materia_llev
            msiguiente = materia_sig
            nivel_siguiente = nivel_sig
            nivel_llevada = nivel_llev
            ' CBool turns any nonzero Short into True and 0 into False. Example: matcomun 2 gives
            ' mcomun True.
            mcomun = CBool(matcomun)
            mtipo_base = tipo_base
            mtipo_siguiente = tipo_sig
            pasada = False
            edo_mllevada = edo
        End Sub

        Public Sub MarcaUsada()
            pasada = True
        End Sub
    End Structure

    Public Structure MAT_REVALIDADAA
        Private _materiaRevalidada As String
        Private _materiaLlevada As String
        Private _plan As String
        Private _tipoMateria As TIPOS_MATERIAS
        Private _incluyente As Boolean

        ''' <summary>
        ''' Integer keys are stored as their decimal strings, so 1205 becomes "1205". The Short is
        ''' cast to TIPOS_MATERIAS without checking that it matches a defined member.
        ''' </summary>
        Public Sub New(ByVal materiaRevalidada As Integer, ByVal materiaLlevada As Integer, ByVal plan As String, ByVal tipoCarrera As Short, ByVal incluyente As Boolean)
            _materiaRevalidada = CStr(materiaRevalidada)
            _materiaLlevada = CStr(materiaLlevada)
            _plan = plan
            _tipoMateria = CType(tipoCarrera, TIPOS_MATERIAS)
            _incluyente = incluyente
        End Sub

        Public Function Plan() As String
            Return _plan
        End Function

        Public Function MateriaLlevada() As String
            Return _materiaLlevada
        End Function

        Public Function MateriaRevalidada() As String
            Return _materiaRevalidada
        End Function

        ''' <summary>
        ''' CStr on an enum yields its underlying number, not its member name. A type stored from
        ''' tipoCarrera 3 therefore returns "3".
        ''' </summary>
        Public Function TipoMateria() As String
            Return CStr(_tipoMateria)
        End Function

        Public Function Incluyente() As Boolean
            Return _incluyente
        End Function

        ''' <summary>
        ''' This is the structure's only mutator; the keys, the type and incluyente are fixed after
        ''' construction.
        ''' </summary>
        Public Sub ModificaPlan(ByVal plan_estudio As String)
            _plan = plan_estudio
        End Sub
    End Structure

    Public Structure MAT_REV_USADAA
        Private _clave As String
        Private _claveRevalidada As String
        Private _usada As Boolean
        Private _estado As EDOMATERIAS
        Private _tipoMateria As TIPOS_MATERIAS
        Private _planRevalidada As String
        Private _incluyente As Boolean

        ''' <summary>
        ''' _planRevalidada is not set here, so Plan() returns Nothing until Plan(nuevoPlan) is
        ''' called. _usada always starts False.
        ''' </summary>
        Public Sub New(ByVal clave As String, ByVal claveRevalidada As String, ByVal estado As EDOMATERIAS, ByVal tipoMateria As TIPOS_MATERIAS, ByVal incluyente As Boolean)
            _clave = clave
            _claveRevalidada = claveRevalidada
            _usada = False
            _estado = estado
            _tipoMateria = tipoMateria
            _incluyente = incluyente
        End Sub

        ''' <summary>
        ''' The Sub and Function overloads named Plan act as setter and getter; VB tells them apart
        ''' by the argument.
        ''' </summary>
        Public Sub Plan(ByVal nuevoPlan As String)
            _planRevalidada = nuevoPlan
        End Sub

        Public Function Plan() As Object
            Return _planRevalidada
        End Function

        Public Function Clave() As String
            Return _clave
        End Function

        Public Function CLaveRevalidada() As String
            Return _claveRevalidada
        End Function

        ''' <summary>
        ''' The change is one-way: nothing in this structure resets _usada to False. On a copy read
        ''' from a collection, it marks only that copy.
        ''' </summary>
        Public Sub AsignaUsada()
            _usada = True
        End Sub

        Public Function Usada() As Boolean
            Return _usada
        End Function

        Public Function Estado() As EDOMATERIAS
            Return _estado
        End Function

        Public Sub Estado(ByVal edo As EDOMATERIAS)
            _estado = edo
        End Sub

        Public Function TipoMateria() As TIPOS_MATERIAS
            Return _tipoMateria
        End Function

        Public Function incluyente() As Boolean
            Return _incluyente
        End Function
    End Structure

    Public Structure MAT_REV_PRE
        Private clave_revalidada As String
        Private edo_materia As EDOMATERIAS

        Public Sub New(ByVal clave_revalidada1 As String, ByVal edo_materia1 As EDOMATERIAS)
            clave_revalidada = clave_revalidada1
            edo_materia = edo_materia1
        End Sub

        Public Function Regresa_ClaveRevalidada() As String
            Return clave_revalidada
        End Function

        Public Function Regresa_EdoMateria() As EDOMATERIAS
            Return edo_materia
        End Function

        Public Sub Asigna_ClaveRevalidada(ByVal clave As String)
            clave_revalidada = clave
        End Sub

        Public Sub Asigna_EdoMateria(ByVal edo As EDOMATERIAS)
            edo_materia = edo
        End Sub
    End Structure

    ''' <summary>
    ''' Fecha, Area, ElectivaLibre, Incluyente and Modular have only readers, so those values are
    ''' fixed at construction. The other fields come in Sub/Function overload pairs that act as
    ''' setter and getter.
    ''' </summary>
    Public Structure MAT_PRE_INSCRITAA
        Private _claveMateria As String
        Private _claveMateriaPlan As String
        Private _fecha As String
        Private _autorizo As String
        Private _area As AREAS
        Private _modalidadPreinscripcion As TIPO_MODALIDAD_PRE
        Private _numOportunidad As Short
        Private _nivel As Short
        Private _tipoMateria As TIPOMATERIAS
        Private _autorizada As Short
        Private _cambio As Boolean
        Private _modalidadSS As Char
        Private _electivaLibre As ELECTIVA_LIBRE
        Private _claveMateriaRevalidacionNormal As String
        Private _tipoMateriaRevalidacionNormal As TIPOS_MATERIAS
        Private _incluyente As Boolean
        Private _modular As Boolean

        ''' <summary>
        ''' The Short tipoMateriaRevalidacionNormal is cast to TIPOS_MATERIAS with no range check.
        ''' _cambio always starts False, and only Cambio(value) changes it.
        ''' </summary>
        Public Sub New(ByVal claveMateria As String, ByVal fecha As String, ByVal autorizo As String, ByVal area As AREAS, ByVal claveMateriaPlan As String, ByVal modalidadPreinscripcion As TIPO_MODALIDAD_PRE, ByVal numOportunidad As Short, ByVal nivel As Short, ByVal tipoMateria As TIPOMATERIAS, ByVal autorizada As Short, ByVal modalidadSS As Char, ByVal electivaLibre As ELECTIVA_LIBRE, ByVal claveMateriaRevalidacionNormal As String, ByVal tipoMateriaRevalidacionNormal As Short, ByVal incluyente As Boolean, ByVal modular As Boolean)
            _claveMateria = claveMateria
            _claveMateriaPlan = claveMateriaPlan
            _fecha = fecha
            _autorizo = autorizo
            _area = area
            _modalidadPreinscripcion = modalidadPreinscripcion
            _numOportunidad = numOportunidad
            _nivel = nivel
            _tipoMateria = tipoMateria
            _autorizada = autorizada
            _cambio = False
            _modalidadSS = modalidadSS
            _electivaLibre = electivaLibre
            _claveMateriaRevalidacionNormal = claveMateriaRevalidacionNormal
            _tipoMateriaRevalidacionNormal = CType(tipoMateriaRevalidacionNormal, TIPOS_MATERIAS)
            _incluyente = incluyente
            _modular = modular
        End Sub

        Public Sub ClaveMateriaRevalidacionNormal(ByVal value As String)
            _claveMateriaRevalidacionNormal = value
        End Sub

        Public Function ClaveMateriaRevalidacionNormal() As String
            Return _claveMateriaRevalidacionNormal
        End Function

        Public Sub Cambio(ByVal value As Boolean)
            _cambio = value
        End Sub

        Public Function Cambio() As Boolean
            Return _cambio
        End Function

        Public Sub ClaveMateria(ByVal vallue As String)
            _claveMateria = vallue
        End Sub

        Public Function ClaveMateria() As String
            Return _claveMateria
        End Function

        Public Function ClaveMateriaPlan() As String
            Return _claveMateriaPlan
        End Function

        Public Sub ClaveMateriaPlan(ByVal clave_materia As String)
            _claveMateriaPlan = clave_materia
        End Sub

        Public Function Autorizo() As String
            Return _autorizo
        End Function

        Public Sub Autorizo(ByVal value As String)
            _autorizo = value
        End Sub

        Public Function Fecha() As String
            Return _fecha
        End Function

        ''' <summary>
        ''' Returns the area's underlying number as text; an AREAS value of 2 gives "2".
        ''' </summary>
        Public Function Area() As String
            Return CStr(_area)
        End Function

        Public Sub ModalidadPreinscripcion(ByVal value As TIPO_MODALIDAD_PRE)
            _modalidadPreinscripcion = value
        End Sub

        Public Function ModalidadPreinscripcion() As TIPO_MODALIDAD_PRE
            Return _modalidadPreinscripcion
        End Function

        Public Function NumOportunidad() As Short
            Return _numOportunidad
        End Function

        Public Sub NumOportunidad(ByVal value As Short)
            _numOportunidad = value
        End Sub

        Public Sub Nivel(ByVal value As Short)
            _nivel = value
        End Sub

        Public Function Nivel() As Short
            Return _nivel
        End Function

        Public Function TipoMateria() As TIPOMATERIAS
            Return _tipoMateria
        End Function

        Public Sub TipoMateria(ByVal value As TIPOMATERIAS)
            _tipoMateria = value
        End Sub

        Public Sub Autorizada(ByVal value As Short)
            _autorizada = value
        End Sub

        Public Function Autorizada() As Short
            Return _autorizada
        End Function

        Public Sub ModalidadSS(ByVal value As Char)
            _modalidadSS = value
        End Sub

        Public Function ModalidadSS() As Char
            Return _modalidadSS
        End Function

        Public Function ElectivaLibre() As ELECTIVA_LIBRE
            Return _electivaLibre
        End Function

        Public Function TipoMateriaRevalidacionNormal() As TIPOS_MATERIAS
            Return _tipoMateriaRevalidacionNormal
        End Function

        Public Sub TipoMateriaRevalidacionNormal(ByVal tipoMateriaRevalidacionNormal As TIPOS_MATERIAS)
            _tipoMateriaRevalidacionNormal = tipoMateriaRevalidacionNormal
        End Sub

        Public Function Incluyente() As Boolean
            Return _incluyente
        End Function

        Public Function Modular() As Boolean
            Return _modular
        End Function
    End Structure

    Public Structure MAT_INSCRITAA
        Private mplanestudio As String
        Private oportunidad As Short
        Private usada As Boolean
        Private mrevalidada As String
        Private id_tipo_modalidad As TIPO_MODALIDAD_PRE
        Private nivel As Short
        Private tipo_materia_preinscrita As TIPOMATERIAS
        Private id_edo_inscripcion As EDO_INSCRIPCION
        Private paquete As String
        Private clave_grupo As String
        Private clave_tipo_materia As TIPOS_MATERIAS

        ''' <summary>
        ''' The last Short is cast to TIPOS_MATERIAS without a range check, and usada always starts
        ''' False.
        ''' </summary>
        Public Sub New(ByVal materia_planestudio As String, ByVal oportunidad1 As Short, ByVal materia_revalidada As String, ByVal tipo_modalidad As TIPO_MODALIDAD_PRE, ByVal nivel1 As Short, ByVal tipo_materia_preinscrita1 As TIPOMATERIAS, ByVal edo_inscripcion As EDO_INSCRIPCION, ByVal paquete1 As String, ByVal clave_grupo1 As String, ByVal clave_tipo_materia As Short)
            mplanestudio = materia_planestudio
            oportunidad = oportunidad1
            usada = False
            mrevalidada = materia_revalidada
            id_tipo_modalidad = tipo_modalidad
            nivel = nivel1
            tipo_materia_preinscrita = tipo_materia_preinscrita1
            id_edo_inscripcion = edo_inscripcion
            paquete = paquete1
            clave_grupo = clave_grupo1
            Me.clave_tipo_materia = CType(clave_tipo_materia, TIPOS_MATERIAS)
        End Sub

        Public Sub MarcaUsada()
            usada = True
        End Sub

        ''' <summary>
        ''' Replaces the stored revalidated key rather than appending one; only one key is held.
        ''' </summary>
        Public Sub AgregaMateriaRevalidada(ByVal clave_materia_revalidada As String)
            mrevalidada = clave_materia_revalidada
        End Sub

        Public Function RegresaMateriaRevalidada() As String
            Return mrevalidada
        End Function

        Public Sub AgregaMateriaPlanEstudio(ByVal clave_materia As String)
            mplanestudio = clave_materia
        End Sub

        Public Function RegresaMateriaPlanEstudio() As String
            Return mplanestudio
        End Function

        Public Sub AsignaTipoModalidad(ByVal tipo_modalidad As TIPO_MODALIDAD_PRE)
            id_tipo_modalidad = tipo_modalidad
        End Sub

        Public Function RegresaTipoModalidad() As TIPO_MODALIDAD_PRE
            Return id_tipo_modalidad
        End Function

        Public Function Regresa_Oportunidad() As Short
            Return oportunidad
        End Function

        Public Function Regresa_Nivel() As Short
            Return nivel
        End Function

        Public Function Regresa_TipoMateria_PreInscrita() As TIPOMATERIAS
            Return tipo_materia_preinscrita
        End Function

        Public Function Regresa_Edo_Inscripcion() As EDO_INSCRIPCION
            Return id_edo_inscripcion
        End Function

        Public Sub Asigna_Edo_Inscripcion(ByVal edo_inscripcion As EDO_INSCRIPCION)
            id_edo_inscripcion = edo_inscripcion
        End Sub

        Public Sub Asigna_TipoMateria_PreInscrita(ByVal tipo As Short)
            tipo_materia_preinscrita = CType(tipo, TIPOMATERIAS)
        End Sub

        Public Sub Asigna_Nivel(ByVal nivel1 As Short)
            nivel = nivel1
        End Sub

        ''' <summary>
        ''' Stores the number as text, so 4 becomes "4", while the constructor accepts any string
        ''' for paquete.
        ''' </summary>
        Public Sub Asigna_Paquete(ByVal pqt As Short)
            paquete = CStr(pqt)
        End Sub

        Public Function Regresa_Paquete() As String
            Return paquete
        End Function

        Public Function Regresa_Clave_Grupo() As String
            Return clave_grupo
        End Function

        Public Sub Asigna_Clave_Grupo(ByVal clave_grupo1 As String)
            clave_grupo = clave_grupo1
        End Sub

        ''' <summary>
        ''' Converts the stored enum back to its number, which returns the Short passed to the
        ''' constructor.
        ''' </summary>
        Public Function Regresa_ClaveTipoMateria() As Short
            Return CShort(clave_tipo_materia)
        End Function
    End Structure

    Public Structure MATERIAS
        Public clave_materia As Integer
        Public nombre As String
        Public clave_habitat As String
        Public num_examenes As Short
        Public creditos As Short
        Public tipo_materia As Short
        Public area As AREAS
        Public nivel As Integer

        Public Sub New(ByVal materia As Integer, ByVal str_nombre As String, ByVal habitat As String, ByVal num As Short, ByVal cred As Short, ByVal tmateria As Short, ByVal area1 As AREAS, ByVal nivel1 As Integer)
            clave_materia = materia
            nombre = str_nombre
            clave_habitat = habitat
            num_examenes = num
            creditos = cred
            tipo_materia = tmateria
            area = area1
            nivel = nivel1
        End Sub
    End Structure

    Public Structure MAT_ELECTIVASXOPCION
        Private clave_materia_elect As String
        Private nombre_materia_elect As String
        Private clave_materia_elect_opc As String
        Private nombre_materia_elect_opc As String
        Private nivel As Short
        Private preinscrita As Boolean
        Private inscrita As Boolean
        ''' <summary>
        ''' Declared as EDO_INSCRIPCION, yet the accessors read and write TIPO_MODALIDAD_PRE values.
        ''' CType between enums keeps the underlying number, so a value set through
        ''' AsignaTipoModalidad comes back unchanged from RegresaTipoModalidad. The constructor, by
        ''' contrast, takes an EDO_INSCRIPCION directly.
        ''' </summary>
        Private id_tipo_modalidad As EDO_INSCRIPCION

        Public Sub New(ByVal clave_materia_elect1 As String, ByVal nombre_clave_materia_elect1 As String, ByVal clave_materia_elect_opc1 As String, ByVal nombre_clave_materia_elect_opc1 As String, ByVal nivel1 As Short, ByVal preinscrita1 As Boolean, ByVal inscrita1 As Boolean, ByVal id_tipo_modalidad1 As EDO_INSCRIPCION)
            clave_materia_elect = clave_materia_elect1
            nombre_materia_elect = nombre_clave_materia_elect1
            clave_materia_elect_opc = clave_materia_elect_opc1
            nombre_materia_elect_opc = nombre_clave_materia_elect_opc1
            nivel = nivel1
            preinscrita = preinscrita1
            inscrita = inscrita1
            id_tipo_modalidad = id_tipo_modalidad1
        End Sub

        Public Sub Asigna_Inscrita(ByVal valor As Boolean)
            inscrita = valor
        End Sub

        Public Sub Asigna_PreInscrita(ByVal valor As Boolean)
            preinscrita = valor
        End Sub

        ''' <summary>
        ''' Replaces the stored option key rather than adding a second one.
        ''' </summary>
        Public Sub Agrega_ClaveMateriaElectivaOpcion(ByVal clave_materia_elec_opc1 As String)
            clave_materia_elect_opc = clave_materia_elec_opc1
        End Sub

        Public Function Regresa_ClaveMateriaElectivaOpcion() As String
            Return clave_materia_elect_opc
        End Function

        Public Function RegresaMateriaPlanEstudio() As String
            Return clave_materia_elect
        End Function

        Public Sub AsignaTipoModalidad(ByVal tipo_modalidad As TIPO_MODALIDAD_PRE)
            id_tipo_modalidad = CType(tipo_modalidad, EDO_INSCRIPCION)
        End Sub

        Public Function RegresaTipoModalidad() As TIPO_MODALIDAD_PRE
            Return CType(id_tipo_modalidad, TIPO_MODALIDAD_PRE)
        End Function

        Public Function Regresa_Nivel() As Short
            Return nivel
        End Function

        Public Sub Asigna_Nivel(ByVal nivel1 As Short)
            nivel = nivel1
        End Sub
    End Structure

End Class
