' Models one position on a palette: an article with its quantity in several units, batches, serial
' numbers, collis, user fields and an optional tree of sub positions. The quantity is held as a
' base quantity plus the entered quantity in the unit chosen by Mengeart. The SetMenge overloads,
' RefreshMengen2 and Recalc convert between the two using the factors loaded by SetMengeStammInfo.
' RecalcGewicht and RecalcPackschema then derive weights and layers and notify the parent palette.
' Trade and consumer unit figures are derived from the base, parents recurse into their children,
' and most SetMenge variants run GARRITIX with the old base in a context.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared.ArtikelMengen
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration.abaEnum


Partial Public Class PalettePosition
    Implements IPalettePosition

    ''' <summary>
    ''' Created on first use by the Chargen getter. WithEvents lets event handlers of the class
    ''' attach to whatever collection is currently assigned, including one replaced later.
    ''' </summary>
    Private WithEvents _chargen As ChargenCollection
    ''' <summary>
    ''' Created on first read by Seriennummern, or replaced through its setter. The serial list is
    ''' compared with the base quantity in Validate and is appended to by the SetMenge, Merge and
    ''' CopyTo paths.
    ''' </summary>
    Private WithEvents _serienNummer As SeriennummernEintragCollection
    ''' <summary>
    ''' Created on first read by Collis. It is merged, subtracted, reset and rebuilt by the quantity
    ''' transfer methods, and it is the collection the interface member hands out.
    ''' </summary>
    Private WithEvents _collis As Integration.ColliCollection

    Public ReadOnly Property Mandant() As Renlarex.OfficeLine.Engine.Mandant

        Get
            ' Returns the Mandant given to the constructor. UserProperties and the GARRITIX calls
            ' in SetMenge read it, so a position built without one fails on those paths.
            Return _man
        End Get
    End Property

    Public Property ParentPalette() As Palette    ' {get;set;}

        Get
            ' Plain reference with no back link: assigning it does not add the position to the
            ' palette. Versandeinheit, Belegjahr, RecalcGewicht, RecalcPackschema and AnzahlLagen
            ' read it when set, and ToPalPosReferenceCollection expects it to be set.
            Return _parentPalette
        End Get
        Set(ByVal Value As Palette)
            _parentPalette = Value
        End Set
    End Property

    ''' <summary>
    ''' Definiert die übergeordnete Handelseinheit, sofern existent
    ''' </summary>
    Public Property ParentPosition() As PalettePosition    ' {get;set;}

        Get
            Return _parentPos
        End Get
        Friend Set(ByVal Value As PalettePosition)
            ' Assigned by AddSubPosition to the position that creates the child. Only code in the
            ' same assembly can change it.
            _parentPos = Value
        End Set
    End Property

    Public ReadOnly Property MengeCalculator() As Integration.MengeCalculator
        Get
            ' Built once, on the first read, from the unit names, decimal places and factors
            ' stored at that moment. SetMengeStammInfo does not reset it, so it keeps the values
            ' of its first read. The factor getters already turn a stored 0 into 1 before it is
            ' copied in. ToPalPosReferenceCollection hands out clones of it.
            If _mengeCalculator Is Nothing Then
                _mengeCalculator = New Integration.MengeCalculator
                With _mengeCalculator
                    .DezimalstellenBasis = MengeBasisNKS
                    .DezimalstellenLager = MengeLagerNks
                    .DezimalstellenVK = MengeVKNKS
                    .Basismengeneinheit = MengeBasisEinheit
                    .Lagermengeneinheit = MengeLagerEinheit
                    .Verkaufsmengeneinheit = MengeVKEinheit
                    .VerpackungseinheitVK = MengeVPEinheit
                    .UmrechnungsfaktorLME = MengeLagerUmrechnung
                    .UmrechnungsfaktorVK = MengeVKUmrechnung
                    .UmrechnungsfaktorVPVK = MengeVPUmrechnung
                End With
            End If
            Return _mengeCalculator
        End Get
    End Property

    ''' <summary>
    ''' Liefert Primärschlüssel
    ''' </summary>
    '''<remarks>
    '''	A key that uniquely identifies the object.
    '''	Not allowed to be a null reference or empty string
    ''' Identifikation der Hierarchiestufe über VE und STID und nicht über Artikelnummer sowie Auspräkungs-ID
    '''</remarks>
    Public Property CollectionKey() As String Implements IPalettePosition.CollectionKey    ' {get;set;}
        Get
            ' A key assigned from outside, as CopyTo does, is returned unchanged and not rebuilt
            ' from the current fields.
            If Not String.IsNullOrEmpty(_collectionKey) Then Return _collectionKey
            ' The key is built once and cached as soon as Versandeinheit is non-empty and StID
            ' is positive; before that it stays empty. ToString reads the fields. Reading
            ' Versandeinheit and Belegjahr here copies the palette values into the fields
            ' before the key is built.
            If Not String.IsNullOrEmpty(Versandeinheit) AndAlso _stID > 0 Then
                Dim jahr As Short = Belegjahr
                _collectionKey = Me.ToString
            End If
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property

    ''' <summary>
    ''' Formats the identity as Versandeinheit:Belegjahr:StID from the raw fields, without the
    ''' palette fallback. For example, "A1", 5 and 7 give "A1:5:7". The text also names the position
    ''' in the duplicate serial number message of MergeSerienNr.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("{0}:{1}:{2}", _versandeinheit, _belegJahr, _stID)
    End Function

    Public Function ToLagerPosition() As LagerPosition Implements IPalettePosition.ToLagerPosition
        ' The choice of fields that go into the LagerPosition is left entirely to
        ' PalettenConvertor.
        Return PalettenConvertor.ToLagerPositionWithArtikelnummer(Me)
    End Function

    Public Property Versandeinheit() As String    ' {get;set;}
        Get
            ' Falls back to the palette's value and caches it in the field. Once the field is
            ' filled, later changes on the palette no longer reach this position. An empty palette
            ' value leaves the field empty, so the lookup is repeated on the next read.
            If String.IsNullOrEmpty(_versandeinheit) AndAlso ParentPalette IsNot Nothing Then
                _versandeinheit = ParentPalette.Versandeinheit
            End If
            Return _versandeinheit
        End Get
        Friend Set(value As String)
            _versandeinheit = value
        End Set
    End Property

    Public Property Belegjahr() As Short    ' {get;set;}
        Get
            ' Same fallback as Versandeinheit: a year of 0 is replaced by the palette's year and
            ' cached. A palette year of 0 keeps it at 0 and is asked again next time.
            If _belegJahr = 0 AndAlso ParentPalette IsNot Nothing Then
                _belegJahr = ParentPalette.Belegjahr
            End If
            Return _belegJahr
        End Get
        Friend Set(value As Short)
            _belegJahr = value
        End Set
    End Property

    Public Property Bezeichnung1() As String Implements IPalettePosition.Bezeichnung1    ' {get;set;}
        Get
            Return _bezeichnung1
        End Get
        Set(value As String)
            _bezeichnung1 = value
        End Set
    End Property

    Public Property Bezeichnung2() As String Implements IPalettePosition.Bezeichnung2    ' {get;set;}
        Get
            Return _bezeichnung2
        End Get
        Set(value As String)
            _bezeichnung2 = value
        End Set
    End Property

    Public Property GUID() As String Implements IPalettePosition.GUID    ' {get;set;}
        Get
            Return _guid
        End Get
        Set(value As String)
            _guid = value
        End Set
    End Property

