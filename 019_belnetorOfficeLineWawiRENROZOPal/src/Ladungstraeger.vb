' Each Ladungstraeger is a load-carrier or layer-separator line on a Palette, held in a
' LadungstraegerCollectionBase under a key "typ:Kennzeichen" that the Typ and Kennzeichen setters
' keep current through RefreshKey. Changing AnzahlFaktor or Berechnungsart, or reading Anzahl
' while it is 0, makes the parent palette recalculate its carriers or separators, but only when
' the palette's first position has a positive MengeBasis. User-defined fields are loaded from the
' Mandant under "Ladungstraeger" whenever a Mandant is known. Clone copies settings and user field
' values into a new instance bound to a given palette, and ToCloneForDataContainer also detaches
' the Mandant, collection and palette.
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration.Paletten

Partial Public Class Ladungstraeger
    Implements ILadungstraeger

#Region " Members "

    Private _man As Mandant
    Private _kennzeichen As String = String.Empty
    Private _bezeichnung As String = String.Empty
    Private _matchcode As String = String.Empty
    Private _laenge As Decimal
    Private _breite As Decimal
    Private _hoehe As Decimal
    Private _wandHoehe As Decimal
    Private _gewicht As Decimal
    ''' <summary>
    ''' While Info.IsNullOrEmpty does not report this factor as empty, each Laenge assignment
    ''' recomputes _gewicht from it.
    ''' </summary>
    Private _gewichtsFaktor As Decimal
    Private _artikelnummer As String = String.Empty
    Private _lademeter As Decimal
    Private _buchungId As Integer
    Private _rowGuid As String = String.Empty
    Private _userProperties As UserDefinedFieldCollection
    ''' <summary>
    ''' Starting value comes from the constructors' anzahl argument; typ 0 without an explicit count
    ''' gets 1.
    ''' </summary>
    Private _anzahlFaktor As Integer
    ''' <summary>
    ''' Separate from _anzahlFaktor; while it is 0, reading Anzahl triggers a palette recalculation
    ''' before returning it.
    ''' </summary>
    Private _anzahl As Integer
    Private _verursacher As PalettenEnum.AbfLadungstraegerVerursacher
    Private _posType As Integer
    Private _typ As PalettenEnum.Ladungstraegertyp
    Private _berechnungsart As PalettenEnum.LadungstraegerBerechnungsart
    Private _parentCollection As LadungstraegerCollectionBase
    ''' <summary>
    ''' Stays Nothing after construction, because Initialize writes _typ directly. It is first
    ''' filled when Typ or Kennzeichen actually changes or CollectionKey is assigned.
    ''' </summary>
    Private _collectionKey As String
    Private _istMde As Boolean
#End Region

#Region"Constructor"
    ''' <summary>
    ''' No Mandant and no palette, so user fields stay unloaded and no recalculation can happen
    ''' until one is supplied.
    ''' </summary>
    Public Sub New()
        Initialize(Nothing, 0, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Delegates with typ 0, so AnzahlFaktor starts at 1.
    ''' </summary>
    Public Sub New(ByVal man As Mandant)
        Me.New(man, 0, Nothing)
    End Sub

    ''' <summary>
    ''' Enum value 0 starts with AnzahlFaktor 1 and every other type with 0, e.g. typ 0 gives 1 and
    ''' typ 1 gives 0.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal typ As PalettenEnum.Ladungstraegertyp, ByVal palette As Palette)
        If typ = 0 Then
            Initialize(man, typ, 1I, palette)
        Else
            Initialize(man, typ, 0I, palette)
        End If
    End Sub

    Public Sub New(ByVal man As Mandant, ByVal typ As PalettenEnum.Ladungstraegertyp, ByVal anzahl As Integer, ByVal palette As Palette)
        Initialize(man, typ, anzahl, palette)
    End Sub

    ''' <summary>
    ''' Fields are written directly rather than through the setters, so construction triggers no
    ''' palette recalculation and no collection key refresh.
    ''' </summary>
    Private Sub Initialize(ByVal man As Mandant, _
        ByVal typ As PalettenEnum.Ladungstraegertyp, ByVal anzahl As Integer, ByVal palette As Palette)
        _man = man
        _parentPalette = palette
        _posType = 1
        _typ = typ
        _berechnungsart = 0
        _anzahlFaktor = anzahl
        If man IsNot Nothing Then
            InitUserfields(man)
        End If
    End Sub