#Region "Simulateable properties"

    ''' <summary>
    ''' The eight per unit weights, net and gross for base, LME, VK and VP, are filled by
    ''' SetGewichtStammInfo. RecalcGewicht multiplies them by the quantity. They are also the source
    ''' for the weight of one base unit in EinzelGewichtBasisNetto and EinzelGewichtBasisBrutto.
    ''' </summary>
    Friend ReadOnly Property GewichtBasisNetto() As Decimal
        Get
            Return _gewichtBasisNetto
        End Get
    End Property
    Friend ReadOnly Property GewichtBasisBrutto() As Decimal
        Get
            Return _gewichtBasisBrutto
        End Get
    End Property

    Friend ReadOnly Property GewichtLMENetto() As Decimal
        Get
            Return _gewichtLMENetto
        End Get
    End Property
    Friend ReadOnly Property GewichtLMEBrutto() As Decimal
        Get
            Return _gewichtLMEBrutto
        End Get
    End Property

    Friend ReadOnly Property GewichtVKNetto() As Decimal
        Get
            Return _gewichtVKNetto
        End Get
    End Property

    Friend ReadOnly Property GewichtVKBrutto() As Decimal
        Get
            Return _gewichtVKBrutto
        End Get
    End Property

    Friend ReadOnly Property GewichtVPNetto() As Decimal
        Get
            Return _gewichtVPNetto
        End Get
    End Property
    Friend ReadOnly Property GewichtVPBrutto() As Decimal
        Get
            Return _gewichtVPBrutto
        End Get
    End Property

    Public ReadOnly Property Errors() As Renlarex.OfficeLine.Shared.ApplicationStateInfo Implements IPalettePosition.Errors
        Get
            ' Normally the ApplicationStateInfo passed to the constructor, which may be shared
            ' with the caller and is handed on to children made by AddSubPosition. A new instance
            ' is created only when the constructor received Nothing.
            If _errors Is Nothing Then
                _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
            End If

            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' Setzt das Gewicht zurück auf die Basis ME
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property EinzelGewichtBasisBrutto() As Decimal
        Get
            ' Takes the first positive gross weight in the order VP, VK, LME, base and divides it
            ' by that unit's base factor, giving the weight of one base unit. For example, a VP
            ' weight of 12 with VK factor 2 and VP factor 3 gives 12 / 6 = 2. The result is 0 when
            ' no weight is positive. The factor getters map a stored 0 to 1, so the divisions
            ' normally go ahead.
            Dim old As Decimal
            Dim gew As Decimal
            If _gewichtVPBrutto > 0 Then
                gew = _gewichtVPBrutto
                If (MengeVKUmrechnung * MengeVPUmrechnung) <> 0 Then
                    gew /= MengeVKUmrechnung * MengeVPUmrechnung
                    old = gew
                End If
            ElseIf _gewichtVKBrutto > 0 Then
                gew = _gewichtVKBrutto
                If MengeVKUmrechnung <> 0 Then
                    gew /= MengeVKUmrechnung
                    old = gew
                End If
            ElseIf _gewichtLMEBrutto > 0 Then
                gew = _gewichtLMEBrutto
                If MengeLagerUmrechnung <> 0 Then
                    gew /= MengeLagerUmrechnung
                    old = gew
                End If
            ElseIf _gewichtBasisBrutto > 0 Then
                gew = _gewichtBasisBrutto
                old = gew
            End If
            Return old
        End Get
    End Property

    ''' <summary>
    '''  Setzt das Gewicht zurück auf die Basis ME
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private ReadOnly Property EinzelGewichtBasisNetto() As Decimal
        Get
            ' Same selection and division as the gross version, applied to the net weights. For
            ' example, a VK net weight of 9 with VK factor 3 gives 3 per base unit. It is 0 when
            ' every net weight is 0 or negative.
            Dim old As Decimal
            Dim gew As Decimal
            If _gewichtVPNetto > 0 Then
                gew = _gewichtVPNetto
                If (MengeVKUmrechnung * MengeVPUmrechnung) <> 0 Then
                    gew /= MengeVKUmrechnung * MengeVPUmrechnung
                    old = gew
                End If
            ElseIf _gewichtVKNetto > 0 Then
                gew = _gewichtVKNetto
                If MengeVKUmrechnung <> 0 Then
                    gew /= MengeVKUmrechnung
                    old = gew
                End If
            ElseIf _gewichtLMENetto > 0 Then
                gew = _gewichtLMENetto
                If MengeLagerUmrechnung <> 0 Then
                    gew /= MengeLagerUmrechnung
                    old = gew
                End If
            ElseIf _gewichtBasisNetto > 0 Then
                gew = _gewichtBasisNetto
                old = gew
            End If
            Return old
        End Get
    End Property


    ''' <summary>
    ''' Identifikation der Stückliste
    ''' </summary>
    ''' <remarks>Oberste STID = 0</remarks>
    Public Property StID() As Integer    ' {get; internal set;}
        Get
            Return _stID
        End Get
        Friend Set(ByVal Value As Integer)
            ' Before the new id is stored, every child's StID is reset to 0, which in turn clears
            ' its own children's ids through this same setter. Each child then gets the new value
            ' as ReferenzStID. A position without children only stores the value.
            For Each pos As PalettePosition In SubPositionen
                pos.StID = 0
            Next
            _stID = Value
            If SubPositionen.Count > 0 Then
                For Each pos As PalettePosition In SubPositionen
                    pos.ReferenzStID = Value
                Next
            End If
        End Set
    End Property
    ''' <summary>
    ''' Identifikation der Stückliste
    ''' </summary>
    ''' <remarks>Oberste STID = 0</remarks>
    Public Property ReferenzStID() As Integer    ' {get; internal set;}
        Get
            Return _referenzStID
        End Get
        Friend Set(ByVal Value As Integer)
            _referenzStID = Value
        End Set
    End Property

    ''' <summary>
    ''' Referenz auf die eigentliche Originalposition. Letztere tauchen in Lifecycles mehrfach auf.
    ''' Ansonsten ist ReferenzStID dasselbe!
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ReferenzBelPosStID() As Integer Implements IPalettePosition.ReferenzBelPosStID    ' {get;set;}
        Get
            Return _referenzBelPosStID
        End Get
        Set(value As Integer)
            _referenzBelPosStID = value
        End Set
    End Property

    ''' <summary>
    ''' Typ der Stückliste
    ''' Handelseinheit(e) oder Aufteilung
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StuecklistenTyp() As Short Implements IPalettePosition.StuecklistenTyp    ' {get;set;}
        Get
            ' Validate overwrites this with 0 or 1 according to whether sub positions exist, so a
            ' value set here lasts only until the next validation.
            Return _stuecklistenTyp
        End Get
        Set(value As Short)
            _stuecklistenTyp = value
        End Set
    End Property


#Region "Mengen Umrechnung Handelseinheit - Verbrauchereinheit"

    Public ReadOnly Property UrsprungsVersandeinheit() As String    '{get;}
        Get
            ' The four origin values are filled together by SetUrsprungsData, which CopyTo also
            ' uses to carry them to the target.
            Return _ursprungsVersandeinheit
        End Get
    End Property

    Public ReadOnly Property UrsprungsBelegJahr() As Short    '{get;}
        Get
            Return _ursprungsBelegJahr
        End Get
    End Property

    Public ReadOnly Property UrsprungsMenge() As Decimal    '{get;}
        Get
            Return _ursprungsMenge
        End Get

    End Property

    Public ReadOnly Property UrsprungsME() As String    '{get;}
        Get
            Return _ursprungsME
        End Get
    End Property

    ''' <summary>
    ''' Eingabe der Menge muss immer über die Schnittstellen erfolgen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Legt fest, ob das Zielfeld anstelle der Basis- die EK-Einheit ist</remarks>
    Public Property Mengeart() As Short Implements IPalettePosition.Mengeart    ' {get;set;}
        Get
            Return _mengeart
        End Get
        Set(ByVal Value As Short)
            Dim bToEK As Boolean = False    ' Hochrechnung der Menge in Basismengeneinheit

            ' The base quantity is kept. RefreshMengen2 rebuilds _menge from it in the new unit,
            ' so the same stock is shown in another unit. A kind that matches no case, such as -1,
            ' leaves _mengeneinheit as it was. On a position with sub positions, RefreshMengen2
            ' only recurses into them, so this position's own _menge is not rebuilt.
            _mengeart = Value
            ' auch die ME synchronisieren
            If bToEK Then
                _mengeneinheit = _mengeEKEinheit    ' setzt die ME auf "STK"
            Else
                Select Case CType(_mengeart, ArtikelMengenart)
                    Case ArtikelMengenart.StammME
                        _mengeneinheit = _mengeBasisEinheit
                    Case ArtikelMengenart.VKmengenart
                        _mengeneinheit = _mengeVKEinheit
                    Case ArtikelMengenart.VPmengenart
                        _mengeneinheit = _mengeVPEinheit
                    Case ArtikelMengenart.LMEmengenart
                        _mengeneinheit = _mengeLagerEinheit
                End Select
            End If
            RefreshMengen2(bToEK)

        End Set
    End Property

    Public ReadOnly Property MengeartHandelseinheit() As Short
        Get
            ' Written by SetMengeartHandelseinheit and SetMengeStammInfo. The value -1 stands for
            ' a free trade unit whose base factor is taken from MengeHandelseinheitUmrechnung.
            Return _mengeartHandelseinheit
        End Get

    End Property

    Public ReadOnly Property MengeartVerbrauchereinheit() As Short
        Get
            ' Written by both SetMengeartVerbrauchereinheit overloads, SetMengeVerbrauchereinheit
            ' and SetMengeStammInfo. It selects the decimals in MengeVerbrauchereinheitNks and the
            ' factor in RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit.
            Return _mengeartVerbrauchereinheit
        End Get

    End Property

    Public ReadOnly Property Menge() As Decimal Implements IPalettePosition.Menge
        Get
            ' Quantity in the unit named by Mengeart. Recalc rewrites it from _mengeBasis on every
            ' run, so when both are set the base is the value that wins.
            Return _menge
        End Get
    End Property

    Public ReadOnly Property MengeBasis() As Decimal Implements IPalettePosition.Mengebasis
        Get
            Return _mengeBasis
        End Get
    End Property

    Public ReadOnly Property MengeBasisEinheit() As String Implements IPalettePosition.Mengebasiseinheit
        Get
            Return _mengeBasisEinheit
        End Get
    End Property

    Public ReadOnly Property MengeBasisNKS() As Short
        Get
            Return _mengeBasisNKS
        End Get
    End Property

    Public ReadOnly Property MengeVKUmrechnung() As Decimal

        Get
            ' A stored 0 is replaced by 1 and written back, so an unset factor behaves as 1:1 and
            ' divisors built from it are not zero. Code that reads the field _mengeVKUmrechnung
            ' directly, as Recalc does, sees the 1 only after this getter has run once. The EK,
            ' Lager and VP factor getters below follow the same rule.
            If _mengeVKUmrechnung = Decimal.Zero Then
                _mengeVKUmrechnung = Decimal.One
            End If
            Return _mengeVKUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeVKEinheit() As String

        Get
            Return _mengeVKEinheit
        End Get

    End Property

    Public ReadOnly Property MengeVKNKS() As Short
        Get
            Return _mengeVKNKS
        End Get
    End Property

    Public ReadOnly Property MengeEKUmrechnung() As Decimal
        Get
            ' The EK factor gets the same 0-to-1 replacement. RefreshMengen reads this getter
            ' before passing the field on, so a stored 0 has become 1 by then.
            If _mengeEKUmrechnung = Decimal.Zero Then
                _mengeEKUmrechnung = Decimal.One
            End If
            Return _mengeEKUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeEKEinheit() As String
        Get
            Return _mengeEKEinheit
        End Get
    End Property

    Public ReadOnly Property MengeEKNKS() As Short
        Get
            Return _mengeEKNKS
        End Get
    End Property

    Public ReadOnly Property MengeLagerUmrechnung() As Decimal

        Get
            If _mengeLagerUmrechnung = Decimal.Zero Then
                _mengeLagerUmrechnung = Decimal.One
            End If
            Return _mengeLagerUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeLagerEinheit() As String
        Get
            Return _mengeLagerEinheit
        End Get
    End Property

    Public ReadOnly Property MengeLagerNks() As Short
        Get
            Return _mengeLagerNKS
        End Get
    End Property

    Public ReadOnly Property MengeVPUmrechnung() As Decimal

        Get
            If _mengeVPUmrechnung = Decimal.Zero Then
                _mengeVPUmrechnung = Decimal.One
            End If

            Return _mengeVPUmrechnung
        End Get

    End Property

    Public ReadOnly Property MengeVPEinheit() As String
        Get
            Return _mengeVPEinheit
        End Get
    End Property

    Public ReadOnly Property MengeVPNKS() As Short
        Get
            Return _mengeVPNKS
        End Get
    End Property

    ''' <summary>
    ''' Menge nur editierbar über die Handelseinheiten
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MengeHandelseinheiten() As Decimal Implements IPalettePosition.MengeHandelseinheiten
        Get
            ' Recomputed by Recalc as the base converted with MengeHandelseinheitUmrechnung.
            ' Validate requires it to be zero exactly when the base is zero. RecalcPackschema
            ' spreads this count over layers.
            Return _mengeHandelseinheiten

        End Get
    End Property

    Public ReadOnly Property MengeHandelseinheitUmrechnung() As Decimal
        Get
            Return _mengeHandelseinheitUmrechnung
        End Get
    End Property

    Public ReadOnly Property MengeHandelseinheitNks() As Short
        Get
            ' The decimal places follow the trade unit's kind. The value -1, or any kind outside
            ' the listed cases, falls back to 4.
            Dim rval As Short = 4    ' Default Anzahl Nachkommastellen

            Select Case CType(_mengeartHandelseinheit, ArtikelMengenart)
                Case ArtikelMengenart.StammME
                    rval = _mengeBasisNKS
                Case ArtikelMengenart.VKmengenart
                    rval = _mengeVKNKS
                Case ArtikelMengenart.VPmengenart
                    rval = _mengeVPNKS
                Case ArtikelMengenart.LMEmengenart
                    rval = _mengeLagerNKS
            End Select

            Return rval
        End Get
    End Property

    Public ReadOnly Property MengeVerbrauchereinheitenJeHandelseinheit() As Decimal
        Get
            ' Number of consumer units in one trade unit.
            ' RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit computes it, and Recalc
            ' multiplies the trade units by it to get MengeVerbrauchereinheiten.
            Return _mengeVerbrauchereinheitenJeHandelseinheit
        End Get
    End Property

    ''' <summary>
    ''' Menge in der Verbrauchereinheit. 
    ''' nur editierbar über die Verbrauchereinheiten-Methoden
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MengeVerbrauchereinheiten() As Decimal
        Get
            ' Derived by Recalc from MengeHandelseinheiten and the per trade unit count, not from
            ' the base directly. It is 0 while that count is 0.
            Return _mengeVerbrauchereinheiten

        End Get
    End Property

    Public ReadOnly Property MengeVerbrauchereinheitUmrechnung() As Double
        Get
            ' Base units per consumer unit, held as Double. Recalc sets it to base divided by
            ' consumer units, or to 0 when there are none.
            Return _mengeVerbrauchereinheitUmrechnung
        End Get

    End Property

    Public ReadOnly Property MengeVerbrauchereinheitNks() As Short
        Get
            Dim rval As Short = 4    ' Default Anzahl Nachkommastellen

            ' Uses the same decimal choice as MengeHandelseinheitNks. The empty -1 case keeps the
            ' default of 4.
            Select Case _mengeartVerbrauchereinheit
                Case ArtikelMengenart.StammME
                    rval = _mengeBasisNKS
                Case ArtikelMengenart.VKmengenart
                    rval = _mengeVKNKS
                Case ArtikelMengenart.VPmengenart
                    rval = _mengeVPNKS
                Case ArtikelMengenart.LMEmengenart
                    rval = _mengeLagerNKS
                Case -1
            End Select

            Return rval
        End Get

    End Property

#End Region

    Public ReadOnly Property Nettogewicht() As Decimal
        Get
            ' With sub positions, the cached _nettogewicht is replaced by the recursive sum of the
            ' children's weights, so reading the property also rewrites the field. A leaf returns
            ' whatever RecalcGewicht last stored.
            If SubPositionen.Count > 0 Then
                _nettogewicht = 0
                For Each pos As PalettePosition In SubPositionen
                    _nettogewicht += pos.Nettogewicht
                Next

            End If
            Return _nettogewicht
        End Get
    End Property

    Public ReadOnly Property Bruttogewicht() As Decimal Implements IPalettePosition.Bruttogewicht
        Get
            ' Gross weight follows the same rule as Nettogewicht: a parent sums its children on
            ' every read, and a leaf returns the cached value.
            If SubPositionen.Count > 0 Then
                _bruttogewicht = 0
                For Each pos As PalettePosition In SubPositionen
                    _bruttogewicht += pos.Bruttogewicht
                Next
            End If
            Return _bruttogewicht
        End Get
    End Property

    Public ReadOnly Property Taragewicht() As Decimal
        Get
            ' Tare is gross minus net from the two properties, so a parent takes both sums. For
            ' example, 12.5 gross and 10 net give 2.5.
            Return Bruttogewicht - Nettogewicht
        End Get
    End Property


    Public Property UserProperties() As UserDefinedFieldCollection Implements IPalettePosition.UserProperties    ' {get;set;}
        Get
            If _userProperties Is Nothing Then
                ' Loaded on first read from the Mandant's user field definitions for
                ' "abaPalettePos". It needs _man, and the setter can replace the whole collection
                ' from inside the assembly.
                _userProperties = _man.UserDefinedFieldManager.GetUserDefinedFields("abaPalettePos")
            End If
            Return _userProperties
        End Get
        Friend Set(ByVal Value As UserDefinedFieldCollection)
            _userProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Setzt User-def. Prop. wenn nicht vorhanden
    ''' </summary>
    ''' <param name="name"></param>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property UserDefinedProperty(ByVal name As String) As Object Implements IPalettePosition.UserDefinedProperty
        Get
            Dim rval As Object
            Dim fld As UserDefinedField = Nothing

            ' An unknown name yields DBNull.Value rather than Nothing. The setter skips unknown
            ' names without an error, so only fields already defined in UserProperties can be
            ' written.
            rval = DBNull.Value
            If UserProperties.Contains(name) Then fld = UserProperties.Item(name)
            If fld IsNot Nothing Then rval = fld.Value
            Return rval
        End Get
        Set(ByVal Value As Object)

            If UserProperties.Contains(name) Then UserProperties.Item(name).Value = Value
        End Set
    End Property


    Public ReadOnly Property SubPositionen() As PalettePositionenCollection
        Get
            If _palettenPosSub Is Nothing Then
                ' The collection is created with this position as its owner. AddSubPosition does
                ' not put new children into it, so callers must add them here themselves.
                _palettenPosSub = New PalettePositionenCollection(Me)
            End If
            Return _palettenPosSub
        End Get

    End Property

    Public ReadOnly Property Chargen() As ChargenCollection
        Get
            If _chargen Is Nothing Then
                ' The batch list starts empty on first read. Validate sums its entries against the
                ' base, and the transfer methods merge into it, subtract from it or reset it.
                _chargen = New ChargenCollection()
            End If
            Return _chargen
        End Get
    End Property

    Public Property Seriennummern() As SeriennummernEintragCollection Implements IPalettePosition.Seriennummern    ' {get;set;}
        Get
            If _serienNummer Is Nothing Then _serienNummer = New SeriennummernEintragCollection
            Return _serienNummer
        End Get
        Set(ByVal Value As SeriennummernEintragCollection)
            _serienNummer = Value
        End Set
    End Property

    Public Property Artikelnummer() As String Implements IPalettePosition.Artikelnummer    ' {get;set;}
        Get
            ' The article number is required by Validate. It is compared in Equals and used as a
            ' key field of every reference built by ToPalPosReferenceCollection.
            Return _artikelnummer
        End Get
        Friend Set(ByVal value As String)
            _artikelnummer = value
        End Set
    End Property

    Public Property AuspraegungID() As Integer Implements IPalettePosition.AuspraegungID    ' {get;set;}
        Get
            Return _auspraegungID
        End Get
        Friend Set(ByVal value As Integer)
            _auspraegungID = value
        End Set
    End Property

    Public ReadOnly Property Mengeneinheit() As String Implements IPalettePosition.Mengeneinheit
        Get
            Return _mengeneinheit
        End Get

    End Property

    Public ReadOnly Property MEHandelseinheit() As String
        Get
            Return _mehAndelseinheit
        End Get
    End Property

    Public ReadOnly Property MEVerbrauchereinheit() As String
        Get
            Return _mevErbrauchereinheit
        End Get
    End Property

    Public Property ZielFaBelID() As Integer    ' {get;set;}
        Get
            Return _zielFaBelID
        End Get
        Set(ByVal Value As Integer)
            _zielFaBelID = Value
        End Set
    End Property

    Public Property ZielFaBelPosID() As Integer    ' {get;set;}
        Get
            Return _zielFaBelPosID
        End Get
        Set(ByVal Value As Integer)
            _zielFaBelPosID = Value
        End Set
    End Property

#End Region


    ' VALIDATION
#Region "Validate Palettenposition"


    ''' <summary>
    ''' Eine Validierung des Inhaltes sowie der Schnittmengen
    ''' Fehler werden in #Errors protokolliert
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Validate(Optional beleg As Beleg = Nothing, Optional belegPosition As BelegPosition = Nothing) As Boolean
        ' The checks run in a fixed order, and several of them return at once. An EAN failure with
        ' errors, a missing Artikelnummer, a batch sum mismatch or a serial count mismatch each
        ' stop further checks. Quantity errors only clear the flag, so they are reported together.
        ' All messages go to Errors, which children made by AddSubPosition share.
        Dim bCanOK As Boolean = True    ' Flag der Klasse, nicht der Funktion!
        Try
            Dim chargenMenge As Decimal

            'Basisinfos checken. Wichtig ist die Versandeinheit
            If Info.IsNullOrEmpty(Versandeinheit) Then
                bCanOK = False
                Errors.AppendError(5011, String.Format(My.Resources.ErrorValueInValid, "Versandeinheit"))
            Else


                ' These checks run only when a Versandeinheit is present, from the field or
                ' the palette. A missing one is reported above and skips the EAN check.
                If Info.IsNullOrEmpty(Versandeinheit) Then
                    bCanOK = False
                    Errors.AppendError(5011, String.Format(My.Resources.ErrorValueInValid, "Versandeinheit"))
                End If
                If Info.IsNullOrEmpty(Belegjahr) Then
                    bCanOK = False
                    Errors.AppendError(5011, String.Format(My.Resources.ErrorValueInValid, "Belegjahr"))
                End If
                Dim appState As New ApplicationStateInfo()
                ' Barcodeprüfung
                If Not BasicFunctions.EANPruefzifferCheck(Versandeinheit, appState) Then
                    appState.CopyTo(Errors)
                    If appState.NumberOfErrors > 0 Then
                        bCanOK = False
                        Return bCanOK
                    End If
                End If
            End If

            If Info.IsNullOrEmpty(Artikelnummer) Then
                bCanOK = False
                Errors.AppendError(5029, My.Resources.ErrorArtikelnummerNotValid)
                Return bCanOK
            End If

            ' Mengencheck
            If (_mengeBasis = 0 And _mengeHandelseinheiten <> 0) Or (_mengeBasis <> 0 And _mengeHandelseinheiten = 0) Then
                bCanOK = False
                Errors.AppendError(5011, String.Format(My.Resources.ErrorValueInValid, "Menge Handelseinheiten"))
            End If

            ' Consumer units or a net weight without a base quantity are reported, while the
            ' reverse combination is not checked here. The net weight is read from the field, so
            ' for a parent it is the sum cached by the last Nettogewicht read.
            If _mengeBasis = 0 And _mengeVerbrauchereinheiten <> 0 Then
                bCanOK = False
                Errors.AppendError(5011, String.Format(My.Resources.ErrorValueInValid, "Menge Verbrauchereinheiten"))
            End If

            If _mengeBasis = 0 And _nettogewicht <> 0 Then
                bCanOK = False
                Errors.AppendError(5011, String.Format(My.Resources.ErrorValueInValid, "Nettogewicht"))
            End If

            ' Validation rewrites StuecklistenTyp from the shape of the tree, so code running
            ' after Validate sees 0 for a leaf and 1 for a parent.
            If SubPositionen.Count = 0 Then    ' Handelseinheit
                _stuecklistenTyp = 0
            Else
                _stuecklistenTyp = 1    ' Sub-Positionen
            End If

            'hier unterscheiden
            If Me.SubPositionen.Count > 0 Then
                ' Children are validated without document arguments. And, not AndAlso, makes every
                ' child run even after one has failed, so all their messages are collected.
                For Each palPos As PalettePosition In Me.SubPositionen
                    bCanOK = bCanOK And palPos.Validate()
                Next

            End If

            ' The batch and serial checks run only when every earlier check, including all
            ' children, passed.
            If Not bCanOK Then Return bCanOK
            ' Charge
            If Me._chargenpflicht Then
                ' With batches required, their quantities must add up exactly to the base. For
                ' example, a base of 10 with batches of 4 and 5 is reported with 5031.
                chargenMenge = Decimal.Zero
                For Each chrg As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag In Me.Chargen

                    chargenMenge += chrg.Menge
                Next
                If _mengeBasis <> chargenMenge Then

                    bCanOK = False
                    Errors.AppendError(5031, Constants.LoadResString(1031))    ' "Nicht alle Mengen sind mit Chargen belegt!")
                    Return bCanOK
                End If
            End If

            'Seriennummer
            If Me._seriennummernpflicht Then
                ' With serial numbers required, the entry count must equal the base quantity. A
                ' base of 3 needs exactly 3 entries, and a fractional base can never match a
                ' count.
                If Me.Seriennummern.Count <> _mengeBasis Then
                    bCanOK = False
                    Errors.AppendError(5033, Constants.LoadResString(1033))
                    Return bCanOK
                End If
            End If

            Return bCanOK
        Catch ex As Exception
            ' An exception is logged into Errors, and the function then returns the flag value
            ' reached so far.
            LogError(ex, Errors)
        End Try
        Return bCanOK
    End Function

#End Region

    ' PACKSCHEMA
#Region "Packschema"

    ''' <summary>
    ''' Neuberechnung des in der Position enthaltenen Packschemas
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RecalcPackschema()
        ' Derives the missing side of the packing scheme from MengeHandelseinheiten. If units per
        ' layer are given, the layer count is rounded up. If only layers are given, the units per
        ' layer are raised until x * y covers the quantity. If neither is given, both stay 0
        ' unless there is a quantity, in which case both become 1.
        Dim x As Integer = AnzahlIEKartonProLage    'Anzahl Innenverpackungen pro Lage
        Dim y As Integer = AnzahlLagen    'Anzahl Lagen
        Try
            ' Negative entries count as not given.
            If x < 0 Then x = 0
            If y < 0 Then y = 0

            If x <> 0 Then    'Anzahl IEs JE Lage gegeben
                ' Example: 10 units with 4 per layer give Truncate(2.5) = 2 layers. The remainder
                ' of 2 adds one layer, so there are 3.
                y = ConversionHelper.ToInt32(Math.Truncate(MengeHandelseinheiten / x))

                ' Mod works on the Decimal quantity, so a fractional remainder also adds a layer.
                ' For example, 8.5 units at 4 per layer leave 0.5 and give 3 layers.
                If MengeHandelseinheiten Mod x > 0 Then
                    y += 1
                End If
            ElseIf y <> 0 Then    'Anzahl Lagen gegeben
                ' Example: 10 units on 3 layers start at Truncate(3.33) = 3 per layer. Since 3 * 3
                ' = 9 is less than 10, the loop raises it to 4.
                x = ConversionHelper.ToInt32(Math.Truncate(MengeHandelseinheiten / y))
                While (x * y < MengeHandelseinheiten)
                    If Not (y > 0) Then Exit While
                    x += 1
                End While
            End If
            If MengeHandelseinheiten > 0 And x <= 0 Then x = 1
            If MengeHandelseinheiten > 0 And y <= 0 Then y = 1
            If AnzahlIEKartonProLage <> x Then
                AnzahlIEKartonProLage = x
            End If
            ' The layer field is written directly rather than through AnzahlLagen. The palette
            ' recalculates its layer separators only when the count actually changed.
            If y <> _anzahlLagen Then
                _anzahlLagen = y
                If ParentPalette IsNot Nothing Then ParentPalette.RecalcLagentrenner()
            End If
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub


#End Region
    ' MENGEN
#Region "Mengen"


#Region "Handelseinheit setzen"

    ''' <summary>
    ''' Diese Methode dient zum Setzen der Handelseinheit und berechnet die Mengen und Gewichte
    ''' je nach gewählter Einheit neu.
    ''' </summary>
    ''' <param name="nMengeart">Art der Handelseinheit als Konstante formattiert. Stammeinheit, LME, VPME oder VKME</param>
    ''' <remarks></remarks>
    Public Sub SetMengeartHandelseinheit(ByVal nMengeart As Short)
        Try
            ' Expresses the current base in the chosen trade unit and stores that unit's name and
            ' base factor, leaving the base itself unchanged. With -1, only an error is logged and
            ' the method returns, so the previous kind stays. A value outside the listed cases is
            ' stored as the kind, while the previous quantity, unit and factor stay.
            Select Case nMengeart
                Case ArtikelMengenart.StammME
                    _mengeHandelseinheiten = _mengeBasis
                    _mehAndelseinheit = _mengeBasisEinheit
                    _mengeHandelseinheitUmrechnung = Decimal.One
                Case ArtikelMengenart.VKmengenart
                    _mengeHandelseinheiten = Transform(_mengeBasis, MengeVKUmrechnung, False, MengeVKNKS, 0)
                    _mehAndelseinheit = _mengeVKEinheit
                    _mengeHandelseinheitUmrechnung = MengeVKUmrechnung
                Case ArtikelMengenart.VPmengenart
                    _mengeHandelseinheiten = Transform(_mengeBasis,
                                                       MengeVPUmrechnung * MengeVKUmrechnung, False,
                                                       MengeVPNKS, 0)
                    _mehAndelseinheit = _mengeVPEinheit
                    _mengeHandelseinheitUmrechnung = MengeVPUmrechnung * MengeVKUmrechnung
                Case ArtikelMengenart.LMEmengenart
                    _mengeHandelseinheiten = Transform(_mengeBasis, _mengeLagerUmrechnung, False, MengeLagerNks,
                                                       0)
                    _mehAndelseinheit = _mengeLagerEinheit
                    _mengeHandelseinheitUmrechnung = MengeLagerUmrechnung
                Case -1
                    Errors.AppendError(1000, My.Resources.ErrorHandelsEinheitInitFailed)
                    Return
            End Select

            ' Mengenart speichern. Dies dient zur Neuberechnung der Verbrauchereinheit anhand des Umrechnungsfaktors
            _mengeartHandelseinheit = nMengeart

            ' Only the weights are recomputed here. Recalc is not called, so consumer quantities
            ' and the packing scheme keep their old values until the next Recalc.
            RecalcGewicht()
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

#End Region

#Region "Verbrauchereinheit setzen"

    ''' <summary>
    ''' Methode berechnet die Mengen und Gewichte anhand der gesetzten Verbrauchereinheit.
    ''' </summary>
    ''' <param name="menge"></param>
    ''' <param name="mengeart"></param>
    ''' <param name="Mengeneinheit"></param>
    ''' <param name="MengeVerbrauchereinheitenJeHandelseinheit"></param>
    ''' <param name="MengenUmrechnung"></param>
    ''' <remarks></remarks>
    Public Sub SetMengeVerbrauchereinheit(ByVal menge As Decimal, ByVal mengeart As Short,
        Optional ByVal Mengeneinheit As String = "",
        Optional ByVal MengeVerbrauchereinheitenJeHandelseinheit As Decimal = 0D,
        Optional ByVal MengenUmrechnung As Decimal = 0D)
        ' Sets a quantity given in consumer units. For a fixed kind, that unit's base factor turns
        ' menge straight into the base. For -1 the caller supplies the unit, units per trade unit
        ' and a factor, and the base is reached through the trade units instead. RecalcGewicht and
        ' Recalc then rebuild every other figure from the new base.
        Try
            Dim _Umrechnung As Double
            Dim mengeBasisNew As Decimal
            Dim verbrauchereinheitenJeHandelseinheit As Decimal
            Dim meVerbrauchereinheit As String = String.Empty
            Dim mengeErrNotNothing As Boolean = False    'Wenn ein Parameter Nothing ist, kann dieser als nicht initialisiert werden...

            Select Case mengeart
                Case ArtikelMengenart.StammME

                    ' The base stored here does not last: the second Select sets it to 0 and then
                    ' to menge times 1, rounded to the base decimals.
                    _mengeBasis = menge    '*** Lokale Variable ohne Property, da Rekursion, sonst
                    _Umrechnung = 1.0#
                    meVerbrauchereinheit = _mengeBasisEinheit
                Case ArtikelMengenart.VKmengenart
                    _Umrechnung = MengeVKUmrechnung
                    meVerbrauchereinheit = _mengeVKEinheit
                Case ArtikelMengenart.VPmengenart
                    _Umrechnung = MengeVPUmrechnung * MengeVKUmrechnung
                    meVerbrauchereinheit = _mengeVPEinheit
                Case ArtikelMengenart.LMEmengenart
                    _Umrechnung = MengeLagerUmrechnung
                    meVerbrauchereinheit = _mengeLagerEinheit
                Case -1

                    ' If all three optional values keep their defaults, nothing is checked and
                    ' those defaults are used: factor 0, an empty unit and 0 units per trade unit.
                    If String.IsNullOrEmpty(Mengeneinheit) And
                        MengeVerbrauchereinheitenJeHandelseinheit = 0D And MengenUmrechnung = 0D Then
                        ' dann ist alles egal, wurde auf keiner Oberfläche gesetzt
                    Else
                        If (IsNothing(Mengeneinheit) Or IsNothing(MengeVerbrauchereinheitenJeHandelseinheit)) Then
                            ' nicht gecheckt wird MengeFaktor, da dieser auch "0" sein kann
                            mengeErrNotNothing = True
                        End If
                    End If
                    If Not mengeErrNotNothing Then

                        _Umrechnung = ConversionHelper.ToDouble(MengenUmrechnung)
                        meVerbrauchereinheit = ConversionHelper.ToString(Mengeneinheit)
                        verbrauchereinheitenJeHandelseinheit = ConversionHelper.ToDecimal(MengeVerbrauchereinheitenJeHandelseinheit)
                    Else
                        Errors.AppendError(1000,
                                            My.Resources.ErrorVerbrauchereinheitInitFailed)
                        Return
                    End If

            End Select

            Select Case mengeart
                Case ArtikelMengenart.VKmengenart, ArtikelMengenart.VPmengenart, ArtikelMengenart.LMEmengenart,
                    ArtikelMengenart.StammME
                    ' Die OL-Referenz Mengenberechnung sieht keine Variable Mengeneinheit-Berechnung vor.
                    ' Lediglich hier man so tun, als wär's so. Der User ist selbst dafür verantwortlich,
                    ' den richtigen Umrechnungsfaktor einzugeben
                    _mengeVerbrauchereinheitUmrechnung = _Umrechnung    'umrechnungsfaktor
                    _mevErbrauchereinheit = meVerbrauchereinheit    'Einheit
                    _mengeartVerbrauchereinheit = mengeart    'Mengenart
                    _mengeBasis = 0

                    ' A factor of 0 leaves the base at 0. For example, 5 consumer units with
                    ' factor 2.5 and 2 base decimals give a base of 12.5.
                    If Not _Umrechnung = 0 Then
                        mengeBasisNew = Mathematic.Round(menge * _Umrechnung, _mengeBasisNKS)
                        _mengeBasis = mengeBasisNew
                    End If
                    ' The per trade unit count is derived from the two kinds' factors. The entered
                    ' menge is not kept as MengeVerbrauchereinheiten, because Recalc rebuilds that
                    ' from the trade units.
                    RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit()
                Case -1
                    ' Übersetzungsroutine in die Rechenwelt
                    Dim mengeHandelseinheitenNew As Decimal = 0D
                    ' The count per trade unit is stored in the field, which Recalc below
                    ' reads.
                    _mengeVerbrauchereinheitenJeHandelseinheit = verbrauchereinheitenJeHandelseinheit
                    ' The entered consumer units are converted into trade units with the caller's
                    ' per trade unit count, using the same flag as the base-to-unit conversions. A
                    ' count of 0 gives 0 trade units and therefore a base of 0.
                    If verbrauchereinheitenJeHandelseinheit <> 0 Then
                        mengeHandelseinheitenNew = Transform(menge, verbrauchereinheitenJeHandelseinheit, False,
                                                                    MengeHandelseinheitNks, 0)
                    End If
                    _mengeHandelseinheiten = mengeHandelseinheitenNew

                    _menge = 0
                    _mengeBasis = 0
                    ' The trade unit quantity is then turned into a base with the factor of the
                    ' trade unit's kind. For a free trade unit, that is its stored
                    ' MengeHandelseinheitUmrechnung.
                    Select Case _mengeartHandelseinheit
                        Case ArtikelMengenart.StammME
                            mengeBasisNew = Mathematic.Round(mengeHandelseinheitenNew, _mengeBasisNKS)
                        Case ArtikelMengenart.VKmengenart
                            mengeBasisNew = Transform(mengeHandelseinheitenNew, _mengeVKUmrechnung, True, _mengeBasisNKS, 0)
                        Case ArtikelMengenart.VPmengenart
                            mengeBasisNew = Transform(mengeHandelseinheitenNew, _mengeVPUmrechnung * _mengeVKUmrechnung, True, _mengeBasisNKS, 0)
                        Case ArtikelMengenart.LMEmengenart
                            mengeBasisNew = Transform(mengeHandelseinheitenNew, _mengeLagerUmrechnung, True, _mengeBasisNKS, 0)
                        Case -1
                            mengeBasisNew = Transform(mengeHandelseinheitenNew, MengeHandelseinheitUmrechnung,
                                                         True, _mengeBasisNKS, 0)
                    End Select

                    _mengeBasis = mengeBasisNew
                    ' Berechnungsrestriktionen
                    If Not menge = 0 Then _Umrechnung = CDbl(mengeBasisNew) / CDbl(menge)
                    _mengeVerbrauchereinheitUmrechnung = _Umrechnung    'umrechnungsfaktor
                    _mevErbrauchereinheit = meVerbrauchereinheit    'Einheit
                    _mengeartVerbrauchereinheit = mengeart    'Mengenart
            End Select

            ' Weights are computed first from the new base. Recalc then rebuilds _menge and the
            ' trade and consumer quantities on a leaf, and replaces the consumer factor stored
            ' above with base divided by the recomputed consumer quantity, or 0 when no per trade
            ' unit count exists.
            RecalcGewicht()
            Recalc()
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub


    ''' <summary>
    ''' Formelbasierte Berechnung d. VE. Wird verwendet aus RVBPalettenfenster.Nachverfolgung
    ''' </summary>
    ''' <param name="mengeart"></param>
    ''' <param name="Mengeneinheit"></param>
    ''' <param name="MengeVerbrauchereinheitenJeHandelseinheit"></param>
    ''' <param name="MengenUmrechnung"></param>
    ''' <remarks></remarks>
    Public Sub SetMengeartVerbrauchereinheit(ByVal mengeart As Short,
        Optional ByVal Mengeneinheit As String = "",
        Optional ByVal MengeVerbrauchereinheitenJeHandelseinheit As Decimal = 0D,
        Optional ByVal MengenUmrechnung As Decimal = 0D)
        ' Converts the Decimal factor to Double and calls the Double overload. Overload resolution
        ' picks that one because the fourth argument is a Double.
        SetMengeartVerbrauchereinheit(mengeart, Mengeneinheit, MengeVerbrauchereinheitenJeHandelseinheit,
                                       CDbl(MengenUmrechnung))
    End Sub

    Public Sub SetMengeartVerbrauchereinheit(ByVal mengeart As Short, Optional ByVal mengeneinheit As String = "",
        Optional ByVal mengeVerbrauchereinheitenJeHandelseinheit As Decimal = 0D,
        Optional ByVal mengenUmrechnung As Double = 0)
        ' Changes only the kind of consumer unit while keeping the base. For a fixed kind, the
        ' current base is expressed in that unit and the per trade unit count is derived from the
        ' unit factors. For -1, the caller's unit and per trade unit count are stored and the
        ' consumer factor is cleared. Recalc then derives the consumer quantity from the trade
        ' units.
        Try
            Dim _Umrechnung As Double
            Dim meVerbrauchereinheit As String = String.Empty
            Dim verbrauchereinheitenJeHandelseinheit As Decimal
            Dim mengeErrNotNothing As Boolean = False    'Wenn ein Parameter Nothing ist, kann dieser als nicht initialisiert werden...

            Select Case mengeart
                Case ArtikelMengenart.StammME

                    ' On a leaf these direct conversions of the base are replaced at the end by
                    ' Recalc, which computes the consumer quantity from trade units times the per
                    ' trade unit count.
                    _mengeVerbrauchereinheiten = _mengeBasis
                    _Umrechnung = 1.0#
                    meVerbrauchereinheit = _mengeBasisEinheit
                Case ArtikelMengenart.VKmengenart
                    _mengeVerbrauchereinheiten = Transform(_mengeBasis, MengeVKUmrechnung, False, MengeVKNKS,
                                                    0)
                    _Umrechnung = MengeVKUmrechnung
                    meVerbrauchereinheit = _mengeVKEinheit
                Case ArtikelMengenart.VPmengenart
                    _mengeVerbrauchereinheiten = Transform(_mengeBasis, MengeVPUmrechnung * MengeVKUmrechnung,
                                                    False,
                                                    MengeVPNKS, 0)
                    _Umrechnung = MengeVPUmrechnung * MengeVKUmrechnung
                    meVerbrauchereinheit = _mengeVPEinheit
                Case ArtikelMengenart.LMEmengenart
                    _mengeVerbrauchereinheiten = Transform(_mengeBasis, MengeLagerUmrechnung, False, MengeLagerNks,
                                                    0)
                    _Umrechnung = MengeLagerUmrechnung
                    meVerbrauchereinheit = _mengeLagerEinheit
                Case -1

                    ' If unit, count and factor are all empty, the case is skipped without an
                    ' error and the default values are stored below.
                    If Info.IsNullOrEmpty(mengeneinheit) And
                        Info.IsNullOrEmpty(mengeVerbrauchereinheitenJeHandelseinheit) And
                        Info.IsNullOrEmpty(mengenUmrechnung) Then
                        ' dann ist alles egal, wurde auf keiner Oberfläche gesetzt
                    Else
                        If (IsNothing(mengeneinheit) Or IsNothing(mengeVerbrauchereinheitenJeHandelseinheit)) Then
                            ' nicht gecheckt wird MengeFaktor, da dieser auch "0" sein kann
                            mengeErrNotNothing = True
                        End If
                    End If
                    If Not mengeErrNotNothing Then

                        _Umrechnung = ConversionHelper.ToDouble(mengenUmrechnung)
                        meVerbrauchereinheit = ConversionHelper.ToString(mengeneinheit)
                        verbrauchereinheitenJeHandelseinheit = ConversionHelper.ToDecimal(
                                 mengeVerbrauchereinheitenJeHandelseinheit)
                    Else
                        Errors.AppendError(1000,
                                            My.Resources.ErrorVerbrauchereinheitInitFailed)
                        Return
                    End If

            End Select

            Select Case mengeart
                Case ArtikelMengenart.VKmengenart, ArtikelMengenart.VPmengenart,
                ArtikelMengenart.LMEmengenart, ArtikelMengenart.StammME
                    ' ausweislich der Kontrolle über VB-Rechner Ergebnis glatt OK, exakt!
                    ' Die OL-Referenz Mengenberechnung sieht keine Variable Verbrauchereinheit-Berechnung vor.


                    _mengeartVerbrauchereinheit = mengeart    ' Mengenart
                    _mevErbrauchereinheit = meVerbrauchereinheit    ' Einheit
                    ' The caller's per trade unit value is stored first.
                    ' RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit then replaces it
                    ' with the ratio of the trade and consumer factors.
                    verbrauchereinheitenJeHandelseinheit = ConversionHelper.ToDecimal(
                             mengeVerbrauchereinheitenJeHandelseinheit)
                    _mengeVerbrauchereinheitenJeHandelseinheit = verbrauchereinheitenJeHandelseinheit
                    _mengeVerbrauchereinheitUmrechnung = _Umrechnung    ' umrechnungsfaktor
                    RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit()
                Case -1

                    _mengeartVerbrauchereinheit = mengeart

                    ' Einheit
                    _mevErbrauchereinheit = meVerbrauchereinheit

                    ' Umrechnungsfaktor
                    verbrauchereinheitenJeHandelseinheit = ConversionHelper.ToDecimal(
                                 mengeVerbrauchereinheitenJeHandelseinheit)

                    ' UmrechnungsfaktorHE
                    _mengeVerbrauchereinheitenJeHandelseinheit = verbrauchereinheitenJeHandelseinheit
                    ' With -1 the consumer factor starts at 0. Recalc sets it to base divided by
                    ' consumer quantity once a per trade unit count and trade units exist.
                    _mengeVerbrauchereinheitUmrechnung = 0
            End Select

            ' Recalc runs before RecalcGewicht here, the reverse of SetMengeVerbrauchereinheit.
            ' Both orders end with fresh weights, because Recalc calls RecalcGewicht on a leaf
            ' anyway.
            Recalc()
            RecalcGewicht()

        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