#End Region

#Region " Properties "

    ''' <summary>
    ''' An equal value returns early without recalculating. Otherwise a recalculation runs only when
    ''' there is a palette, it has a position, its first position's MengeBasis is above zero, and
    ''' the type is a carrier or separator line; e.g. with MengeBasis 0 the value is stored and
    ''' nothing is recalculated.
    ''' </summary>
    Public Property AnzahlFaktor As Integer Implements ILadungstraeger.AnzahlFaktor
        Get
            Return _anzahlFaktor
        End Get
        Set(ByVal value As Integer)
            If Object.Equals(_anzahlFaktor, value) Then
                Return
            End If

            _anzahlFaktor = value
            ' Komplette Paletten Menge neu berechnen sobald sich die Ladungstraeger Anzahl geändert hat
            If Not _parentPalette Is Nothing Then
                If Me._parentPalette.Positionen.Count > 0 AndAlso Me._parentPalette.Positionen(0).MengeBasis > Decimal.Zero Then
                    If _typ = PalettenEnum.Ladungstraegertyp.Ladungstraegerzeile Then
                        Me._parentPalette.RecalcLadungstraeger()
                    ElseIf _typ = PalettenEnum.Ladungstraegertyp.Lagentrennerzeile Then
                        Me._parentPalette.RecalcLagentrenner()
                    End If
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Reading has side effects: while _anzahl is 0 each read runs the same guarded recalculation
    ''' as AnzahlFaktor, so a count that stays 0 triggers it on every read. The setter only stores,
    ''' with no recalculation.
    ''' </summary>
    Public Property Anzahl As Integer Implements ILadungstraeger.Anzahl
        Get
            ' Anzahlberechnung manuelle Ladungstraegeränderung
            If _anzahl = 0 Then
                If Not _parentPalette Is Nothing Then
                    If Me._parentPalette.Positionen.Count > 0 AndAlso Me._parentPalette.Positionen(0).MengeBasis > Decimal.Zero Then
                        If _typ = PalettenEnum.Ladungstraegertyp.Ladungstraegerzeile Then
                            Me._parentPalette.RecalcLadungstraeger()
                        ElseIf _typ = PalettenEnum.Ladungstraegertyp.Lagentrennerzeile Then
                            Me._parentPalette.RecalcLagentrenner()
                        End If
                    End If
                End If
            End If
            Return _anzahl
        End Get
        Set(ByVal value As Integer)
            _anzahl = value
        End Set
    End Property

    ''' <summary>
    ''' Besides skipping an unchanged value, the setter only stores; the value feeds Equals and the
    ''' prefix in ToString.
    ''' </summary>
    Public Property Verursacher As PalettenEnum.AbfLadungstraegerVerursacher Implements ILadungstraeger.Verursacher
        Get
            Return _verursacher
        End Get
        Set(ByVal value As PalettenEnum.AbfLadungstraegerVerursacher)
            If Object.Equals(value, _verursacher) Then
                Return
            End If

            _verursacher = value

        End Set
    End Property

    Public Property PosType As Integer Implements ILadungstraeger.PosType
        Get
            Return _posType
        End Get
        Set(ByVal value As Integer)
            _posType = value
        End Set
    End Property

#Region "Settings Header"

    ''' <summary>
    ''' The collection is handed the new key while CollectionKey still returns the old one, and
    ''' _collectionKey is updated afterwards. That update happens even when no collection is
    ''' attached. For example, typ 1 with Kennzeichen "EU" yields "1:EU".
    ''' </summary>
    Public Property Typ As PalettenEnum.Ladungstraegertyp Implements ILadungstraeger.Typ
        Get
            Return _typ
        End Get
        Set(ByVal value As PalettenEnum.Ladungstraegertyp)
            If Object.Equals(value, _typ) Then
                Return
            End If

            _typ = value
            ' Collectionkey aktualisieren an der Collection
            If Not Me._parentCollection Is Nothing Then
                Me._parentCollection.RefreshKey(Me, Me.newCollectionKey)
            End If
            Me._collectionKey = Me.newCollectionKey

        End Set
    End Property

    ''' <summary>
    ''' Uses the same guard and recalculation choice as AnzahlFaktor, so a changed calculation mode
    ''' only takes effect on the palette once its first position has a positive MengeBasis.
    ''' </summary>
    Public Property Berechnungsart As PalettenEnum.LadungstraegerBerechnungsart Implements ILadungstraeger.Berechnungsart
        Get
            Return _berechnungsart
        End Get
        Set(ByVal value As PalettenEnum.LadungstraegerBerechnungsart)
            If Object.Equals(value, _berechnungsart) Then
                Return
            End If
            _berechnungsart = value
            ' Komplette Paletten Menge neu berechnen sobald sich die Berechnungsart geändert hat
            If Not _parentPalette Is Nothing Then
                If Me._parentPalette.Positionen.Count > 0 AndAlso Me._parentPalette.Positionen(0).MengeBasis > Decimal.Zero Then
                    If _typ = PalettenEnum.Ladungstraegertyp.Ladungstraegerzeile Then
                        Me._parentPalette.RecalcLadungstraeger()
                    ElseIf _typ = PalettenEnum.Ladungstraegertyp.Lagentrennerzeile Then
                        Me._parentPalette.RecalcLagentrenner()
                    End If
                End If
            End If

        End Set
    End Property

    ''' <summary>
    ''' Assigning a collection does not refresh or set the key; CollectionKey must be kept
    ''' consistent separately.
    ''' </summary>
    Public Property ParentCollection As LadungstraegerCollectionBase Implements ILadungstraeger.ParentCollection
        Get
            Return _parentCollection
        End Get
        Set(ByVal value As LadungstraegerCollectionBase)
            _parentCollection = value
        End Set
    End Property

    Public ReadOnly Property Mandant As Mandant Implements ILadungstraeger.Mandant
        Get
            Return _man
        End Get
    End Property