#End Region

    Public Sub RefreshMengen(Optional ByVal ek As Boolean = False)

        ' This is the opposite direction to RefreshMengen2: _menge is kept and _mengeBasis is
        ' recomputed from it with the factor of Mengeart, then Recalc runs. A parent only recurses
        ' into its children.
        If SubPositionen.Count > 0 Then
            ' Rekursiv
            For Each palPos As PalettePosition In SubPositionen
                palPos.RefreshMengen(ek)
            Next
        Else
            Dim nks As Short = MengeBasisNKS
            Dim umrechnung As Decimal
            ' With ek and a non-zero Mengeart, the EK factor is used instead of the Mengeart
            ' factor. Reading MengeEKUmrechnung first turns a stored 0 into 1 before the field is
            ' passed on.
            If ek And Mengeart <> 0 Then
                umrechnung = MengeEKUmrechnung
                _mengeBasis = Transform(_menge, _mengeEKUmrechnung, True, nks, 0)
            Else
                ' A Mengeart outside these cases leaves the base untouched, so Recalc then derives
                ' _menge from the existing base.
                Select Case Mengeart
                    Case ArtikelMengenart.StammME
                        _mengeBasis = Menge
                    Case ArtikelMengenart.VKmengenart
                        umrechnung = MengeVKUmrechnung
                        _mengeBasis = Transform(Menge, umrechnung, True, nks, 0)
                    Case ArtikelMengenart.VPmengenart
                        umrechnung = MengeVKUmrechnung * MengeVPUmrechnung
                        _mengeBasis = Transform(Menge, umrechnung, True, nks, 0)
                    Case ArtikelMengenart.LMEmengenart
                        umrechnung = MengeLagerUmrechnung
                        _mengeBasis = Transform(Menge, umrechnung, True, nks, 0)
                End Select
            End If

            Recalc()


        End If
    End Sub

    ''' <summary>
    ''' Die Menge wird in _mengeBasis gehalten und ist damit immer gleich
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RefreshMengen2(Optional ByVal ek As Boolean = False)

        If SubPositionen.Count > 0 Then
            ' Rekursiv
            For Each palPos As PalettePosition In SubPositionen
                palPos.RefreshMengen2(ek)
            Next
        Else

            ' With ek and a non-zero Mengeart, _menge is expressed in EK units while
            ' _mengeneinheit stays unchanged. Otherwise the Mengeart unit is used, and -1 or an
            ' unknown kind leaves _menge as it was.
            If ek And Mengeart <> 0 Then

                _menge = Transform(MengeBasis, MengeEKUmrechnung, False, MengeEKNKS, 0)
            Else
                Select Case Mengeart
                    Case ArtikelMengenart.StammME
                        _menge = MengeBasis
                    Case ArtikelMengenart.VKmengenart
                        _menge = Transform(MengeBasis, MengeVKUmrechnung, False, MengeVKNKS,
                                            0)
                    Case ArtikelMengenart.VPmengenart
                        _menge = Transform(MengeBasis, MengeVKUmrechnung * MengeVPUmrechnung, False, MengeVPNKS,
                                            0)
                    Case ArtikelMengenart.LMEmengenart
                        _menge = Transform(MengeBasis, MengeLagerUmrechnung, False, MengeLagerNks,
                                            0)
                End Select
            End If

            Recalc()


        End If
    End Sub

    ''' <summary>
    ''' Neuberechnung aller Mengeneinheiten
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Recalc()
        ' Brings every quantity of a leaf in line with _mengeBasis. First it fills whichever of
        ' _menge and _mengeBasis is zero from the other. It then rewrites _menge from the base in
        ' the Mengeart unit, trade units from the base, and consumer units from the trade units.
        ' Finally it recomputes weights and the packing scheme. A parent only recurses into its
        ' children.
        Try
            Dim bas As Decimal = _mengeBasis
            ' Reading Nettogewicht and Bruttogewicht refreshes the summed weight fields of a
            ' parent before the children are recalculated.
            Dim net As Decimal = Nettogewicht
            Dim brut As Decimal = Bruttogewicht

            Dim nMengenart As Short

            Dim mengeNKS As Short

            If SubPositionen.Count > 0 Then
                For Each pos As PalettePosition In SubPositionen
                    pos.Recalc()
                Next
            Else
                nMengenart = Mengeart
                If _menge = 0 And _mengeBasis <> 0 Then ' Kann vorkommen, wenn Handelseinheiten neu berechnet wurden
                    If nMengenart = 0 Then
                        _menge = _mengeBasis
                    ElseIf nMengenart = 3 Then

                        _menge = Transform(_mengeBasis, _mengeLagerUmrechnung, False, _mengeLagerNKS,
                                            0)
                    ElseIf nMengenart = 1 Then

                        _menge = Transform(_mengeBasis, _mengeVKUmrechnung, False, _mengeVKNKS,
                                            0)
                    ElseIf nMengenart = 2 Then
                        _menge = Transform(_mengeBasis, _mengeVKUmrechnung * _mengeVPUmrechnung, False, _mengeVPNKS,
                                            0)
                    End If
                ElseIf _mengeBasis = 0 And _menge <> 0 Then
                    ' If only _menge is set, the base is computed from it. If both are set, the
                    ' base wins and _menge is rewritten from it below.
                    If nMengenart = 0 Then
                        _mengeBasis = _menge
                    ElseIf nMengenart = 3 Then
                        _mengeBasis = Transform(_menge, _mengeLagerUmrechnung, True, _mengeBasisNKS,
                                            0)
                    ElseIf nMengenart = 1 Then
                        _mengeBasis = Transform(_menge, _mengeVKUmrechnung, True, _mengeBasisNKS,
                                            0)
                    ElseIf nMengenart = 2 Then
                        _mengeBasis = Transform(_menge, _mengeVKUmrechnung * _mengeVPUmrechnung, True,
                                                _mengeBasisNKS, 0)
                    End If
                End If

                'Synchronisierung Mengeart - _menge
                'Ueberschreiben sicherheitshalber
                nMengenart = Mengeart
                If nMengenart = 0 Then
                    _menge = _mengeBasis
                ElseIf nMengenart = 3 Then
                    _menge = Transform(_mengeBasis, _mengeLagerUmrechnung, False, _mengeLagerNKS,
                                            0)
                ElseIf nMengenart = 1 Then
                    _menge = Transform(_mengeBasis, _mengeVKUmrechnung, False, _mengeVKNKS,
                                            0)
                ElseIf nMengenart = 2 Then
                    _menge = Transform(_mengeBasis, _mengeVKUmrechnung * _mengeVPUmrechnung, False, _mengeVPNKS,
                                            0)
                End If

                'hier Mengen neu errechnen
                _mengeHandelseinheiten = 0
                ' Trade units are derived only when a trade unit factor is stored. With a factor
                ' of 0 they stay 0, and so do the consumer units.
                If Not _mengeHandelseinheitUmrechnung = 0 Then
                    _mengeHandelseinheiten = Transform(_mengeBasis, MengeHandelseinheitUmrechnung, False,
                                                        MengeHandelseinheitNks,
                                                        0)
                End If

                _mengeVerbrauchereinheiten = 0

                _mengeVerbrauchereinheitUmrechnung = 0    ' Double
                mengeNKS = MengeVerbrauchereinheitNks
                ' Consumer units come from the trade units and the per trade unit count, not from
                ' the base, and both are rounded to the consumer decimals.
                If Not _mengeVerbrauchereinheitenJeHandelseinheit = 0 Then

                    _mengeVerbrauchereinheiten = Transform(_mengeHandelseinheiten,
                                                                _mengeVerbrauchereinheitenJeHandelseinheit, True,
                                                                mengeNKS, 0)

                    ' The consumer factor is recomputed as base per consumer unit. For example, a
                    ' base of 24 with 8 consumer units gives 3.0.
                    If Not _mengeVerbrauchereinheiten = 0 Then _mengeVerbrauchereinheitUmrechnung = CDbl(_mengeBasis) /
                                CDbl(_mengeVerbrauchereinheiten)
                End If


                RecalcGewicht()
                RecalcPackschema()
            End If
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub


    ''' <summary>
    ''' Computes how many consumer units make one trade unit by dividing the trade unit's base
    ''' factor by the consumer unit's base factor. For example, a VP trade unit with VK factor 2 and
    ''' VP factor 3 (6 base units) and a VK consumer unit (2) give 3. When the consumer kind is -1,
    ''' the current ratio of consumer to trade quantities is used instead, or 0 without trade units.
    ''' </summary>
    Public Sub RecalcMengenUmrechnungVerbrauchereinheitenJeHandelseinheit()
        Try
            ' beginne bei der herkömmlichen Methode, diese zu überdenken
            Dim umrechnungVonBasisInHEToBasisInVE As Decimal = Decimal.Zero
            Dim umrechnungVonBasisInVEToBasisInVE As Decimal = Decimal.Zero
            'Ergebnisvariable
            Dim umrechnungVon1VEInHEoderBasis As Decimal

            Select Case _mengeartHandelseinheit
                Case ArtikelMengenart.StammME
                    umrechnungVonBasisInHEToBasisInVE = Decimal.One
                Case ArtikelMengenart.VKmengenart
                    umrechnungVonBasisInHEToBasisInVE = _mengeVKUmrechnung
                Case ArtikelMengenart.VPmengenart
                    umrechnungVonBasisInHEToBasisInVE =
                    _mengeVKUmrechnung * _mengeVPUmrechnung
                Case ArtikelMengenart.LMEmengenart
                    umrechnungVonBasisInHEToBasisInVE = _mengeLagerUmrechnung
                Case -1
                    ' With a free trade unit, its stored factor gives the base units per trade
                    ' unit, so a fixed consumer unit yields trade factor / consumer factor.
                    umrechnungVonBasisInHEToBasisInVE = _mengeHandelseinheitUmrechnung
                    If _mengeHandelseinheiten <> Decimal.Zero Then
                        umrechnungVon1VEInHEoderBasis = _mengeVerbrauchereinheiten / _mengeHandelseinheiten
                    End If
            End Select

            Select Case _mengeartVerbrauchereinheit
                Case ArtikelMengenart.StammME
                    umrechnungVonBasisInVEToBasisInVE = Decimal.One
                Case ArtikelMengenart.VKmengenart
                    umrechnungVonBasisInVEToBasisInVE = _mengeVKUmrechnung
                Case ArtikelMengenart.VPmengenart
                    umrechnungVonBasisInVEToBasisInVE = _mengeVKUmrechnung * _mengeVPUmrechnung
                Case ArtikelMengenart.LMEmengenart
                    umrechnungVonBasisInVEToBasisInVE = _mengeLagerUmrechnung
                Case -1
                    If _mengeHandelseinheiten <> Decimal.Zero Then
                        umrechnungVon1VEInHEoderBasis = _mengeVerbrauchereinheiten / _mengeHandelseinheiten
                    End If

            End Select


            If Not _mengeartVerbrauchereinheit = -1 Then
                ' arbeite getrennt mit unterschiedlichen fixen Mengeeinheiten
                umrechnungVon1VEInHEoderBasis = Decimal.Zero
                If umrechnungVonBasisInVEToBasisInVE <> Decimal.Zero Then
                    umrechnungVon1VEInHEoderBasis = umrechnungVonBasisInHEToBasisInVE /
                     umrechnungVonBasisInVEToBasisInVE
                End If
            Else
                umrechnungVon1VEInHEoderBasis = Decimal.Zero
                If _mengeHandelseinheiten <> Decimal.Zero Then
                    umrechnungVon1VEInHEoderBasis = _mengeVerbrauchereinheiten / _mengeHandelseinheiten
                End If

            End If

            ' The result is written even when it is 0, replacing any per trade unit count set
            ' earlier. An exception leaves the previous value in place.
            _mengeVerbrauchereinheitenJeHandelseinheit = umrechnungVon1VEInHEoderBasis
        Catch ex As Exception
            LogError(ex, Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Multiplies the entered quantity by the per unit weight of the Mengeart unit. If that gives 0
    ''' or less, it falls back to the base times the weight of one base unit. For example, a base of
    ''' 20 with no VP or VK weight, an LME weight of 10 and LME factor 5 gives 20 × 2 = 40. With -1,
    ''' the previous weights are kept unless they are not positive.
    ''' </summary>
    Private Sub RecalcGewicht()
        Try
            Select Case Mengeart
                Case ArtikelMengenart.StammME
                    _nettogewicht = _gewichtBasisNetto * _menge
                    _bruttogewicht = _gewichtBasisBrutto * _menge

                Case ArtikelMengenart.VKmengenart
                    _nettogewicht = _gewichtVKNetto * _menge
                    _bruttogewicht = _gewichtVKBrutto * _menge

                Case ArtikelMengenart.VPmengenart
                    _nettogewicht = _gewichtVPNetto * _menge
                    _bruttogewicht = _gewichtVPBrutto * _menge

                Case ArtikelMengenart.LMEmengenart
                    _nettogewicht = _gewichtLMENetto * _menge
                    _bruttogewicht = _gewichtLMEBrutto * _menge

                Case -1
                    ' nichts erforderlich

            End Select

            If Not _nettogewicht > 0 Then _nettogewicht = _mengeBasis * EinzelGewichtBasisNetto
            If Not _bruttogewicht > 0 Then _bruttogewicht = _mengeBasis * EinzelGewichtBasisBrutto

            ' The palette is told after every weight change, so its totals follow each quantity
            ' update of its positions.
            If ParentPalette IsNot Nothing Then
                ParentPalette.RecalcPhysikalischeGroessen()
            End If

        Catch ex As Exception
            LogError(ex, Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the eight weights and recalculates at once. In CopyTo this runs after SetMenge, so
    ''' the weights computed there with the target's old values are replaced.
    ''' </summary>
    Public Sub SetGewichtStammInfo(ByVal gewichtBasisNetto As Decimal, ByVal gewichtBasisBrutto As Decimal,
        ByVal gewichtLMENetto As Decimal, ByVal gewichtLMEBrutto As Decimal,
        ByVal gewichtVKNetto As Decimal, ByVal gewichtVKBrutto As Decimal,
        ByVal gewichtVPNetto As Decimal, ByVal gewichtVPBrutto As Decimal)

        _gewichtBasisBrutto = gewichtBasisBrutto
        _gewichtBasisNetto = gewichtBasisNetto
        _gewichtLMEBrutto = gewichtLMEBrutto
        _gewichtLMENetto = gewichtLMENetto
        _gewichtVKBrutto = gewichtVKBrutto
        _gewichtVKNetto = gewichtVKNetto
        _gewichtVPBrutto = gewichtVPBrutto
        _gewichtVPNetto = gewichtVPNetto

        RecalcGewicht()
    End Sub

    ''' <summary>
    ''' Loads unit names, decimal places and base factors for every unit kind, plus the trade and
    ''' consumer unit settings, without recalculating anything. Factors of 0 are stored as given and
    ''' read as 1 through the getters. Quantities set afterwards use these values, which is why
    ''' CopyTo calls this before SetMenge.
    ''' </summary>
    Public Sub SetMengeStammInfo(ByVal mengeBasisEinheit As String, ByVal mengeBasisNKS As Short,
        ByVal mengeVKUmrechnung As Decimal, ByVal mengeVKEinheit As String, ByVal mengeVKNKS As Short,
        ByVal mengeEKUmrechnung As Decimal, ByVal mengeEKEinheit As String, ByVal mengeEKNKS As Short,
        ByVal mengeLagerUmrechnung As Decimal, ByVal mengeLagerEinheit As String, ByVal mengeLagerNks As Short,
        ByVal mengeVPUmrechnung As Decimal, ByVal mengeVPEinheit As String, ByVal mengeVPNKS As Short,
        ByVal mengeartHandelseinheit As Short, ByVal mengeHandelseinheitUmrechnung As Decimal,
        ByVal MEHandelseinheit As String,
        ByVal mengeVerbrauchereinheitenJeHandelseinheit As Decimal, ByVal mengeartVerbrauchereinheit As Short,
        ByVal mengeVerbrauchereinheitUmrechnung As Double, ByVal MEVerbrauchereinheit As String)

        _mengeBasisEinheit = mengeBasisEinheit
        _mengeBasisNKS = mengeBasisNKS
        _mengeVKUmrechnung = mengeVKUmrechnung
        _mengeVKEinheit = mengeVKEinheit
        _mengeVKNKS = mengeVKNKS
        _mengeEKUmrechnung = mengeEKUmrechnung
        _mengeEKEinheit = mengeEKEinheit
        _mengeEKNKS = mengeEKNKS
        _mengeLagerUmrechnung = mengeLagerUmrechnung
        _mengeLagerEinheit = mengeLagerEinheit
        _mengeLagerNKS = mengeLagerNks
        _mengeVPUmrechnung = mengeVPUmrechnung
        _mengeVPEinheit = mengeVPEinheit
        _mengeVPNKS = mengeVPNKS
        _mengeartHandelseinheit = mengeartHandelseinheit
        _mengeHandelseinheitUmrechnung = mengeHandelseinheitUmrechnung
        _mehAndelseinheit = MEHandelseinheit
        _mengeVerbrauchereinheitenJeHandelseinheit = mengeVerbrauchereinheitenJeHandelseinheit
        _mengeartVerbrauchereinheit = mengeartVerbrauchereinheit
        _mengeVerbrauchereinheitUmrechnung = mengeVerbrauchereinheitUmrechnung
        _mevErbrauchereinheit = MEVerbrauchereinheit
    End Sub


    ''' <summary>
    ''' Konstruktor des Herkunftsbestandes. Wird nur aufgerufen
    ''' in den virtuellen LV  von PallettePos
    ''' </summary>
    ''' <param name="versandeinheit"></param>
    ''' <param name="belegJahr"></param>
    ''' <param name="menge"></param>
    ''' <param name="mengeEinheit"></param>
    ''' <remarks></remarks>
    Public Sub SetUrsprungsData(
        ByVal versandeinheit As String, ByVal belegJahr As Short,
        ByVal menge As Decimal, ByVal mengeEinheit As String)
        ' Plain assignment with no recalculation and no effect on the current quantities.
        _ursprungsVersandeinheit = versandeinheit
        _ursprungsBelegJahr = belegJahr
        _ursprungsMenge = menge
        _ursprungsME = mengeEinheit

    End Sub

    ''' <summary>
    ''' Mengensetzung, mit durch MengeEK definiertem Basiswert
    ''' </summary>
    ''' <param name="menge"></param>
    ''' <param name="MengeneinheitEK"></param>
    ''' <param name="MengeEKUmrechnung"></param>
    ''' <param name="MengeEKNKS"></param>
    ''' <remarks></remarks>
    Public Sub SetMenge(ByVal menge As Decimal, ByVal MengeneinheitEK As String,
        ByVal MengeEKUmrechnung As Decimal, ByVal MengeEKNKS As Short)

        ' Takes a quantity in the EK unit. It stores the EK factor and decimals and converts menge
        ' to base through the MengeEKUmrechnung getter, so an EK factor of 0 acts as 1. It sets
        ' the EK unit name but keeps Mengeart, and Recalc then rewrites _menge in the Mengeart
        ' unit. GARRITIX is not run here.
        _mengeEKUmrechnung = MengeEKUmrechnung
        _mengeEKNKS = MengeEKNKS
        _mengeBasis = Transform(menge, Me.MengeEKUmrechnung, True, MengeBasisNKS)
        _mengeart = _mengeart
        _mengeneinheit = MengeneinheitEK
        RecalcGewicht()
        Recalc()
    End Sub


    ''' <summary>
    ''' Ueberladung
    ''' </summary>
    ''' <param name="menge"></param>
    ''' <param name="mengeart"></param>
    ''' <remarks></remarks>
    Public Sub SetMenge(ByVal menge As Decimal, ByVal mengeart As Short)
        ' Forwards with ignoreGARRITIX False, so GARRITIX runs after the quantity has been set.
        SetMenge(menge, mengeart, False)
    End Sub

    ''' <summary>
    ''' Zuweisung der Menge
    ''' </summary>
    ''' <param name="menge">Menge in entsprechender Einheit</param>
    ''' <param name="mengeart">Art der Einheit</param>
    ''' <param name="ignoreGARRITIX">true, wenn GARRITIX nicht ausgeführt werden soll, danach call ExecuteGARRITIX()</param>
    ''' <remarks>Abhängige Eigenschaften werden synchronisiert. Löst GARRITIX aus</remarks>
    Public Sub SetMenge(ByVal menge As Decimal, ByVal mengeart As Short, ByVal ignoreGARRITIX As Boolean)
        ' context keeps the base before the change, so GARRITIX sees both old and new values.
        Try
            Dim ref As Boolean = False        ' Referenzierende Zuordnung der Handelseinheiten

            Dim context As New GARRITIXContextPalettePosition(Me)
            Dim mengeBasisAlt As Decimal

            context.MengeBasisOld = MengeBasis

            ' Basiswert ggf. benötigt für Handelseinheit-Einheiten
            ' Synchronisierung!
            mengeBasisAlt = MengeBasis
            _menge = menge


            Select Case mengeart
                Case ArtikelMengenart.StammME
                    ' Math.Round on a Decimal uses banker's rounding by default. For example, 2.5
                    ' with 0 decimals gives 2 and 3.5 gives 4.
                    _mengeBasis = Math.Round(_menge, MengeBasisNKS)
                    _mengeneinheit = _mengeBasisEinheit

                Case ArtikelMengenart.VKmengenart
                    ' The entered quantity is converted to base with the VK factor and rounded to
                    ' the base decimals. The VP and LME cases below do the same with their own
                    ' factors.
                    _mengeBasis = Transform(_menge, MengeVKUmrechnung, True, MengeBasisNKS)
                    _mengeneinheit = _mengeVKEinheit

                Case ArtikelMengenart.VPmengenart
                    _mengeBasis = Transform(_menge, MengeVPUmrechnung * MengeVKUmrechnung, True, MengeBasisNKS)
                    _mengeneinheit = _mengeVPEinheit

                    ' Lagermengeneinheit
                Case ArtikelMengenart.LMEmengenart
                    _mengeBasis = Transform(_menge, MengeLagerUmrechnung, True, MengeBasisNKS)
                    _mengeneinheit = _mengeLagerEinheit
                Case -1
                    ' With -1 this throws after _menge has already been overwritten. The Catch
                    ' below passes the exception on to the caller rather than logging it into
                    ' Errors. A kind that matches no case is stored with the base left unchanged.
                    Throw New ApplicationException(String.Format(My.Resources.ErrorObjectInit, My.Resources.DescriptionMengeneinheit, Mengeneinheit))

            End Select
            _mengeart = mengeart

            Recalc()
            ' With ignoreGARRITIX the caller has to run ExecuteGARRITIX itself. Recalc runs first, so
            ' GARRITIX sees the recalculated quantities.
            If Not ignoreGARRITIX Then
                _man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(abaGarritixListId.PaletteV2Pos), context)
            End If

            ' Weights are recalculated again after GARRITIX, from whatever quantities are present
            ' at that point.
            RecalcGewicht()

        Catch
            Throw
        End Try

    End Sub


    ''' <summary>
    ''' Methode von Chargenauswahl über GARRITIX aufgerufen
    ''' Gibt die Menge in der _mengeBasis (Kopierfunktionen, sonst auch wert)
    ''' </summary>
    ''' <param name="mengeBasis"></param>
    ''' <remarks></remarks>
    Public Sub SetMenge(ByVal mengeBasis As Decimal)
        ' The base quantity leads: _menge is derived from it. GARRITIX always runs here, with the
        ' old base kept in context.
        Dim context As New GARRITIXContextPalettePosition(Me)
        context.MengeBasisOld = Me.MengeBasis
        _mengeBasis = mengeBasis
        ' RefreshMengen2 rebuilds _menge from the new base in the Mengeart unit and already calls
        ' Recalc on a leaf. The explicit Recalc afterwards repeats that work, and on a parent it
        ' is what recalculates the children.
        RefreshMengen2()
        Recalc()

        _man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(abaGarritixListId.PaletteV2Pos), context)
    End Sub

    ''' <summary>
    ''' Mengen kopieren Dialog RVBKompri03
    ''' Die Mengen von @klasse 'LagerPosition' zu '' übertragen
    ''' </summary>
    ''' <param name="lagerPos"></param>
    ''' <remarks>Die Menge wird immer auf Basis eingetragen</remarks>
    Public Sub SetMenge(ByVal lagerPos As LagerPosition, ByVal collis As Integration.ColliCollection) Implements IPalettePosition.SetMenge
        ' Without a user field named USER_MengeKg, the position is reset first, clearing serials
        ' and collis, so the transferred values replace the old ones. With that field present,
        ' existing serials and collis stay and the transferred ones are added. Batches are reset
        ' and merged in both cases.
        If Not UserProperties.Contains("USER_MengeKg") Then
            ResetMenge()
        End If

        ' This runs GARRITIX. After a reset above, GARRITIX has already run once for the quantity 0.
        SetMenge(lagerPos.MengeBasis)

        Chargen.ResetMenge()
        Chargen.Merge(lagerPos.ChargenCollection)

        ' A source without a serial list gets an empty one assigned, so this call writes to
        ' lagerPos. Each serial is added as a new entry carrying only its number.
        If lagerPos.SeriennummernEintraege Is Nothing Then lagerPos.SeriennummernEintraege = New SeriennummernEintragCollection
        For Each sNr As SeriennummernEintrag In lagerPos.SeriennummernEintraege
            Dim lPosSNr = New SeriennummernEintrag
            lPosSNr.Seriennummer = sNr.Seriennummer
            Seriennummern.Add(lPosSNr)
        Next

        If collis IsNot Nothing AndAlso collis.Count > 0 Then
            MergeCollis(collis)
        End If
        RecalcGewicht()

        ' Debug.Print is compiled only into debug builds, so this trace has no effect in release
        ' builds.
        Debug.Print(String.Format("Methode {0} PalettePos '{1}' Menge '{2}'. (Artikel '{3}': " &
                                   " {4} Chargen {5} Collis)",
                                   TypeName(Me) & "::" & "SetMenge",
                                   CollectionKey, Menge, Artikelnummer,
                                   Chargen.Count, Me.Collis.Count))
    End Sub

    ''' <summary>
    ''' Subtrahieren Menge aus @lagerPos von palPos
    ''' </summary>
    ''' <param name="lagerPos"></param>
    ''' <remarks>MengenBasis wird konstant gehalten
    ''' START: KOP RVBModHelper.UmlagerungPost
    ''' </remarks>
    Friend Sub Substract(ByVal lagerPos As LagerPosition, ByVal collis As Integration.ColliCollection)

        ' MengeDifferenz = Value - Wert
        SetMenge(MengeBasis - lagerPos.MengeBasis) ' - abzuziehenden Bestand  

        ' The quantity has already been reduced, with GARRITIX run, before batches, serials and
        ' collis. The difference is taken as is, so removing more than is held gives a
        ' negative base. A serial number that is missing throws after the quantity, the
        ' batches and earlier serials have already been reduced.
        If lagerPos.ChargenCollection IsNot Nothing Then
            Chargen.Substract(lagerPos.ChargenCollection)
        End If

        If lagerPos.SeriennummernEintraege IsNot Nothing Then
            SubstractSerienNr(lagerPos.SeriennummernEintraege)
        End If

        If collis IsNot Nothing Then
            SubstractCollis(collis)
        End If

    End Sub

    ''' <summary>
    ''' Menge auf @palPos übertragen
    ''' </summary>
    ''' <param name="lagerPos"></param>
    ''' <remarks>MengenBasis</remarks>
    Friend Sub Merge(ByVal lagerPos As LagerPosition, ByVal collis As Integration.ColliCollection)

        ' MengeSumme = Value + Wert
        SetMenge(MengeBasis + lagerPos.MengeBasis)


        ' As with Substract, the quantity and GARRITIX come before batches, serials and collis. A
        ' duplicate serial number throws after the quantity and batches have already been
        ' merged.
        If lagerPos.ChargenCollection IsNot Nothing Then
            Chargen.Merge(lagerPos.ChargenCollection)
        End If

        If lagerPos.SeriennummernEintraege IsNot Nothing Then
            MergeSerienNr(lagerPos.SeriennummernEintraege)
        End If

        If collis IsNot Nothing AndAlso collis.Count > 0 Then
            MergeCollis(collis)
        End If
    End Sub

#End Region

#Region "Serien-und Chargen-Kopieren"

    ''' <summary>
    ''' Seriennummern Kompri01
    ''' </summary>
    ''' <param name="serienNrn"></param>
    ''' <remarks></remarks>
    Private Sub SubstractSerienNr(ByVal serienNrn As SeriennummernEintragCollection)
        ' Each requested number removes at most one matching entry.
        For Each snrEintrag As SeriennummernEintrag In serienNrn
            Dim removed = False
            For Each snr1 As SeriennummernEintrag In Seriennummern
                ' Numbers are matched without regard to case through ToLower. Exit For right after
                ' Remove leaves the inner loop before iterating the changed collection further.
                If snr1.Seriennummer.ToLower = snrEintrag.Seriennummer.ToLower Then
                    removed = True
                    Seriennummern.Remove(snr1)
                    Exit For
                End If
            Next
            If Not removed Then
                Throw New OfficeLineException(String.Format(My.Resources.ErrorSerienNrNotFound,
                    snrEintrag.Seriennummer))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Colli-objekte (collis) anhand user-def-Prop (serienNrn) matchen und subtrahieren   
    ''' </summary>
    ''' <param name="collis"></param>
    ''' <remarks></remarks>
    Private Sub SubstractCollis(ByVal collis As Integration.ColliCollection)
        Me.Collis.Substract(collis)
    End Sub

    Public Sub MergeSerienNr(ByVal serienNrn As SeriennummernEintragCollection)
        ' Each incoming number is compared, case-insensitively, with the current list, including
        ' numbers added earlier in the same call, so a duplicate inside serienNrn also throws.
        ' Entries before the duplicate have already been added. The incoming entry objects
        ' themselves are added, whereas SetMenge and CopyTo create new entries.
        For Each snrEintrag As SeriennummernEintrag In serienNrn
            Dim added = False
            For Each snr As SeriennummernEintrag In Seriennummern
                If snr.Seriennummer.ToLower = snrEintrag.Seriennummer.ToLower Then

                    added = True
                    Exit For
                End If
            Next
            If added Then
                Throw New OfficeLineException(String.Format(My.Resources.ErrPaletteSerienNrAlreadyExists,
                                                            Me.ToString(), snrEintrag.Seriennummer))

            End If

            '  Add new SerNr
            Seriennummern.Add(snrEintrag)
        Next
    End Sub

    Public Sub MergeCollis(ByVal collis As Integration.ColliCollection)
        Me.Collis.Merge(collis)
    End Sub

    ''' <summary>
    ''' Erzeugung Unterposition (falls dieser nicht schon inside existiert)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddSubPosition() As PalettePosition
        ' Creates a child bound to the same Mandant and Errors. It copies Versandeinheit and
        ' Belegjahr, with the palette fallback already applied, sets both parent links and uses
        ' this StID as the child's ReferenzStID. The child is not added to SubPositionen, so the
        ' caller has to add it.
        Dim palPos As New PalettePosition(_man, Errors)
        palPos.Versandeinheit = Versandeinheit    ' VE kann aus Palette erhoben werden, aber auch explizit gesetzt
        palPos.Belegjahr = Belegjahr
        palPos.ParentPalette = Me.ParentPalette  ' Dies ist die eigentliche Parent-VP

        palPos.ParentPosition = Me  ' Dies ist die übergeordnete (EK-)Handelseinheit, nicht die VP!!!

        palPos.ReferenzStID = StID
        Return palPos
    End Function

    ''' <summary>
    ''' Alles kopieren, mit zwei Overloadings
    ''' </summary>
    ''' <param name="palPos"></param>
    ''' <remarks></remarks>
    Public Sub CopyTo(ByVal palPos As IPalettePosition) Implements IPalettePosition.CopyTo
        ' DirectCast throws InvalidCastException if the argument is another implementation of
        ' IPalettePosition. The copy is always deep.
        CopyTo(DirectCast(palPos, PalettePosition), True)
    End Sub
    Public Sub CopyTo(ByVal palPos As PalettePosition)
        CopyTo(palPos, True)
    End Sub

    ''' <summary>
    ''' Übernahme der Property-Werte in einen Zielvektor. Zwei Versionen. Die erste ruft die zweite
    ''' </summary>
    ''' <param name="palPos"></param>
    ''' <remarks>deep = true - Rekursionstiefe durchgehend</remarks>
    Public Sub CopyTo(ByVal palPos As Integration.Paletten.IPalettePosition, ByVal deep As Boolean) Implements IPalettePosition.CopyTo
        ' The same cast applies here, with the caller choosing whether sub positions are copied.
        CopyTo(DirectCast(palPos, PalettePosition), deep)
    End Sub
    ''' <summary>
    ''' Order matters here. SetMengeStammInfo must come before SetMenge so the quantity is
    ''' converted with the copied factors. SetMenge then derives the target's base from _menge
    ''' and _mengeart instead of copying _mengeBasis, runs GARRITIX on the target, and throws for
    ''' Mengeart -1.
    ''' </summary>
    Public Sub CopyTo(ByVal palPos As PalettePosition, ByVal deep As Boolean)
        ' The source key is read through the property, so it may be built at this point. An empty
        ' key on the source leaves the target to build its own on first read.
        palPos.CollectionKey = CollectionKey    ' dieser ist eindeutig
        ' Raw fields are copied rather than the properties, so an empty source value lets the
        ' target fall back to its own palette.
        palPos.Versandeinheit = _versandeinheit

        palPos.Belegjahr = _belegJahr
        ' Setting StID on the target resets the ids of the target's current children, which are
        ' cleared further down only when deep is True.
        palPos.StID = _stID

        palPos.ReferenzStID = _referenzStID
        palPos.StuecklistenTyp = _stuecklistenTyp
        palPos.StuecklistenAndruck = StuecklistenAndruck
        palPos.Artikelnummer = _artikelnummer
        palPos.AuspraegungID = _auspraegungID
        palPos.Bezeichnung1 = Bezeichnung1
        palPos.Bezeichnung2 = Bezeichnung2
        palPos.ReferenzArtikelnummer = ReferenzArtikelnummer
        palPos.EANHandelseinheitIndustrie = EANHandelseinheitIndustrie
        palPos.EANHandelseinheit = EANHandelseinheit
        palPos.EANVerbrauchereinheit = EANVerbrauchereinheit
        palPos.AnzahlIEKartonProLage = AnzahlIEKartonProLage
        ' The layer field is set directly, so the target's palette is not asked to recalculate
        ' layer separators.
        palPos._anzahlLagen = AnzahlLagen
        palPos.LageHoehe = LageHoehe
        palPos.Langtext = Langtext
        palPos.StatusBearbeiter = StatusBearbeiter
        palPos.StatusDatum = StatusDatum

        ' Mengen
        palPos.SetMengeStammInfo(_mengeBasisEinheit,
                                 _mengeBasisNKS, _mengeVKUmrechnung, _mengeVKEinheit, _mengeVKNKS,
                                 _mengeEKUmrechnung, _mengeEKEinheit, _mengeEKNKS, _mengeLagerUmrechnung,
                                 _mengeLagerEinheit, _mengeLagerNKS, _mengeVPUmrechnung, _mengeVPEinheit,
                                 _mengeVPNKS, _mengeartHandelseinheit, _mengeHandelseinheitUmrechnung,
                                 _mehAndelseinheit, _mengeVerbrauchereinheitenJeHandelseinheit,
                                 _mengeartVerbrauchereinheit, _mengeVerbrauchereinheitUmrechnung,
                                 _mevErbrauchereinheit)
        palPos.SetMenge(_menge, _mengeart)
        palPos.SetGewichtStammInfo(_gewichtBasisNetto, _gewichtBasisBrutto,
        _gewichtLMENetto, _gewichtLMEBrutto,
        _gewichtVKNetto, _gewichtVKBrutto,
        _gewichtVPNetto, _gewichtVPBrutto)

        palPos.SourceNVE = SourceNVE
        palPos.SourceBelegJahr = SourceBelegJahr
        palPos.SourceStID = SourceStID
        palPos.SourceRefStID = SourceRefStID

        palPos.SetUrsprungsData(_ursprungsVersandeinheit, _ursprungsBelegJahr, _ursprungsMenge, _ursprungsME)

        palPos.ZielFaBelID = ZielFaBelID
        palPos.ZielFaBelPosID = ZielFaBelPosID

        ' Chargenliste
        palPos.Chargen.Clear()
        palPos.Chargen.Merge(Chargen)

        ' SnrList, wichtig

        For Each snrEintrag As SeriennummernEintrag In Seriennummern
            Dim snreintragcopy = New SeriennummernEintrag
            snreintragcopy.Seriennummer = snrEintrag.Seriennummer
            palPos.Seriennummern.Add(snreintragcopy)
        Next snrEintrag

        ' Collis
        palPos.Collis.Clear()
        ' Each colli is recreated under its id in the target and filled by the colli's own CopyTo
        ' with the same deep flag.
        For Each colli As Integration.Colli In Collis
            Dim newColli As Integration.Colli = palPos.Collis.AddColli(colli.ColliId)
            colli.CopyTo(newColli, deep)

        Next

        ' User-Def-Properties, sind dann als Stringlist verfügbar
        For Each udp As UserDefinedField In UserProperties
            ' Each user field value is assigned to the target's field of the same name, which has
            ' to exist in the target's UserProperties.
            palPos.UserProperties.Item(udp.Name).Value = udp.Value
        Next

        If Not deep Then
            Return
        End If

        ' Rekursiv alle Eigenschaften übertragen
        palPos.SubPositionen.Clear()
        For Each ppos As PalettePosition In SubPositionen

            ' AddSubPosition builds the child and links it to the target, and the copy then
            ' overwrites its ReferenzStID with the source's value. AddSubPosition itself does
            ' not put the child into SubPositionen, so it is added here.
            Dim subPos As PalettePosition = palPos.AddSubPosition()
            ppos.CopyTo(subPos, deep)
            palPos.SubPositionen.Add(subPos)
        Next

    End Sub

    ''' <summary>
    ''' Abgleich aller Eigenschaften
    ''' </summary>
    ''' <param name="palPos"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal palPos As PalettePosition) As Boolean
        ' Generischer Test, zunächst bei Stufentest aus Lebenszyklus
        ' Artikel, Menge, Einzelgewicht
        ' Chargen, Serien, Collis

        If Not Artikelnummer = palPos.Artikelnummer Then
            Return False
        End If

        If Not AuspraegungID = palPos.AuspraegungID Then
            Return False
        End If

        If Not MengeBasis = palPos.MengeBasis Then
            Return False
        End If

        If Not Chargen.Equals(palPos.Chargen) Then
            Return False
        End If

        If Not Seriennummern.Count = palPos.Seriennummern.Count Then
            Return False
        End If

        ' Nachfrage, ob Serien-Collections identisch sind
        Dim found As Boolean
        ' After the counts match, each number here must occur in the other list. The comparison is
        ' case-sensitive, while MergeSerienNr and SubstractSerienNr ignore case.
        For Each sNr1 As SeriennummernEintrag In Seriennummern
            found = False
            For Each sNr2 As SeriennummernEintrag In palPos.Seriennummern
                found = sNr2.Seriennummer = sNr1.Seriennummer
                If found Then Exit For
            Next
            If Not found Then
                Return False
            End If
        Next

        If Not Collis.Count = palPos.Collis.Count Then
            Return False
        End If
        If Not Collis.Equals(palPos.Collis) Then
            Return False
        End If

        ' User Def Properties sind durch Key und Value bestimmt
        For Each udp As UserDefinedField In UserProperties
            ' .Equals() gibt Probleme Array , Object
            If Not udp.Value Is Nothing AndAlso
                Not palPos.UserProperties.Item(udp.Name).Value Is Nothing Then
                ' Values are compared through ToString, so 1 and "1" count as equal. A field that
                ' is Nothing on both sides matches, and Nothing on one side only does not.
                If Not udp.Value.ToString = palPos.UserProperties.Item(udp.Name).Value.ToString Then
                    Return False
                End If
            End If
            If udp.Value Is Nothing AndAlso Not palPos.UserProperties.Item(udp.Name).Value Is Nothing Then
                Return False
            End If
            If Not udp.Value Is Nothing AndAlso palPos.UserProperties.Item(udp.Name).Value Is Nothing Then
                Return False
            End If
        Next

        ' geht check durch, das Entscheidungskriterium für das DBUpdate
        Return True
    End Function