#End Region

    Private _parentPalette As Palette
    ''' <summary>
    ''' Only the constructors set the parent palette, and ClearParents clears it; there is no
    ''' setter.
    ''' </summary>
    Public ReadOnly Property Palette As IPalette Implements ILadungstraeger.Palette
        Get
            Return _parentPalette
        End Get
    End Property


    ' The key the collection holds the carrier under: its kind and Kennzeichen (the two Typ and Kennzeichen set).
    Private ReadOnly Property newCollectionKey As String
        Get
            ' The type is formatted through CInt, so the key does not depend on enum names: type
            ' value 2 with Kennzeichen "EUR" gives "2:EUR". The Kennzeichen keeps its case here
            ' even though its setter compares case-insensitively.
            Return String.Format("{0}:{1}", CInt(_typ), _kennzeichen)
        End Get
    End Property

    ''' <summary>
    ''' Assigning here only stores the key; RefreshKey is not called.
    ''' </summary>
    Public Property CollectionKey As String Implements ILadungstraeger.CollectionKey
        Get
            Return Me._collectionKey
        End Get
        Set(ByVal value As String)
            Me._collectionKey = value
        End Set
    End Property

    ''' <summary>
    ''' The comparison ignores case, so changing "eur" to "EUR" returns early: the stored casing
    ''' stays "eur" and the key is not refreshed.
    ''' </summary>
    Public Property Kennzeichen As String Implements ILadungstraeger.Kennzeichen
        Get
            Return _kennzeichen
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _kennzeichen, StringComparison.InvariantCultureIgnoreCase) Then
                Return
            End If

            _kennzeichen = value
            ' Collectionkey aktualisieren an der Collection
            If Not Me._parentCollection Is Nothing Then
                Me._parentCollection.RefreshKey(Me, Me.newCollectionKey)
            End If
            Me._collectionKey = Me.newCollectionKey
        End Set
    End Property

    Public Property Bezeichnung As String Implements ILadungstraeger.Bezeichnung
        Get
            Return _bezeichnung
        End Get
        Set(ByVal value As String)
            _bezeichnung = value
        End Set
    End Property

    Public Property Matchcode As String Implements ILadungstraeger.Matchcode
        Get
            Return _matchcode
        End Get
        Set(ByVal Value As String)
            _matchcode = Value
        End Set
    End Property

    ''' <summary>
    ''' Weight follows length per 100: Laenge 120 with GewichtsFaktor 2.5 sets Gewicht to 120 / 100
    ''' * 2.5 = 3. Changing GewichtsFaktor later does not recompute Gewicht; only the next Laenge
    ''' assignment does.
    ''' </summary>
    Public Property Laenge As Decimal Implements ILadungstraeger.Laenge
        Get
            Return _laenge
        End Get
        Set(ByVal Value As Decimal)
            _laenge = Value
            If Not Renlarex.Core.Tools.Info.IsNullOrEmpty(Me._gewichtsFaktor) Then
                _gewicht = _laenge / 100 * _gewichtsFaktor
            End If
        End Set
    End Property

    Public Property Breite As Decimal Implements ILadungstraeger.Breite
        Get
            Return _breite
        End Get
        Set(ByVal Value As Decimal)
            _breite = Value
        End Set
    End Property

    Public Property Hoehe As Decimal Implements ILadungstraeger.Hoehe
        Get
            Return _hoehe
        End Get
        Set(ByVal Value As Decimal)
            _hoehe = Value
        End Set
    End Property

    Public Property WandHoehe As Decimal Implements ILadungstraeger.WandHoehe
        Get
            Return _wandHoehe
        End Get
        Set(ByVal value As Decimal)
            _wandHoehe = value
        End Set
    End Property

    ''' <summary>
    ''' A directly set weight holds until the next Laenge assignment recomputes it while a factor is
    ''' set.
    ''' </summary>
    Public Property Gewicht As Decimal Implements ILadungstraeger.Gewicht
        Get
            Return _gewicht
        End Get
        Set(ByVal Value As Decimal)
            _gewicht = Value
        End Set
    End Property

    Public Property GewichtsFaktor As Decimal Implements ILadungstraeger.GewichtsFaktor
        Get
            Return _gewichtsFaktor
        End Get
        Set(ByVal Value As Decimal)
            _gewichtsFaktor = Value
        End Set
    End Property

    ''' <summary>
    ''' Neither Equals nor Clone use this value (nor RowGuid); Clear resets both.
    ''' </summary>
    Public Property BuchungID As Integer
        Get
            Return _buchungId
        End Get
        Set(ByVal value As Integer)
            _buchungId = value
        End Set
    End Property

    Public Property Artikelnummer As String Implements ILadungstraeger.Artikelnummer
        Get
            Return _artikelnummer
        End Get
        Set(ByVal Value As String)
            _artikelnummer = Value
        End Set
    End Property

    Public Property Lademeter As Decimal Implements ILadungstraeger.Lademeter
        Get
            Return _lademeter
        End Get
        Set(ByVal Value As Decimal)
            _lademeter = Value
        End Set
    End Property

    Public Property IstMde As Boolean Implements Integration.Paletten.ILadungstraeger.IstMde
        Get
            Return _istMde
        End Get
        Set(ByVal value As Boolean)
            _istMde = value
        End Set
    End Property

    Public Property RowGuid As String
        Get
            Return _rowGuid
        End Get
        Set(ByVal value As String)
            _rowGuid = value
        End Set
    End Property

    ''' <summary>
    ''' Userfields
    ''' </summary>
    Public ReadOnly Property UserProperties As UserDefinedFieldCollection Implements ILadungstraeger.UserProperties
        Get
            If _userProperties Is Nothing AndAlso Not _man Is Nothing Then
                InitUserfields(_man)
            End If
            Return _userProperties
        End Get
    End Property

    ''' <summary>
    ''' This Function will read all available Userfields and fill them into UserProperties.
    ''' can be called by the developer to obtain latest userfields.
    ''' </summary>
    ''' <param name="man">Valid Mandant object</param>
    Public Sub InitUserfields(ByVal man As Mandant)
        ' man must not be Nothing, since its UserDefinedFieldManager is read directly; the result
        ' replaces whatever collection reference was held before.
        _userProperties = man.UserDefinedFieldManager.GetUserDefinedFields("Ladungstraeger")
    End Sub

#End Region

#Region " Methods "


    ''' <summary>
    ''' Typ and Kennzeichen are reset through their setters, so the collection key is refreshed,
    ''' possibly twice. All other fields are written directly and trigger no recalculation.
    ''' Verursacher, IstMde, the Mandant and both parents keep their values.
    ''' </summary>
    Public Sub Clear() Implements ILadungstraeger.Clear
        Try
            _buchungId = 0
            Typ = PalettenEnum.Ladungstraegertyp.Ladungstraegerzeile
            Kennzeichen = String.Empty
            _berechnungsart = PalettenEnum.LadungstraegerBerechnungsart.NotSet
            _posType = 1

            _anzahlFaktor = 0
            _anzahl = 0

            _bezeichnung = String.Empty
            _matchcode = String.Empty
            _laenge = Decimal.Zero
            _breite = Decimal.Zero
            _hoehe = Decimal.Zero
            _wandHoehe = Decimal.Zero
            _gewicht = Decimal.Zero
            _gewichtsFaktor = Decimal.Zero
            _artikelnummer = String.Empty
            _lademeter = Decimal.Zero

            _rowGuid = String.Empty

            ' Each user field is set to DBNull on its own, and a failing field is skipped so the
            ' remaining fields are still cleared.
            If _userProperties IsNot Nothing Then
                For Each up In UserProperties
                    Try
                        up.Value = DBNull.Value
                    Catch ex As Exception

                    End Try
                Next
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' #Entfernen, wird nicht mehr aufgerufen.
    ''' </summary>
    ''' <param name="lt">Normale Ladungsträgerzeile</param>
    ''' <returns>Gleichheit: Ja oder Nein</returns>
    ''' <remarks>Nur für interne Zwecke nicht replizieren.</remarks>
    Public Function Equals(lt As ILadungstraeger) As Boolean Implements ILadungstraeger.Equals
        ' Checks run cheapest first: reference identity, then type, then each setting. Strings are
        ' compared case-insensitively and numbers exactly. Reading lt.Anzahl can trigger a
        ' recalculation on lt's palette when its count is 0.
        If lt Is Nothing Then
            Return False
        ElseIf Object.ReferenceEquals(Me, lt) Then
            Return True
        ElseIf lt.Typ <> Me.Typ Then
            ' nur wenn typ gleich auch ein gleicher Ladungsträger sein kann
            Return False
        ElseIf Not String.Equals(_kennzeichen, lt.Kennzeichen, StringComparison.InvariantCultureIgnoreCase) Then
            Return False
        ElseIf _verursacher <> lt.Verursacher Then
            Return False
        ElseIf _anzahl <> lt.Anzahl Then
            Return False
        ElseIf _anzahlFaktor <> lt.AnzahlFaktor Then
            Return False
        ElseIf _berechnungsart <> lt.Berechnungsart Then
            Return False
        ElseIf _posType <> lt.PosType Then
            Return False
        ElseIf Not String.Equals(_bezeichnung, lt.Bezeichnung, StringComparison.InvariantCultureIgnoreCase) Then
            Return False
        ElseIf Not String.Equals(_matchcode, lt.Matchcode, StringComparison.InvariantCultureIgnoreCase) Then
            Return False
        ElseIf _laenge <> lt.Laenge Then
            Return False
        ElseIf _breite <> lt.Breite Then
            Return False
        ElseIf _hoehe <> lt.Hoehe Then
            Return False
        ElseIf _gewicht <> lt.Gewicht Then
            Return False
        ElseIf Not String.Equals(_artikelnummer, lt.Artikelnummer, StringComparison.InvariantCultureIgnoreCase) Then
            Return False
        ElseIf _lademeter <> lt.Lademeter Then
            Return False
        ElseIf _gewichtsFaktor <> lt.GewichtsFaktor Then
            Return False
        ElseIf Not _wandHoehe = lt.WandHoehe Then
            Return False
        ElseIf Not _istMde = lt.IstMde Then
            Return False
        End If

        ' User fields are compared only when this instance has loaded them, matching by name and
        ' by ToString of the values. Fields present only on lt are not looked at, and DBNull
        ' compares equal to an empty string because its ToString is empty.
        If (Not _userProperties Is Nothing AndAlso Not Me.UserProperties Is Nothing) Then
            If lt.UserProperties Is Nothing Then
                Return False
            End If
            For Each dufE In UserProperties
                If lt.UserProperties(dufE.Name) Is Nothing OrElse Not dufE.Value.ToString = lt.UserProperties(dufE.Name).Value.ToString Then
                    Return False
                End If
            Next
        End If

        Return True
    End Function

    Public Function Clone1() As ILadungstraeger Implements ILadungstraeger.Clone
        Return Clone()
    End Function

    ''' <summary>
    ''' Casts with CType, so an IPalette that is not a Palette throws InvalidCastException, while
    ''' Nothing yields a clone without a palette.
    ''' </summary>
    Public Function Clone2(ByVal parentPalette As IPalette) As ILadungstraeger Implements ILadungstraeger.Clone
        Return Clone(CType(parentPalette, Palette))
    End Function

    ''' <summary>
    '''  Clones a Ladungstraeger without Peer2Peer relations.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>The ParentPalett as well as the ParentCollection of the cloned Ladungstraeger will be set to Nothing</remarks>
    Public Function Clone() As Ladungstraeger
        Return Clone(Nothing)
    End Function

    ''' <summary>
    '''  Clones a Ladungstraeger without Peer2Peer relations.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>The ParentCollection of the cloned Ladungstraeger will be set to Nothing</remarks>
    Public Function Clone(ByVal parentPalette As Palette) As Ladungstraeger
        ' The new instance goes through the three-argument constructor, so typ 0 starts with
        ' AnzahlFaktor 1. The assignments below then run through the setters: with a palette,
        ' changed AnzahlFaktor or Berechnungsart can recalculate the target palette. An empty
        ' Kennzeichen returns early, leaving the clone's CollectionKey Nothing. Reading Me.Anzahl
        ' may also recalculate this instance's own palette.
        Dim newLad As New Ladungstraeger(_man, _typ, parentPalette)
        newLad.Typ = Me.Typ
        newLad.Kennzeichen = Me.Kennzeichen
        newLad.Berechnungsart = Me.Berechnungsart
        newLad.Anzahl = Me.Anzahl
        newLad.AnzahlFaktor = Me.AnzahlFaktor
        newLad.Verursacher = Me.Verursacher
        newLad.PosType = Me.PosType
        newLad.Bezeichnung = Me.Bezeichnung
        newLad.Matchcode = Me.Matchcode
        newLad.Laenge = Me.Laenge
        newLad.Breite = Me.Breite
        newLad.Hoehe = Me.Hoehe
        ' Gewicht is copied after Laenge and before GewichtsFaktor, so the source weight is kept
        ' rather than recomputed.
        newLad.Gewicht = Me.Gewicht
        newLad.Artikelnummer = Me.Artikelnummer
        newLad.Lademeter = Me.Lademeter
        newLad.GewichtsFaktor = Me.GewichtsFaktor
        newLad.WandHoehe = Me.WandHoehe
        newLad.IstMde = Me.IstMde

        ' UserProperties zuweisen
        If (Not Me.UserProperties Is Nothing AndAlso Not newLad.UserProperties Is Nothing) Then
            For Each dufE In Me.UserProperties
                newLad.UserProperties(dufE.Name).Value = dufE.Value
            Next
        End If

        Return newLad

    End Function

    ''' <summary>
    ''' After this, UserProperties can no longer be loaded lazily because no Mandant remains.
    ''' </summary>
    Friend Sub ClearParents()
        _man = Nothing
        _parentCollection = Nothing
        _parentPalette = Nothing
    End Sub

    ''' <summary>
    ''' Cloned without a palette and then stripped of the Mandant, so the copy holds no references
    ''' to palette, collection or Mandant; user fields already loaded on the clone keep their
    ''' values.
    ''' </summary>
    Public Function ToCloneForDataContainer() As Ladungstraeger

        Dim cloneLad = Me.Clone()
        cloneLad.ClearParents()
        Return cloneLad
    End Function

    ''' <summary>
    ''' Verursacher Automatik, Kennzeichen "EUR" and AnzahlFaktor 2 give the type name followed by "
    ''' AUTO_ EUR (2)". Any other Verursacher value leaves the prefix empty, leaving two spaces
    ''' between type and Kennzeichen.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim returnVal As String = String.Empty
        Dim verursacherVal As String = String.Empty
        Select Case _verursacher
            Case PalettenEnum.AbfLadungstraegerVerursacher.Automatik
                verursacherVal = "AUTO_"
            Case PalettenEnum.AbfLadungstraegerVerursacher.Manuell_Lieferant
                verursacherVal = "MLIEF_"
            Case PalettenEnum.AbfLadungstraegerVerursacher.Manuell_Rueckmeldung
                verursacherVal = "MRUECK_"
        End Select

        returnVal = [String].Format("{0} {1} {2} ({3})", _typ, verursacherVal, _kennzeichen, CStr(_anzahlFaktor))
        Return returnVal
    End Function
#End Region

End Class