#End Region



#Region "Mengenaktualisierung"
    ''' <summary>
    ''' SetMenge(0) runs GARRITIX before batches, serials and collis are cleared.
    ''' </summary>
    Public Sub ResetMenge() Implements IPalettePosition.ResetMenge
        ' Sets the quantity to 0 through SetMenge, so GARRITIX runs. Batches, serial numbers and
        ' collis are reset afterwards, and weights follow the zero base.
        SetMenge(Decimal.Zero)
        Chargen.ResetMenge()
        Seriennummern.Clear()
        Collis.ResetMenge()
    End Sub

#End Region

#Region "Konstruktor"


    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        ' Strings start empty, so comparisons and the key format never meet Nothing. man is
        ' needed later for user fields and GARRITIX.
        _versandeinheit = String.Empty
        _mengeBasisEinheit = String.Empty
        _mengeVKEinheit = String.Empty
        _mengeEKEinheit = String.Empty
        _mengeLagerEinheit = String.Empty
        _mengeVPEinheit = String.Empty
        _mengeneinheit = String.Empty
        _mehAndelseinheit = String.Empty
        _mevErbrauchereinheit = String.Empty
        _artikelnummer = String.Empty
        _ursprungsME = String.Empty
        _ursprungsVersandeinheit = String.Empty
        _man = man
        _errors = errors
    End Sub

#End Region

#Region "IPalettePosition Interface Member"

    ''' <summary>
    ''' Explicit interface members forward to the public ones, so IPalettePosition callers get
    ''' read-only views of Belegjahr, StID, ReferenzStID and Versandeinheit.
    ''' </summary>
    Private ReadOnly Property IPalettePosition_Belegjahr() As Short Implements IPalettePosition.Belegjahr
        Get
            Return Belegjahr
        End Get
    End Property

    Private Property IPalettePosition_ParentPalette() As Integration.Paletten.IPalette Implements IPalettePosition.ParentPalette
        Get
            Return ParentPalette
        End Get
        Set(value As Integration.Paletten.IPalette)
            ' DirectCast throws InvalidCastException if the value is an IPalette of another type.
            ' Nothing passes through and clears the link.
            ParentPalette = DirectCast(value, belnetor.OfficeLine.Wawi.RENROZO.Paletten.Palette)
        End Set
    End Property

    Private ReadOnly Property IPalettePosition_ReferenzStID() As Integer Implements IPalettePosition.ReferenzStID
        Get
            Return ReferenzStID
        End Get
    End Property

    Private ReadOnly Property IPalettePosition_StID() As Integer Implements IPalettePosition.StID
        Get
            Return StID
        End Get
    End Property

    Private ReadOnly Property IPalettePosition_Versandeinheit() As String Implements IPalettePosition.Versandeinheit
        Get
            Return Versandeinheit
        End Get
    End Property

    Private ReadOnly Property IPalettePosition_Chargen() As Integration.ChargenCollection Implements IPalettePosition.Chargen
        Get
            ' Interface callers get the result of Chargen.Clone() rather than the collection this
            ' class works on.
            Return Chargen.Clone()
        End Get
    End Property

    ''' <summary>
    ''' Achtung: ColliCollection ist die aus abaInte.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Collis() As Integration.ColliCollection Implements IPalettePosition.Collis
        Get
            ' Created on first read, so callers never receive Nothing from this property.
            If _collis Is Nothing Then _collis = New Integration.ColliCollection
            Return _collis
        End Get
    End Property

    Private ReadOnly Property IPalettePosition_MengeBasisNKS() As Short Implements IPalettePosition.MengeBasisNKS
        Get
            Return MengeBasisNKS
        End Get
    End Property

    Private ReadOnly Property IPalettePosition_MengeLagerNks() As Short Implements IPalettePosition.MengeLagerNks
        Get
            Return MengeLagerNks
        End Get
    End Property

    Private ReadOnly Property IPalettePosition_MengeVKNKS() As Short Implements IPalettePosition.MengeVKNKS
        Get
            Return MengeVKNKS
        End Get
    End Property


    Private ReadOnly Property IPalettePosition_Nettogewicht() As Decimal Implements IPalettePosition.Nettogewicht
        Get
            Return Nettogewicht
        End Get
    End Property

    Private ReadOnly Property IPalettePosition_Taragewicht() As Decimal Implements IPalettePosition.Taragewicht
        Get
            Return Taragewicht
        End Get
    End Property

    Private Property IPalettePosition_ZielFaBelID() As Integer Implements IPalettePosition.ZielFaBelID
        Get
            Return ZielFaBelID
        End Get
        Set(value As Integer)
            ZielFaBelID = value
        End Set
    End Property

    Private Property IPalettePosition_ZielFaBelPosID() As Integer Implements IPalettePosition.ZielFaBelPosID
        Get
            Return ZielFaBelPosID
        End Get
        Set(value As Integer)
            ZielFaBelPosID = value
        End Set
    End Property

#End Region

#Region "IPalettePosition Interface Member"

    Public Property AnzahlLagen As Integer
        Get
            Return _anzahlLagen
        End Get
        Set(value As Integer)
            ' Setting the same value does nothing. A change asks the palette to recalculate its
            ' layer separators. RecalcPackschema and CopyTo write the field directly and so bypass
            ' this check.
            If value = _anzahlLagen Then Exit Property
            _anzahlLagen = value
            If ParentPalette IsNot Nothing Then ParentPalette.RecalcLagentrenner()
        End Set
    End Property

    ''' <summary>
    ''' Konvertierung der Chargen in PalPos PalPP aus Kopie von ZF nach
    ''' abaInte
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ToPalPosReferenceCollection(Optional sortPaletten As abaEnumPal.PalettenPosRefSortEnum =
    abaEnumPal.PalettenPosRefSortEnum.None) As Integration.Paletten.PalettePosReferenceCollection
        ' Builds stock references for this position. If batches exist and no batch-based sort is
        ' requested, one reference per batch is built, carrying that batch's quantity. Otherwise a
        ' single reference is built with the whole base, all batches and the serial numbers.
        ' Sorting by batch or by oldest best-before date forces the single reference.
        ' ParentPalette must be set, because its movement id, storage place and production date
        ' are read.
        Dim bMengeSetzen As Boolean = True

        Dim refCol As New Integration.Paletten.PalettePosReferenceCollection()

        If sortPaletten = abaEnumPal.PalettenPosRefSortEnum.Charge Or
            sortPaletten = abaEnumPal.PalettenPosRefSortEnum.ChargeDESC _
            Or sortPaletten = abaEnumPal.PalettenPosRefSortEnum.OldestMHD Then bMengeSetzen = False

        ' oberste Stufe
        If bMengeSetzen And Chargen.Count > 0 Then
            For Each c As Charge In Chargen
                Dim ppr As New Integration.Paletten.PalettePosReference(Versandeinheit, Belegjahr,
                                                                        StID, Artikelnummer, AuspraegungID, c.Charge)

                ppr.BewegungsId = ParentPalette.BewegungsId
                ppr.MengeBasisBestand = c.Menge
                ppr.PlatzId = ParentPalette.LagerplatzID
                ppr.HerstellungsDatum = ParentPalette.Herstellungsdatum
                ppr.MengeCalculator = MengeCalculator.Clone()
                ' Each reference gets a fresh, empty LagerPosition as its reservation target. The
                ' per batch references carry no serial numbers.
                ppr.ReservedLagerPos = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition
                ppr.Chargen.Add(c.ToChargenEintrag())
                refCol.Add(ppr)
            Next
        Else
            ' An empty batch string marks the single reference that covers the whole position.
            Dim ppr As New Integration.Paletten.PalettePosReference(Versandeinheit, Belegjahr, StID, Artikelnummer, AuspraegungID, "")
            ppr.BewegungsId = ParentPalette.BewegungsId
            ppr.MengeBasisBestand = MengeBasis
            ppr.MengeCalculator = MengeCalculator.Clone()
            ppr.PlatzId = ParentPalette.LagerplatzID
            ppr.HerstellungsDatum = ParentPalette.Herstellungsdatum
            ppr.ReservedLagerPos = New Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition()
            ppr.Chargen = Chargen.ToChargenEintragCollection()
            ppr.SerienNrEintraege = belnetor.OfficeLine.Integration.SerienNummernCollectionExtensions.Clone(Seriennummern)
            refCol.Add(ppr)
        End If



        Return refCol
    End Function


#End Region

    ''' <summary>
    ''' Scales the three user quantity fields by the new quantity relative to the current base. For
    ''' example, a base of 10 and a new quantity of 5 give a factor of 2, so USER_MengeKg 8 becomes
    ''' 4. A new quantity of 0 zeroes all three fields. A current base of 0 makes the factor 0 and
    ''' leaves the fields unchanged.
    ''' </summary>
    Private Sub recalcUserFields(ByVal mengeNew As Decimal)
        If mengeNew = Decimal.Zero Then
            ' Alles für PalettePos nullen
            UserDefinedProperty("USER_MengeKg") = 0
            UserDefinedProperty("USER_MengeLfm") = 0
            UserDefinedProperty("USER_MengeQm") = 0

        Else
            Dim faktor = ConversionHelper.ToDouble(MengeBasis) / ConversionHelper.ToDouble(mengeNew)
            If faktor = 0 Then Return

            ' Prozentual reduzieren
            Dim sMengeTeil As Double = ConversionHelper.ToDouble(UserDefinedProperty("USER_MengeKg")
                   ) / faktor
            Dim sMengeLfTeil As Double = ConversionHelper.ToDouble(UserDefinedProperty("USER_MengeLfm"
                    )) / faktor
            Dim sMengeQmTeil As Double = ConversionHelper.ToDouble(UserDefinedProperty("USER_MengeQm")
                   ) / faktor

            UserDefinedProperty("USER_MengeKg") = sMengeTeil
            UserDefinedProperty("USER_MengeLfm") = sMengeLfTeil
            UserDefinedProperty("USER_MengeQm") = sMengeQmTeil
        End If
    End Sub
End Class
