' Models a palette as a node in a tree of palettes. Each node holds its own positions, an optional
' load carrier, layer separators, child palettes and a link to its father, and derives weights,
' dimensions, layer counts and volume figures from them. Identity is write-once: the indexed PalId
' setter or the Versandeinheit setter stores one value and derives the other through
' BasicFunctions, and ToString and CollectionKey are built from Versandeinheit and Belegjahr.
' Recalc works bottom-up (positions, then children, then carrier counts, then own sums) because
' each parent adds up the stored values of its children instead of recomputing them. Values given
' through SetGewichte, SetLaengenmasse or SetLagen are flagged manual and survive recalculation
' until the matching Reset call clears the flag. The VaterPalette setter keeps the father's
' ChildPaletten, the Vater* fields and the main palette's sums in step, while the stock flag and
' storage location are pushed down to children through their setters.
Option Strict On
Option Explicit On
Option Infer Off

Imports Renlarex.Core.Tools

''' <summary>
''' Summary of Palette.
''' </summary>
Partial Public Class Palette
  Implements Integration.Paletten.IPalette


#Region "Member"
  Friend Property EntityStateNew As Boolean
  '*******************
  ' X Eigenschaften *
  '*******************
  Private _herstellungsdatum As Date
  Public Property Herstellungsdatum As Date Implements Integration.Paletten.IPalette.Herstellungsdatum
    Get
      Return Me._herstellungsdatum
    End Get
    Set(ByVal Value As Date)
      Me._herstellungsdatum = Value
    End Set
  End Property

  ''' <summary>
  ''' Numeric palette id where 0 means unset; the indexed PalId setter accepts a value only while it
  ''' is 0, and the Versandeinheit setter fills it as a side effect.
  ''' </summary>
  Private _palId As Integer
  ''' <summary>
  ''' Gets or sets the PalId of this Palette
  ''' </summary>
  Public Property PalId As Integer
    Get
      Return Me._palId
    End Get
    Set(value As Integer)
      ' Unlike the indexed overload below, this setter has no write-once check and derives
      ' nothing. Clone uses it to replace the id that its Versandeinheit assignment has just
      ' derived.
      Me._palId = value
    End Set
  End Property
  ''' <summary>
  ''' Write-once path starting from the id. A value is accepted only while _palId is 0, and the
  ''' Versandeinheit is then derived from Mandant, id and externalILN through BasicFunctions; the
  ''' getter ignores externalILN. Once _palId is nonzero, any further assignment throws. The derived
  ''' string is written to the field directly, so neither the Versandeinheit setter's write-once
  ''' check nor its reverse derivation runs.
  ''' </summary>
  Public Property PalId(ByVal externalILN As Integer) As Integer
    Get
      Return Me._palId
    End Get
    Set(ByVal value As Integer)
      If Me._palId = 0 Then
        Me._palId = value
        'Vors.ab 930 Eindeutiger Datumsschlü 190721
        Me._versandeinheit = BasicFunctions.PalettenID2Versandeinheit(Me._man, Me._palId, externalILN)
        'EndVors.
      Else
        Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Invalid assingment - _palId is bereits gesetzt")
      End If
    End Set
  End Property
  Private _transporteinheit As String
  'UN/ECE 1844
  Public Property Transporteinheit As String Implements Integration.Paletten.IPalette.Transporteinheit
    Get
      Return Me._transporteinheit
    End Get
    Set(ByVal Value As String)
      Me._transporteinheit = Value
    End Set
  End Property
  Private _ppsVkVerursacherBelPosId As Integer
  Public Property PpsVkVerursacherBelPosId As Integer
    Get
      Return Me._ppsVkVerursacherBelPosId
    End Get
    Set(ByVal Value As Integer)
      Me._ppsVkVerursacherBelPosId = Value
    End Set
  End Property

  Private _hergestelltVon As String
  Public Property HergestelltVon As String Implements Integration.Paletten.IPalette.HergestelltVon
    Get
      Return Me._hergestelltVon
    End Get
    Set(ByVal Value As String)
      Me._hergestelltVon = Value
    End Set
  End Property
  Private _hergestelltVonBenutzer As String
  Public Property HergestelltVonBenutzer As String Implements Integration.Paletten.IPalette.HergestelltVonBenutzer
    Get
      Return Me._hergestelltVonBenutzer
    End Get
    Set(ByVal Value As String)
      Me._hergestelltVonBenutzer = Value
    End Set
  End Property

  Private _guid As String
  Public Property GUID As String Implements Integration.Paletten.IPalette.GUID
    Get
      Return Me._guid
    End Get
    Set(ByVal Value As String)
      Me._guid = Value
    End Set
  End Property

  ''' <summary>
  ''' One-based position of this palette among its father's children; the VaterPalette setter
  ''' assigns it on attach and resets it to 0 on detach.
  ''' </summary>
  Private _vaterPosIndex As Short
  Public Property VaterPosIndex As Short
    Get
      Return Me._vaterPosIndex
    End Get
    Set(ByVal Value As Short)
      Me._vaterPosIndex = Value
    End Set
  End Property

  ''' <summary>
  ''' Set once by the constructor, which rejects Nothing, and passed to every BasicFunctions call,
  ''' to new positions, to the child collection and to clones.
  ''' </summary>
  Private _man As Renlarex.OfficeLine.Engine.Mandant
  ' <summary>
  ' Gets the Mandant of this Palette
  ' </summary>
  Public ReadOnly Property Mandant() As Renlarex.OfficeLine.Engine.Mandant
    Get
      Return Me._man
    End Get
  End Property

  ''' <summary>
  ''' Starts as an empty string rather than Nothing, so the setter's write-once test and Validate's
  ''' comparison with String.Empty both treat an unset value as empty.
  ''' </summary>
  Private _versandeinheit As String = String.Empty
  '''<summary>Versandeinheit der Palette</summary>
  Public Property Versandeinheit As String
    Get
      Return Me._versandeinheit
    End Get
    Friend Set(ByVal Value As String)
      ' Write-once path starting from the shipping unit: accepted only while the field is null or
      ' empty, after which PalId is derived from it. Assigning an empty string leaves the field
      ' empty, so the setter stays open for a later real value. Once a non-empty value is stored,
      ' any further assignment throws.
      If String.IsNullOrEmpty(Me._versandeinheit) Then
        'Vors.ab 930 Eindeutiger Datumsschlü 190722
        Me._versandeinheit = Value
        Me._palId = BasicFunctions.Versandeinheit2PalId(Me._man, Me._versandeinheit)
        'EndVors.            
      Else
        Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Invalid assingment - Versandeinheit ist bereits gesetzt")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Exposes Versandeinheit through the interface as read-only.
  ''' </summary>
  Private ReadOnly Property Integration_Paletten_IPalette_Versandeinheit As String Implements Integration.Paletten.IPalette.Versandeinheit
    Get
      Return Me.Versandeinheit
    End Get
  End Property

  Private _versandeinheitFormatiert As String
  '''<summary>Versandeinheit der Palette formatiert</summary>
  Public Property VersandeinheitFormatiert As String
    Get
      ' Lazily formatted from the current Versandeinheit and cached; formatting is repeated on
      ' each read only while the cache is null or whitespace, and the Friend setter can replace
      ' the cached text.
      If String.IsNullOrWhiteSpace(Me._versandeinheitFormatiert) Then
        Me._versandeinheitFormatiert = BasicFunctions.FormatVersandeinheit(Me._man, Me._versandeinheit)
      End If
      Return Me._versandeinheitFormatiert
    End Get
    Friend Set(ByVal Value As String)
      Me._versandeinheitFormatiert = Value
    End Set
  End Property

  Private _vaterVersandeinheitFormatiert As String
  ''' <summary>
  ''' Versandeinheit der derzeitigen VaterPalette, falls vorhanden; 
  ''' ansonsten "wahrer VaterPalette" identisch zu Me
  ''' <para />
  ''' Formatiert!
  ''' </summary>
  Public Property VaterVersandeinheitFormatiert As String
    Get
      ' Without a father, or when the father is this palette itself, the result is an empty string
      ' instead of this palette's own formatted shipping unit.
      If Me._vaterPalette Is Nothing OrElse Me._vaterPalette Is Me Then Return String.Empty
      ' Cached after the first non-blank result. The VaterPalette setter writes this cache on
      ' attach and clears it on detach, which keeps it in step with the current father.
      If String.IsNullOrWhiteSpace(Me._vaterVersandeinheitFormatiert) Then
        Me._vaterVersandeinheitFormatiert = BasicFunctions.FormatVersandeinheit(Me._man, Me._vaterPalette.Versandeinheit)
      End If
      Return Me._vaterVersandeinheitFormatiert
    End Get
    Friend Set(ByVal Value As String)
      Me._vaterVersandeinheitFormatiert = Value
    End Set
  End Property
  Private _palIdFormatiert As String
  '''<summary>PalId der Palette schön formatiert</summary>
  Public Property PalIdFormatiert As String
    Get
      ' Cached the same way: _palId is formatted only while the cache is null or whitespace.
      If String.IsNullOrWhiteSpace(Me._palIdFormatiert) Then
        Me._palIdFormatiert = BasicFunctions.FormatPalettennummer(Me._man, Me._palId)
      End If
      Return Me._palIdFormatiert
    End Get
    Friend Set(ByVal Value As String)
      Me._palIdFormatiert = Value
    End Set
  End Property
  Private _belegJahr As Short
  '''<summary>Belegjahr der Palette</summary>
  Public Property Belegjahr As Short
    Get
      Return Me._belegJahr
    End Get
    Friend Set(ByVal Value As Short)
      ' Write-once while 0. Assigning 0 leaves it open; any assignment after a nonzero year is
      ' stored throws. Clone depends on a new instance starting at 0.
      If Me._belegJahr = 0 Then
        Me._belegJahr = Value
      Else
        Throw New Renlarex.OfficeLine.Shared.OfficeLineException("Invalid assingment - BelegJahr is bereits gesetzt")
      End If
    End Set
  End Property

  Private _collectionKey As String
  Public Property CollectionKey As String Implements Integration.Paletten.IPalette.CollectionKey
    Get
      'nach Balance:
      'Versandeinheit():BelegJahr setzen
      If String.IsNullOrEmpty(Me._collectionKey) Then
        ' The key comes from ToString, "Versandeinheit:Belegjahr"; for example Versandeinheit 123
        ' with Belegjahr 5 gives "123:5". While no Versandeinheit is set ToString is empty, so the
        ' key is rebuilt on every read. After it first becomes non-empty it is frozen, even if
        ' Belegjahr is set later (giving "123:0"). The VaterPalette setter uses this key to add
        ' this palette to and remove it from the father's ChildPaletten.
        Me._collectionKey = Me.ToString
      End If
      Return Me._collectionKey
    End Get
    Set(ByVal Value As String)
      Me._collectionKey = Value
    End Set
  End Property

  Private _lfdNummerInFa As Integer
  Public Property LfdNummerInFA As Integer
    Get
      Return Me._lfdNummerInFa
    End Get
    Set(value As Integer)
      Me._lfdNummerInFa = value
    End Set
  End Property

  Private _istAutoNVE As Boolean
  Public Property IstAutoNVE As Boolean
    Get
      Return Me._istAutoNVE
    End Get
    Set(value As Boolean)
      Me._istAutoNVE = value
    End Set
  End Property

  '*******************
  ' - Eigenschaften *
  '*******************
  Private _vaterPalette As Palette
  ''' <summary>
  ''' Father link of the palette tree. The Friend setter updates both sides of the link: it leaves
  ''' the old father's ChildPaletten, joins the new father's, copies the father's identity into the
  ''' Vater* fields and recalculates the top palette.
  ''' </summary>
  Public Property VaterPalette As Palette
    Get
      Return Me._vaterPalette
    End Get
    Friend Set(ByVal Value As Palette)
      Dim changedToChild As Boolean

      ' The old father is left only when the new value differs. The main palette is captured
      ' before the removal and recalculated after it, so the old tree's sums lose this palette's
      ' share; removal is done by CollectionKey, which must match the key used when the palette
      ' was added.
      If Not Value Is Me._vaterPalette Then
        If Not Me._vaterPalette Is Nothing Then
          'existierender VaterPalle wird verlassen
          Dim tempHauptPal As Palette = Me.HauptPalette

          'Childs bereinigen
          Me._vaterPalette.ChildPaletten.Remove(Me.CollectionKey)
          tempHauptPal.RecalcPhysikalischeGroessen()
        End If
      End If

      ' Detaching clears the father and every copied father field, so
      ' VaterVersandeinheitFormatiert returns empty and VaterPosIndex becomes 0.
      If value Is Nothing Then
        Me._vaterPalette = Nothing
        Me.VaterVersandeinheit = ""
        Me.VaterVersandeinheitFormatiert = ""
        Me.VaterBelegJahr = 0
        Me.VaterPosIndex = 0
      Else
        'VaterPal fehlt sonst eine Abhängigkeit:
        If Not Value.HauptPalette.IstInBestand Then
          '21-01-16: Warum sind alle Mischpaletten in der pal_rvb automatisch im Bestand? 
          'Damit ist leider nicht feststellbar welche Paletten auf welchem Lagerplatz sind, und MOFU kann 
          'angezeigt werden. 
          'Der Bestand sagt in abaOffice "Welche Kartons sind insgesamt in diesem Lagerplatz?"
        End If

        ' The link is set before the index and the main palette are computed, so HauptPalette
        ' below already climbs through the new father.
        Me._vaterPalette = Value

        'Index der Palette unter dem VaterLingo ermitteln
        Dim index As Short
        index = 0
        ' The index is one more than the highest VaterPosIndex among the father's current
        ' children, computed before this palette is added. Children at 1, 2 and 4 give 5, and a
        ' father without children gives 1; gaps left by detached children are not refilled.
        If Me._vaterPalette.ChildPaletten.Count > 0 Then index = Me._vaterPalette.ChildPaletten.Max(Function(p) DirectCast(p, Palette).VaterPosIndex)
        Me.VaterPosIndex = CShort(index + 1)

        ' The father's Versandeinheit and Belegjahr are copied at attach time, and the formatted
        ' text is refreshed here so the cached getter matches the new father.
        Me.VaterVersandeinheit = value.Versandeinheit
        Me.VaterBelegJahr = value.Belegjahr
        Me.VaterVersandeinheitFormatiert = BasicFunctions.FormatVersandeinheit(Me._man, Me.VaterVersandeinheit)

        ' Membership is tested by CollectionKey, so a palette already listed under that key is not
        ' added a second time.
        If Not Me._vaterPalette.ChildPaletten.Contains(Me.CollectionKey) Then
          Me._vaterPalette.ChildPaletten.Add(Me)
        End If

        changedToChild = Me.IstInBestand
        Dim tempIstInBestand As Boolean = Me.HauptPalette.IstInBestand

        ' Only the top of the new tree is recalculated, and BasicFunctions.RefreshFreigabeStatus
        ' is then run on that top palette.
        Me.HauptPalette.RecalcPhysikalischeGroessen()
        BasicFunctions.RefreshFreigabeStatus(Me.HauptPalette)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Starts empty so that RFIDGenerate sees the palette as having no RFID yet; Clear does not reset
  ''' it.
  ''' </summary>
  Private _rfid As String = String.Empty
  Public Property RFID As String
    Get
      Return Me._rfid
    End Get
    Friend Set(value As String)
      Me._rfid = value
    End Set
  End Property

  ''' <summary>
  ''' Starts as Neu. For a palette with children, the getter replaces it with the aggregated value
  ''' on every read.
  ''' </summary>
  Private _freigabeStatus As Integration.abaEnum.abaFREIGABE_STATUS = Integration.abaEnum.abaFREIGABE_STATUS.Neu
  Public Property FreigabeStatus As Integration.abaEnum.abaFREIGABE_STATUS Implements Integration.Paletten.IPalette.FreigabeStatus
    Get
      Dim child As Palette
      Dim rv As Integration.abaEnum.abaFREIGABE_STATUS = Integration.abaEnum.abaFREIGABE_STATUS.Nicht_freigegeben
      ' A palette without children reports its stored status unchanged. Reading
      ' ChildPaletten.Count here creates the lazy child collection.
      If Me.ChildPaletten.Count = 0 Then Return _freigabeStatus
      ' When the palette has its own positions, a stored NachgefordertAngefordert or
      ' NachgefordertFreigegeben takes precedence over the children.
      If Me.Positionen.Count > 0 And (Me._freigabeStatus = Integration.abaEnum.abaFREIGABE_STATUS.NachgefordertAngefordert Or Me._freigabeStatus = Integration.abaEnum.abaFREIGABE_STATUS.NachgefordertFreigegeben) Then
        Return _freigabeStatus
      End If

      If Me.ChildPaletten.Count > 0 Then
        For Each child In Me.ChildPaletten
          ' Children are read in collection order, and rv takes each child's status until it
          ' becomes one of the two Nachgefordert values, after which it no longer changes. The
          ' result is therefore the first Nachgefordert status among the children, or otherwise
          ' the last child's status. Children Neu, NachgefordertAngefordert, Neu give
          ' NachgefordertAngefordert; children Neu, Nicht_freigegeben give Nicht_freigegeben. Each
          ' child's status is aggregated the same way.
          If (Not rv = Integration.abaEnum.abaFREIGABE_STATUS.NachgefordertAngefordert) And (Not rv = Integration.abaEnum.abaFREIGABE_STATUS.NachgefordertFreigegeben) Then
            rv = child.FreigabeStatus
          End If
        Next
      End If

      ' Because the aggregate is written back to the field, a value assigned earlier is replaced
      ' on the next read of a palette that has children.
      _freigabeStatus = rv
      Return _freigabeStatus
    End Get
    Set(ByVal Value As Integration.abaEnum.abaFREIGABE_STATUS)
      Me._freigabeStatus = Value
    End Set
  End Property

  Private _lagerPlatzId As Integer
  Public Property LagerplatzID As Integer Implements Integration.Paletten.IPalette.LagerplatzID
    Get
      Return Me._lagerPlatzId
    End Get
    Set(ByVal Value As Integer)
      Dim pal As Palette
      ' The storage location is pushed recursively to every child already in the collection;
      ' children attached later keep their own value until it is set again. _childPaletten is
      ' checked directly so that setting the id does not create an empty collection.
      Me._lagerPlatzId = Value
      If Not Me._childPaletten Is Nothing Then
        For Each pal In Me._childPaletten
          pal.LagerplatzID = Value
        Next
      End If
    End Set
  End Property

  Private _lagerPlatzIdOld As Integer
  Public Property LagerPlatzIdOld As Integer
    Get
      Return Me._lagerPlatzIdOld
    End Get
    Friend Set(value As Integer)
      Me._lagerPlatzIdOld = value
    End Set
  End Property

  Private _bewegungsId As Integer
  Public Property BewegungsId As Integer
    Get
      Return Me._bewegungsId
    End Get
    Set(value As Integer)
      Me._bewegungsId = value
    End Set
  End Property

  Private _prodAuftragNummer As Integer
  Public Property ProdAuftragNummer As Integer Implements Integration.Paletten.IPalette.ProdAuftragNummer
    Get
      Return Me._prodAuftragNummer
    End Get
    Set(ByVal Value As Integer)
      Me._prodAuftragNummer = Value
    End Set
  End Property

  Private _childPaletten As PalettenCollection
  Public Property ChildPaletten As PalettenCollection
    Get
      ' Created on first read, with this palette as owner and the shared Errors. Reading Count on
      ' a leaf palette therefore creates an empty collection, so setters that must not allocate
      ' test _childPaletten instead.
      If Me._childPaletten Is Nothing Then Me._childPaletten = New PalettenCollection(Me._man, Me, Me.Errors)
      Return Me._childPaletten
    End Get
    Friend Set(ByVal Value As PalettenCollection)
      Me._childPaletten = Value
    End Set
  End Property

  '*******************
  ' Stammdaten      *
  '*******************

  Private _ladungstraeger As Ladungstraeger
  ''' <summary>Repräsentiert den Palettenträger.</summary>
  ''' <remarks>Die Menge des Palettenträgers beläuft sich auf einen </remarks>
  Public Property Ladungstraeger As Ladungstraeger
    Get
      Return Me._ladungstraeger
    End Get
    Set(ByVal value As Ladungstraeger)
      ' Assigning the same instance does nothing. A new non-null carrier immediately has its
      ' Anzahl refreshed by RecalcLadungstraeger. Assigning Nothing triggers no recalculation, so
      ' sizes and weights keep their values until the next RecalcPhysikalischeGroessen.
      If Object.ReferenceEquals(Me._ladungstraeger, value) Then Return
      Me._ladungstraeger = value
      If Me._ladungstraeger IsNot Nothing Then Me.RecalcLadungstraeger()
    End Set
  End Property

  Private _lagentrenner As LadungstraegerCollection
  Public Property Lagentrenner As LadungstraegerCollection
    Get
      ' Never returns Nothing: a missing collection, including one cleared by Clear or set to
      ' Nothing, is replaced by a new empty one on read.
      If Me._lagentrenner Is Nothing Then Me._lagentrenner = New LadungstraegerCollection()
      Return Me._lagentrenner
    End Get
    Set(ByVal value As LadungstraegerCollection)
      If Object.ReferenceEquals(Me._lagentrenner, value) Then Return
      Me._lagentrenner = value
      ' Only a non-empty new collection triggers RecalcLagentrenner.
      If Me._lagentrenner IsNot Nothing AndAlso Me._lagentrenner.Count > 0 Then Me.RecalcLagentrenner()
    End Set
  End Property

  ''' <summary>Flag ob die Palette mit dem jeweiligen Gewicht und der Positionen auf Lager ist</summary>
  Private _istInBestand As Boolean
  ''' <summary>Flag ob die Palette mit dem jeweiligen Gewicht und der Positionen auf Lager ist</summary>
  Public Property IstInBestand As Boolean Implements Integration.Paletten.IPalette.IstInBestand
    Get
      Dim child As Palette
      ' Short cut: a leaf palette whose flag is false reports false without looking at its
      ' positions. Otherwise the flag is recomputed and stored: true as soon as one own position
      ' has MengeBasis above 0, then true if any child reports stock, and false otherwise. A flag
      ' set to true on a palette with no quantity in its positions or children therefore reads
      ' back as false.
      If Not Me._istInBestand And Me.ChildPaletten.Count = 0 Then Return Me._istInBestand
      Dim hatBestand As Boolean = False
      Dim _position As PalettePosition
      For Each _position In Me.Positionen
        hatBestand = hatBestand Or _position.MengeBasis > 0
        If hatBestand Then
          Me._istInBestand = True
          Return Me._istInBestand
        End If
      Next

      If Me.ChildPaletten.Count > 0 Then
        For Each child In Me.ChildPaletten
          hatBestand = hatBestand Or child.IstInBestand
          If hatBestand Then
            Me._istInBestand = True
            Return Me._istInBestand
          End If
        Next

      End If

      Me._istInBestand = False
      Return Me._istInBestand
    End Get
    Set(ByVal Value As Boolean)
      ' The setter writes the flag to every existing child recursively. For a palette with
      ' children or a true flag, the getter recomputes from the contents, so an assigned value
      ' lasts only until the next read finds otherwise.
      Me._istInBestand = Value

      Dim pal As Palette
      If Not Me._childPaletten Is Nothing Then
        For Each pal In Me._childPaletten
          pal.IstInBestand = Value
        Next
      End If
    End Set
  End Property

  Private _nettogewicht As Decimal
  ''' <summary>
  ''' Summe der Nettogewichte aller Positionen der Palette, und aller ChildPaletten
  ''' </summary>
  Public Property Nettogewicht As Decimal
    Get
      Return Me._nettogewicht
    End Get
    Friend Set(ByVal Value As Decimal)
      Me._nettogewicht = Value
    End Set
  End Property
  Private _istNettogewichtManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetGewichte() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstNettogewichtManuell As Boolean
    Get
      Return Me._istNettogewichtManuell
    End Get
  End Property
  ''' <summary>
  ''' Rekursive Berechnung des NettoGewichtes anhand der Positionen und Child-Paletten
  ''' </summary>
  Friend Function NettogewichtMust() As Decimal
    ' Adds each own position's Nettogewicht and each direct child's stored Nettogewicht. Children
    ' are not recalculated here, so they must be current already; Recalc ensures this by handling
    ' children before the parent. For example, positions of 300 and 200 plus a child holding 150
    ' give 650.
    Dim _Result As Decimal = 0
    Dim pos As PalettePosition
    For Each pos In Me.Positionen
      _Result += pos.Nettogewicht
    Next
    Dim pal As Palette
    For Each pal In Me.ChildPaletten
      _Result += pal.Nettogewicht
    Next
    Return _Result
  End Function


  Private _bruttogewicht As Decimal
  ''' <summary>
  ''' Summe der Bruttogewichte aller Positionen der Palette, und aller ChildPaletten
  ''' </summary>
  Public Property Bruttogewicht As Decimal
    Get
      Return Me._bruttogewicht
    End Get
    Friend Set(ByVal Value As Decimal)
      Me._bruttogewicht = Value
    End Set
  End Property
  Private _istBruttogewichtManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetGewichte() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstBruttogewichtManuell As Boolean
    Get
      Return Me._istBruttogewichtManuell
    End Get
  End Property
  ''' <summary>
  ''' Rekursive Berechnung des BruttoGewichtes anhand der Positionen und Child-Paletten
  ''' </summary>
  Friend Function BruttogewichtMust() As Decimal
    ' Starts from the load carrier's own weight (0 without a carrier), then adds the positions'
    ' Bruttogewicht and each direct child's stored Bruttogewicht; children are read, not
    ' recalculated.
    Dim _Result As Decimal = 0
    If Not Me.Ladungstraeger Is Nothing Then _Result = Me.Ladungstraeger.Gewicht
    Dim pos As PalettePosition
    For Each pos In Me.Positionen
      _Result += pos.Bruttogewicht
    Next
    Dim pal As Palette
    For Each pal In Me.ChildPaletten
      _Result += pal.Bruttogewicht
    Next

    If Not Me.Lagentrenner Is Nothing Then
      Dim l As Ladungstraeger
      Dim _anz As Integer
      ' Separators add weight only if their type is Lage and their Gewicht is positive. The count
      ' depends on Berechnungsart: ProKartonLage multiplies each position's AnzahlLagen by
      ' AnzahlFaktor, ProKarton uses AnzahlFaktor once, and any other kind counts 0. Positions
      ' with 3 and 2 layers, AnzahlFaktor 1 and Gewicht 0.5 give a count of 5 and add 2.5.
      For Each l In Me.Lagentrenner
        'Hier nur Ladungstraeger vom typ "Lage"        
        If Not l Is Nothing AndAlso l.Typ = Integration.Paletten.PalettenEnum.Ladungstraegertyp.Lage Then
          'Nur Ladungsträger mit Gewicht aufsummieren, sonst ist es i.d.R. ein Fussbodenträger (Printer), 
          '  welcher ohne Bezug auf Gewicht metrologische Wirkung hat
          If l.Gewicht > 0 Then
            _anz = 0
            If l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKartonLage Then
              For Each pos In Me.Positionen
                _anz += pos.AnzahlLagen * l.AnzahlFaktor
              Next

            ElseIf l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKarton Then
              _anz += 1 * l.AnzahlFaktor

            End If

            ' Computing the weight also writes the count back to the separator's Anzahl, so this
            ' function changes Lagentrenner items as a side effect.
            If Not l.Anzahl = _anz Then
              l.Anzahl = _anz
            End If
            _Result += (_anz * l.Gewicht)
          End If
        End If
      Next l
    End If

    Return _Result
  End Function
  Private _taragewicht As Decimal
  ''' <summary>
  ''' Summe der Taragewichte aller Positionen der Palette, und aller ChildPaletten
  ''' </summary>
  Public Property Taragewicht As Decimal
    Get
      Return Me._taragewicht
    End Get
    Friend Set(ByVal Value As Decimal)
      Me._taragewicht = Value
    End Set
  End Property
  Private _istTaragewichtManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetGewichte() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstTaragewichtManuell As Boolean
    Get
      Return Me._istTaragewichtManuell
    End Get
  End Property
  '''<summary>Tabellwert "Taragewicht" der Palette</summary>
  ''' <remarks>Dazu gehört die K-Anzahl und das Bruttogewicht!</remarks>
  Friend Function TaragewichtMust() As Decimal
    Dim _Result As Decimal
    ' Tara is taken from the stored Bruttogewicht and Nettogewicht, not from the Must functions,
    ' so RecalcGewicht has to update both first; manual values are used as they are. Brutto 520
    ' and netto 500 give 20.
    _Result = Me.Bruttogewicht - Me.Nettogewicht
    Return _Result
  End Function

  ''' <summary>
  ''' Written by recalcAnzahlLagen, SetLagen and Clear; read-only from outside.
  ''' </summary>
  Private _anzahlLagen As Integer
  ''' <summary>Anzahl der Lagen der Palette</summary>
  Public ReadOnly Property AnzahlLagen As Integer Implements Integration.Paletten.IPalette.AnzahlLagen
    Get
      Return Me._anzahlLagen
    End Get
  End Property
  Private _istAnzahlLagenManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetLagen() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstAnzahlLagenManuell As Boolean
    Get
      Return Me._istAnzahlLagenManuell
    End Get
  End Property

  Private _anzahlIEKartonProLage As Integer
  ''' <summary>
  ''' Anzahl der Stück der kleinsten Einheit pro Lage.
  ''' </summary>
  Public ReadOnly Property AnzahlIEKartonProLage As Integer Implements Integration.Paletten.IPalette.AnzahlIEKartonProLage
    Get
      Return Me._anzahlIEKartonProLage
    End Get
  End Property
  Private _istAnzahlIEKartonProLageManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetLagen() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstAnzahlIEKartonProLageManuell As Boolean
    Get
      Return Me._istAnzahlIEKartonProLageManuell
    End Get
  End Property

  ''' <summary>
  ''' Height, width and length are written only by the private recalc methods, SetLaengenmasse and
  ''' Clear.
  ''' </summary>
  Private _hoehe As Decimal
  '''<summary>Höhe der Palette</summary>
  Public ReadOnly Property Hoehe As Decimal Implements Integration.Paletten.IPalette.Hoehe
    Get
      Return Me._hoehe
    End Get
  End Property
  Private _istHoeheManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetLaengenmasse() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstHoeheManuell As Boolean
    Get
      Return Me._istHoeheManuell
    End Get
  End Property

  Private _laenge As Decimal
  '''<summary>Länge der Palette</summary>
  Public ReadOnly Property Laenge As Decimal Implements Integration.Paletten.IPalette.Laenge
    Get
      Return Me._laenge
    End Get
  End Property
  Private _istLaengeManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetLaengenmasse() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstLaengeManuell As Boolean
    Get
      Return Me._istLaengeManuell
    End Get
  End Property

  Private _breite As Decimal
  '''<summary>Breite der Palette</summary>
  Public ReadOnly Property Breite As Decimal Implements Integration.Paletten.IPalette.Breite
    Get
      Return Me._breite
    End Get
  End Property
  Private _istBreiteManuell As Boolean
  ''' <summary>
  ''' Gibt an, ob eine manuelle Nachbearbeitung durch den Anwender vorliegt.
  ''' Kann nur durch SetLaengenmasse() gesetzt werden.
  ''' </summary>
  Public ReadOnly Property IstBreiteManuell As Boolean
    Get
      Return Me._istBreiteManuell
    End Get
  End Property

  '*******************
  ' Bool            *
  '*******************
  ''' <summary>Hierarchisch das Oberste Palettenobjekt einer Palette (_VaterPal = null)</summary>
  Public ReadOnly Property HauptPalette As Palette
    Get
      ' The walk starts at this palette, so a palette without a father is its own main palette.
      Dim hp As Palette = Me

      'steigt solange in die Hierarchie nach oben, bis die Abbruchbedingung erfüllt ist.
      While hp.VaterPalette IsNot Nothing
        hp = hp.VaterPalette
      End While

      Return hp
    End Get
  End Property

  Public ReadOnly Property IstMischpalette As Boolean Implements Integration.Paletten.IPalette.IstMischpalette
    Get
      ' Counts only this palette's own positions with MengeBasis above 0, not child palettes. More
      ' than one such position makes it a mixed palette: quantities 10, 0 and 5 count 2 and give
      ' True, while a single filled position gives False.
      Dim _anzPosMit As Integer = 0
      For Each _pos As Integration.Paletten.IPalettePosition In Me.Positionen
        If _pos.MengeBasis > 0 Then _anzPosMit += 1
      Next
      Return (_anzPosMit > 1)
    End Get
  End Property

  Private _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
  Public ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo Implements Integration.Paletten.IPalette.Errors
    Get
      If Me._errors Is Nothing Then Me._errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
      ' The instance from the constructor is shared with positions created by AddPosition and with
      ' the child collection, so their errors collect here.
      Return Me._errors
    End Get
  End Property

  Private _positionen As PalettePositionenCollection
  Public ReadOnly Property Positionen As PalettePositionenCollection
    Get
      ' Created on first read with this palette as owner.
      If Me._positionen Is Nothing Then Me._positionen = New PalettePositionenCollection(Me)
      Return Me._positionen
    End Get
  End Property

  Private _userProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
  Public Property UserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection Implements Integration.Paletten.IPalette.UserProperties
    Get
      ' Loaded lazily from the Mandant's UserDefinedFieldManager. Clone and CopyValues index the
      ' target's collection with the source's field names, so both collections must come from this
      ' same definition.
      If Me._userProperties Is Nothing Then Me._userProperties = Me._man.UserDefinedFieldManager.GetUserDefinedFields("abaPalette")
      Return Me._userProperties
    End Get
    Friend Set(ByVal value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
      Me._userProperties = value
    End Set
  End Property

  Public Property UserDefinedProperty(ByVal name As String) As Object Implements Integration.Paletten.IPalette.UserDefinedProperty
    Get
      Dim value As Object = DBNull.Value
      ' Lookup failures, such as an unknown field name, are suppressed. p then stays Nothing, and
      ' the getter returns DBNull.Value instead of throwing.
      On Error Resume Next
      Dim p As Renlarex.OfficeLine.Engine.UserDefinedField = Me.UserProperties(name)
      On Error GoTo 0
      If p IsNot Nothing Then
        value = p.Value
      End If
      Return value
    End Get
    Set(ByVal value As Object)
      ' Suppresses failures the same way, so assigning to an unknown field name has no effect.
      On Error Resume Next
      Dim p As Renlarex.OfficeLine.Engine.UserDefinedField = Me.UserProperties(name)
      On Error GoTo 0
      If p IsNot Nothing Then
        p.Value = value
      End If
    End Set
  End Property

#End Region 'Member


#Region "Methoden"
  ''' <summary>
  ''' Full bottom-up recalculation. Own positions are recalculated first when withPos is True, then
  ''' every child with the same flag, then carrier and separator counts, and finally this palette's
  ''' own sums. The order matters because the sums read stored values from positions and children.
  ''' Passing False skips position recalculation at every level.
  ''' </summary>
  Public Sub Recalc(Optional ByVal withPos As Boolean = True)
    'Rekursive Aufrufe - erstmal an dieser Stelle Derweilen!<<
    'Neuberechnungen der Attribute VOR den PalettenPositionen, 
    '...um auch Ableitungen der GewichtsGrößen zu synchronisieren.
    If withPos Then
      For Each pos As PalettePosition In Me.Positionen
        pos.Recalc()
      Next pos
    End If
    For Each pal As Palette In Me.ChildPaletten
      'Rekursiver Aufruf
      pal.Recalc(withPos)
    Next pal

    If Me._ladungstraeger IsNot Nothing Then
      Me.RecalcLadungstraeger()
    End If
    If Me._lagentrenner IsNot Nothing Then
      Me.RecalcLagentrenner()
    End If

    Me.RecalcPhysikalischeGroessen()
  End Sub

  ''' <summary>
  ''' Fixed order: weights, dimensions, layer counts, then volume and derived figures.
  ''' RecalcZusatzmasse reads the dimensions computed just before it.
  ''' </summary>
  Public Sub RecalcPhysikalischeGroessen()
    Me.RecalcGewicht()
    Me.RecalcLaengenmasse()
    Me.RecalcLagen()
    Me.RecalcZusatzmasse()
  End Sub
  Public Sub RecalcZusatzmasse()
    ' Volume is recomputed when any of Hoehe, Breite or Laenge is nonzero, and CalculateVolumen
    ' stores it in Volumen itself. When all three are zero, Volumen and the figures derived from
    ' it keep their previous values.
    If Not (Me._hoehe = 0 AndAlso Me._breite = 0) OrElse Me._laenge <> 0 Then
      Me.CalculateVolumen(Me.Hoehe, Me.Breite, Me.Laenge)
    End If
    ' Raumgewicht depends only on Volumen, not on any weight of the palette.
    If Me.Volumen <> 0 Then
      Me.Raumgewicht = Me.CalculateRaumgewicht(Me.Volumen)
    End If
    If Me.Breite <> 0 OrElse Me.Laenge <> 0 Then
      Me.Lademmeter = Me.CalculateLademeter(Me.Breite, Me.Laenge)
    End If
  End Sub
  Public Function CalculateLademeter(ByVal value As Decimal, ByVal Value2 As Decimal) As Decimal
    Dim _result As Decimal
    ' Multiplies the two dimensions, divides by 2.4 and then by 10 ^ 4. For example, 1200 and 800
    ' give 960000 / 2.4 = 400000, and then 400000 / 10000 = 40. Dividing by 2.4 and by 10 ^ 4
    ' produces Double values, so CDec converts back to Decimal.
    _result = CDec((value * Value2) / 2.4)
    _result = CDec(_result / (10 ^ 4))
    Return _result
  End Function
  Public Function CalculateVolumen(ByVal value1 As Decimal, ByVal value2 As Decimal, ByVal valu3 As Decimal) As Decimal
    Dim _result As Decimal
    ' Takes the product of the three values and divides by 10 ^ 6, storing the result in Volumen
    ' before returning it. For example, 1200 × 800 × 1000 = 960000000 gives 960.
    _result = ((value1 * value2) * valu3)
    Me.Volumen = CDec(_result / (10 ^ 6))
    Return Me.Volumen
  End Function
  Public Function CalculateRaumgewicht(ByVal value1 As Decimal) As Decimal
    Dim _result As Decimal
    ' 150 times the volume, divided by 10 ^ 6; a Volumen of 960 gives 144000 / 1000000 = 0.144.
    _result = 150 * value1
    _result = CDec(_result / (10 ^ 6))

    Return _result
  End Function
  Public Sub RecalcGewicht()
    ' Each weight is recomputed only if it is not flagged manual. Brutto and netto come before
    ' tara because TaragewichtMust subtracts their stored values.
    If Not Me.IstBruttogewichtManuell Then Me.Bruttogewicht = Me.BruttogewichtMust
    If Not Me.IstNettogewichtManuell Then Me.Nettogewicht = Me.NettogewichtMust
    If Not Me.IstTaragewichtManuell Then Me.Taragewicht = Me.TaragewichtMust
  End Sub
  Public Sub RecalcLaengenmasse()
    ' Each dimension is handled on its own: a manual one is kept while the others are recomputed.
    If Not Me.IstHoeheManuell Then Me.recalcHoehe()
    If Not Me.IstBreiteManuell Then Me.recalcBreite()
    If Not Me.IstLaengeManuell Then Me.recalcLaenge()
  End Sub
  Public Sub RecalcLagen()
    ' A layer count set through SetLagen is kept until ResetLagen clears its flag.
    If Not Me.IstAnzahlLagenManuell Then Me.recalcAnzahlLagen()
    If Not Me.IstAnzahlIEKartonProLageManuell Then Me.recalcAnzahlIEKartonProLage()
  End Sub

  Private Sub recalcAnzahlLagen()
    ' Adds AnzahlLagen over own positions and the stored AnzahlLagen of direct children; a total
    ' of 0, as on an empty palette, becomes 1. Positions with 3 and 2 layers and one child with 4
    ' give 9.
    Dim _result As Integer = 0

    For Each p As PalettePosition In Me.Positionen
      _result += p.AnzahlLagen
    Next

    For Each pal As Palette In Me.ChildPaletten
      _result += pal.AnzahlLagen
    Next

    If _result = 0 Then _result = 1

    Me._anzahlLagen = _result
  End Sub

  Private Sub recalcAnzahlIEKartonProLage()
    ' Same summation for cartons per layer, with the same minimum of 1.
    Dim _result As Integer = 0

    For Each p As PalettePosition In Me.Positionen
      _result += p.AnzahlIEKartonProLage
    Next

    For Each pal As Palette In Me.ChildPaletten
      _result += pal.AnzahlIEKartonProLage
    Next

    If _result = 0 Then _result = 1

    Me._anzahlIEKartonProLage = _result
  End Sub

  Private Sub recalcHoehe()
    Dim _result As Decimal
    _result = 0
    Dim _pal_Hoehe As Decimal
    _pal_Hoehe = 0
    Dim _pal_Wandhoehe As Decimal
    _pal_Wandhoehe = 0
    Dim _positionssummeHoehe As Decimal
    _positionssummeHoehe = 0
    Dim _positionssummeTrennerHoehe As Decimal
    _positionssummeTrennerHoehe = 0
    Dim _positionssummeFussboden As Decimal
    _positionssummeFussboden = 0

    Try
      ' Load height: each position contributes AnzahlLagen × LageHoehe, so 4 layers of 150 give
      ' 600.
      For Each pos As PalettePosition In Me.Positionen
        _positionssummeHoehe = (_positionssummeHoehe + (pos.AnzahlLagen * pos.LageHoehe))
      Next

      'Lagentrenner ermitteln
      If Not Me.Lagentrenner Is Nothing Then
        Dim l As Ladungstraeger
        ' A ProKartonLage separator adds its Hoehe once per layer of every position. If its
        ' WandHoehe exceeds a position's LageHoehe, the difference is also added per layer. A
        ' ProKarton separator adds its Hoehe once. With 4 layers of 150 and a separator of Hoehe 2
        ' and WandHoehe 160, this adds 8 and 4 × 10 = 40.
        For Each l In Me.Lagentrenner
          If l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKartonLage Then
            For Each pos As PalettePosition In Me.Positionen
              _positionssummeTrennerHoehe = (_positionssummeTrennerHoehe + (pos.AnzahlLagen * l.Hoehe))
              If l.WandHoehe > pos.LageHoehe Then
                _positionssummeFussboden += (pos.AnzahlLagen * (l.WandHoehe - pos.LageHoehe))
              End If
            Next pos
          ElseIf l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKarton Then
            _positionssummeTrennerHoehe = (_positionssummeTrennerHoehe + (1 * l.Hoehe))
          End If
        Next
      End If

      If Not Me.Ladungstraeger Is Nothing Then
        _pal_Hoehe = Me.Ladungstraeger.Hoehe
        _pal_Wandhoehe = Me.Ladungstraeger.WandHoehe
      End If

      _result = _result + _positionssummeHoehe
      _result = _result + _positionssummeTrennerHoehe
      _result = _result + _positionssummeFussboden

      ' If the carrier's WandHoehe exceeds the summed load, the wall height replaces that sum; the
      ' carrier's own Hoehe is then added. A load of 600 + 8 + 40 = 648 with carrier Hoehe 144 and
      ' WandHoehe 0 gives 792; with WandHoehe 700 it gives 700 + 144 = 844.
      If (_pal_Wandhoehe > _result AndAlso Not Me.Ladungstraeger Is Nothing) Then
        _result = Me.Ladungstraeger.WandHoehe
      End If

      _result = _result + _pal_Hoehe

      Me._hoehe = _result
    Catch ex As Exception
      ' The Catch only rethrows, so on failure _hoehe keeps its old value and the exception
      ' propagates.
      Throw
    End Try
  End Sub
  Private Sub recalcBreite()
    Dim _result As Decimal
    _result = 0
    ' Width is the larger of the carrier's width and the widest separator, or 0 when there is
    ' neither.
    If Not Me.Ladungstraeger Is Nothing Then _result = Me.Ladungstraeger.Breite
    'Lagentrenner ermitteln
    If Me.Lagentrenner.Count > 0 Then
      Dim maxTBreite As Decimal = Me.Lagentrenner.Max(Function(x) x.Breite)
      _result = If(maxTBreite > _result, maxTBreite, _result)
    End If

    Me._breite = _result
  End Sub
  Private Sub recalcLaenge()
    Dim _result As Decimal
    _result = 0
    ' Same maximum rule as recalcBreite, applied to the length.
    If Not Me.Ladungstraeger Is Nothing Then _result = Me.Ladungstraeger.Laenge

    'Lagentrenner ermitteln
    If Me.Lagentrenner.Count > 0 Then
      Dim maxTLaenge As Decimal = Me.Lagentrenner.Max(Function(x) x.Laenge)
      _result = If(maxTLaenge > _result, maxTLaenge, _result)
    End If

    Me._laenge = _result
  End Sub
  ''' <summary>
  ''' Shared by RecalcLadungstraeger and RecalcLagentrenner. While either one runs, a nested call to
  ''' either returns at once, and Finally resets the flag even when an exception propagates.
  ''' </summary>
  Private _recalculating As Boolean
  Public Sub RecalcLadungstraeger()
    If _recalculating Then Return
    _recalculating = True
    Try
      If Me.Ladungstraeger IsNot Nothing Then
        Dim l As Ladungstraeger = Me.Ladungstraeger
        ' Only a carrier of type Palette gets a count. ProKarton sets Anzahl to AnzahlFaktor; the
        ' ProKartonLage branch adds nothing, so Anzahl becomes 0, as it does for any other
        ' calculation kind.
        If l IsNot Nothing AndAlso l.Typ = Integration.Paletten.PalettenEnum.LadungstraegerTyp.Palette Then
          Dim _kartons As Integer = 0
          If l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKartonLage Then
          ElseIf l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKarton Then
            _kartons += 1 * l.AnzahlFaktor
          End If
          If Not l.Anzahl = _kartons Then l.Anzahl = _kartons
        End If
      End If
    Catch ex As Exception
      Throw
    Finally
      _recalculating = False
    End Try
  End Sub

  Public Sub RecalcLagentrenner()
    If _recalculating Then Return
    _recalculating = True
    Try
      If Me.Lagentrenner IsNot Nothing Then
        Dim l As Ladungstraeger
        For Each l In Me.Lagentrenner
          ' Only separators of type Lage are counted, using the same rule as in BruttogewichtMust
          ' but regardless of Gewicht. AnzahlFaktor 2 over positions with 3 and 1 layers gives 8.
          ' Anzahl is written only when it differs.
          If l IsNot Nothing AndAlso l.Typ = Integration.Paletten.PalettenEnum.LadungstraegerTyp.Lage Then
            Dim _kartons As Integer = 0
            If l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKartonLage Then
              For Each pos As PalettePosition In Me.Positionen
                _kartons += pos.AnzahlLagen * l.AnzahlFaktor
              Next
            ElseIf l.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKarton Then
              _kartons += 1 * l.AnzahlFaktor
            End If
            If Not l.Anzahl = _kartons Then l.Anzahl = _kartons
          End If
        Next
      End If
    Catch ex As Exception
      Throw
    Finally
      _recalculating = False
    End Try
  End Sub

  Public Overloads Function Validate(Optional ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg = Nothing, Optional ByVal belegPosition As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition = Nothing) As Boolean
    Try
      ' Holds "problem found" and is inverted on return, so the function returns True when nothing
      ' was reported.
      Dim _result As Boolean = False
      Dim _errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo

      'VERSANDEINHEIt
      Dim _nullVar As Boolean
      ' Versandeinheit, Belegjahr and the check digit are validated only when a Versandeinheit is
      ' present; otherwise validation goes straight to the carrier cleanup.
      _nullVar = (Me._versandeinheit = String.Empty)
      If Not _nullVar Then
        If Info.IsNullOrEmpty(Me.Versandeinheit) Then
          _result = True
          ' Both missing-field errors use number 5011 with resource text 1011 filled in with the
          ' field name, and validation continues so that several errors can be collected.
          Me.Errors.AppendError(5011, StringHelper.ReplaceString(Constants.LoadResString(1011), "Versandeinheit"))
          '"Feldwert '{0}' ist nicht verfügbar. Die Eigenschaft kann daher nicht verändert werden."
        End If

        'Belegjahr
        If Info.IsNullOrEmpty(Me.Belegjahr) Then
          _result = True
          Me.Errors.AppendError(5011, StringHelper.ReplaceString(Constants.LoadResString(1011), "BelegJahr"))
          '"Feldwert '{0}' ist nicht verfügbar. Die Eigenschaft kann daher nicht verändert werden."
        End If

        '[Prüfziffer der Versandeinheit]
        _errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
        ' The check-digit test reports into a fresh local collection, which is passed through
        ' Attach with Errors only when the test fails. If that local collection then holds errors,
        ' the function exits early with the default return value False and skips the carrier
        ' cleanup below.
        If Not BasicFunctions.EANPruefzifferCheck(Me.Versandeinheit, _errors) Then
          _errors.Attach(Me.Errors)
          If _errors.NumberOfErrors > 0 Then
            _result = True
            Exit Function
          End If
        End If
        _errors = Nothing
      End If 'Validate VEZ

      ' Validation also cleans up: a carrier without Kennzeichen is treated as an empty entry and
      ' removed through the property.
      If Not Me._ladungstraeger Is Nothing Then
        If Info.IsNullOrEmpty(Me._ladungstraeger.Kennzeichen) Then
          Me.Ladungstraeger = Nothing
        End If
      End If

      If Not Me._lagentrenner Is Nothing Then
        ' Separators without Kennzeichen are removed while walking backwards, so each removal
        ' leaves the indexes still to be visited unchanged.
        For i As Integer = Me._lagentrenner.Count - 1 To 0 Step -1
          Dim tempTT As Ladungstraeger = DirectCast(Me._lagentrenner(i), Ladungstraeger)
          If Not tempTT Is Nothing Then
            If Info.IsNullOrEmpty(tempTT.Kennzeichen) Then Me._lagentrenner.Remove(tempTT)
          End If
        Next
      End If

      Return Not _result

    Catch ex As Exception
      Throw
    End Try
  End Function

  Public Overrides Function ToString() As String
    ' Produces the key format used by CollectionKey, or an empty string while no Versandeinheit is
    ' set.
    If Not Info.IsNullOrEmpty(Me.Versandeinheit) Then
      Return String.Format("{0}:{1}", Me.Versandeinheit, Me.Belegjahr)
    Else
      Return String.Empty
    End If
  End Function

  Public Function Clone() As Palette
    ' The parameterless Clone is a deep clone.
    Return Me.Clone(True)
  End Function
  Public Function Clone(ByVal deep As Boolean) As Palette
    ' The clone gets the same Mandant but its own new Errors collection, no father and no child
    ' palettes; even a deep clone does not copy children.
    Dim p As New Palette(Me._man, Nothing)
    'Entität füllen
    Me.CopyValues(p)

    'RVB Objekte anpassen
    If Me.Ladungstraeger IsNot Nothing Then
      ' Carriers are cloned with the new palette passed in, and assigning them runs the clone's
      ' setters, which may recalculate counts.
      p.Ladungstraeger = Me.Ladungstraeger.Clone(p)
    End If
    If Me.Lagentrenner IsNot Nothing Then
      p.Lagentrenner = Me.Lagentrenner.Clone(p)
    End If
    ' The order matters here. The Versandeinheit setter derives a PalId, which the plain PalId
    ' setter then replaces with the source's id. The year is accepted because a new palette starts
    ' at 0. Copying CollectionKey explicitly gives the clone the source's frozen key.
    p.Versandeinheit = Me._versandeinheit
    p.Belegjahr = Me._belegJahr
    p.RFID = Me._rfid
    p.PalId = Me.PalId
    p.VaterVersandeinheit = Me.VaterVersandeinheit
    p.VaterBelegJahr = Me.VaterBelegJahr
    p.IstAutoNVE = Me.IstAutoNVE
    p.CollectionKey = Me.CollectionKey

    'ABA2Strukturen befüllen:
    For Each _p As Renlarex.OfficeLine.Engine.UserDefinedField In Me.UserProperties
      p.UserProperties(_p.Name).Value = _p.Value
    Next

    ' A shallow clone ends here, without positions.
    If Not deep Then Return p

    For Each pos As PalettePosition In Me.Positionen
      ' Each position is recreated under the clone with the same StID; AddPosition first gives it
      ' the clone's Versandeinheit and Belegjahr, and CopyTo then fills in the source position's
      ' values.
      Dim pp As PalettePosition = p.AddPosition(pos.StID)
      pos.CopyTo(pp)
    Next

    Return p
  End Function
  Public Sub CopyValues(ByVal palette As Palette)
    ' Copies descriptive, status, address and document fields onto the target; identity, carriers,
    ' positions and children are left to Clone. Reading FreigabeStatus and IstInBestand runs the
    ' source's aggregating getters. The target's IstInBestand and LagerplatzID setters push the
    ' values to any children the target already has.
    palette.ZielLagerplatzId = Me.ZielLagerplatzId
    palette.IstScanVerarbeitet = Me.IstScanVerarbeitet
    palette.IstVerarbeitet2Fertigmeldung = Me.IstVerarbeitet2Fertigmeldung
    palette.LfdNummerInFA = Me.LfdNummerInFA
    palette.Herstellungsdatum = Me.Herstellungsdatum
    palette.HergestelltVon = Me.HergestelltVon
    palette.HergestelltVonBenutzer = Me.HergestelltVonBenutzer
    palette.SperrGrund = Me.SperrGrund
    palette.FreigabeStatus = Me.FreigabeStatus
    palette.Freigabedatum = Me.Freigabedatum
    palette.FreigegebenVon = Me.FreigegebenVon
    palette.Bestellnummer = Me.Bestellnummer
    palette.ProdAuftragNummer = Me.ProdAuftragNummer
    palette.PpsVkVerursacherBelPosId = Me.PpsVkVerursacherBelPosId
    palette.PalettenEtikettenJob = Me.PalettenEtikettenJob
    palette.MaschinenNummer = Me.MaschinenNummer
    palette.SchichtId = Me.SchichtId
    palette.Schichtart = Me.Schichtart
    palette.Schichtnummer = Me.Schichtnummer
    palette.GedrucktDatum = Me.GedrucktDatum
    palette.GescanntDatum = Me.GescanntDatum
    palette.Transporteinheit = Me.Transporteinheit
    'Wieso gibts auf der Palette 2 versch Felder Anbruchpalette? nur fürn Wawi oder ist die Doppelung noch nicht zu Ende gebracht (25-11-2022)
    palette.IstAnbruchPalette = Me.IstAnbruchPalette
    palette.IstGeloescht = Me.IstGeloescht
    palette.IstInBestand = Me.IstInBestand
    palette.LagerplatzID = Me.LagerplatzID
    palette.LetzteInventurBelegId = Me.LetzteInventurBelegId
    palette.Langtext = Me.Langtext
    palette.StatusBearbeiter = Me.StatusBearbeiter
    palette.StatusDatum = Me.StatusDatum
    palette.Aktiv = Me.Aktiv
    palette.IstAutoNVE = Me.IstAutoNVE

    ' Only manual measurements are transferred, through the Set methods so that the target's
    ' manual flags are set as well; non-manual values are left to the target's own recalculation.
    ' The Set methods ignore weights and dimensions of 0 or less, so such manual values are not
    ' carried over.
    If Me.IstBruttogewichtManuell Then palette.SetGewichte(Me.Bruttogewicht, Integration.abaEnum.Gewichtsangaben.Bruttogewicht)
    If Me.IstNettogewichtManuell Then palette.SetGewichte(Me.Nettogewicht, Integration.abaEnum.Gewichtsangaben.Nettogewicht)
    If Me.IstTaragewichtManuell Then palette.SetGewichte(Me.Taragewicht, Integration.abaEnum.Gewichtsangaben.Taragewicht)

    If Me.IstLaengeManuell Then palette.SetLaengenmasse(Me.Laenge, Integration.abaEnum.Massangaben.Laenge)
    If Me.IstBreiteManuell Then palette.SetLaengenmasse(Me.Breite, Integration.abaEnum.Massangaben.Breite)
    If Me.IstHoeheManuell Then palette.SetLaengenmasse(Me.Hoehe, Integration.abaEnum.Massangaben.Hoehe)

    ' SetLagen has no range check, so manual layer counts carry over whatever their value.
    If Me.IstAnzahlLagenManuell Then palette.SetLagen(Me.AnzahlLagen, Integration.abaEnum.Lagenangaben.AnzahlLagen)
    If Me.IstAnzahlIEKartonProLageManuell Then palette.SetLagen(Me.AnzahlIEKartonProLage, Integration.abaEnum.Lagenangaben.AnzahlIEKartonProLage)

    palette.KundeAdressNummer = Me.KundeAdressNummer
    palette.Kunde = Me.Kunde
    palette.KundeAnrede = Me.KundeAnrede
    palette.KundeName1 = Me.KundeName1
    palette.KundeName2 = Me.KundeName2
    palette.KundeZusatz = Me.KundeZusatz
    palette.KundeILN = Me.KundeILN
    palette.KundeMatchcode = Me.KundeMatchcode
    palette.KundeStrasse = Me.KundeStrasse
    palette.KundeLand = Me.KundeLand
    palette.KundePlz = Me.KundePlz
    palette.KundeOrt = Me.KundeOrt
    palette.LieferantAdressNummer = Me.LieferantAdressNummer
    palette.Lieferant = Me.Lieferant
    palette.LieferantAnrede = Me.LieferantAnrede
    palette.LieferantName1 = Me.LieferantName1
    palette.LieferantName2 = Me.LieferantName2
    palette.LieferantZusatz = Me.LieferantZusatz
    palette.LieferantILN = Me.LieferantILN
    palette.LieferantMatchcode = Me.LieferantMatchcode
    palette.LieferantStrasse = Me.LieferantStrasse
    palette.LieferantLand = Me.LieferantLand
    palette.LieferantPlz = Me.LieferantPlz
    palette.LieferantOrt = Me.LieferantOrt
    palette.GUID = Me.GUID

    palette.BelIdEk = Me.BelIdEk
    palette.BelegnummerEk = Me.BelegnummerEk
    palette.VorIdEk = Me.VorIdEk
    palette.BelIdVk = Me.BelIdVk
    palette.BelegnummerVk = Me.BelegnummerVk
    palette.VorIdVk = Me.VorIdVk

    palette.EntityStateNew = Me.EntityStateNew

    'ABA2Strukturen befüllen:

    For Each _p As Renlarex.OfficeLine.Engine.UserDefinedField In Me.UserProperties
      ' Field values are copied by name into the target's user fields.
      palette.UserProperties(_p.Name).Value = _p.Value
    Next
  End Sub
  Public Sub Clear()
    ' Resets contents and descriptive fields but not identity. Versandeinheit, Belegjahr, PalId,
    ' RFID, CollectionKey and the formatted caches keep their values, so the write-once setters
    ' stay closed.
    Me.Positionen.Clear()
    Me._ladungstraeger = Nothing 'we wissen nur, dass wir nichts wissen
    Me._lagentrenner = Nothing
    Me.Herstellungsdatum = Nothing
    Me.HergestelltVon = String.Empty
    Me.HergestelltVonBenutzer = String.Empty
    ' After Clear the status is NachgefordertFreigegeben, not the Neu that a new instance starts
    ' with.
    Me.FreigabeStatus = Integration.abaEnum.abaFREIGABE_STATUS.NachgefordertFreigegeben 'als Defaultwert
    Me.Freigabedatum = Nothing
    Me.FreigegebenVon = String.Empty
    Me.Bestellnummer = String.Empty
    Me.ProdAuftragNummer = Nothing
    Me._ppsVkVerursacherBelPosId = Nothing
    Me.PalettenEtikettenJob = Nothing
    Me.MaschinenNummer = String.Empty
    Me.ZielLagerplatzId = Nothing
    Me.SchichtId = Nothing
    Me.Schichtart = Nothing
    Me.Schichtnummer = Nothing
    ' Measurements are cleared through their fields together with their manual flags, so the next
    ' recalculation recomputes all of them.
    Me._nettogewicht = Nothing 'unbekannt
    Me._istNettogewichtManuell = False
    Me._bruttogewicht = Nothing 'unbekannt
    Me._istBruttogewichtManuell = False
    Me._taragewicht = Nothing             'unbekannt
    Me._istTaragewichtManuell = False
    Me._hoehe = Nothing            'unbekannt
    Me._istHoeheManuell = False
    Me._breite = Nothing            'unbekannt
    Me._istBreiteManuell = False
    Me._laenge = Nothing            'unbekannt
    Me._istLaengeManuell = False
    Me._anzahlLagen = Nothing
    Me._istAnzahlLagenManuell = False
    Me._anzahlIEKartonProLage = Nothing
    Me._istAnzahlIEKartonProLageManuell = False
    Me.GedrucktDatum = Nothing
    Me.GescanntDatum = Nothing
    Me.Transporteinheit = String.Empty
    Me.SperrGrund = Nothing
    Me.IstAnbruchPalette = False            'Flag ob die Palette als Anbruchpalette gedruckt wurde
    Me.IstScanVerarbeitet = False           'Flag ob die Palette schon verarbeitet wurde
    Me.IstVerarbeitet2Fertigmeldung = False  'Flag ob die Palette schon Fertigmeldung durchlaufen hat
    Me.IstGeloescht = False                 'Flag ob die Palette gelöscht wurde
    ' Stock flag and storage location are reset through their fields, so no setter propagation
    ' reaches the children; the children are removed a few lines below anyway.
    Me._istInBestand = False                'Flag ob die Palette mit dem jeweiligen Gewicht und der Positionen auf Lager ist
    Me._lagerPlatzId = Nothing             'unbekannt; alternativ:muss _istInBestand sein
    Me.LetzteInventurBelegId = Nothing
    Me.KundeAdressNummer = Nothing
    Me.Kunde = String.Empty
    Me.KundeAnrede = String.Empty
    Me.KundeName1 = String.Empty
    Me.KundeName2 = String.Empty
    Me.KundeZusatz = String.Empty
    Me.KundeILN = String.Empty
    Me.KundeMatchcode = String.Empty
    Me.KundeStrasse = String.Empty
    Me.KundeLand = String.Empty
    Me.KundePlz = String.Empty
    Me.KundeOrt = String.Empty
    Me.LieferantAdressNummer = Nothing
    Me.Lieferant = String.Empty
    Me.LieferantAnrede = String.Empty
    Me.LieferantName1 = String.Empty
    Me.LieferantName2 = String.Empty
    Me.LieferantZusatz = String.Empty
    Me.LieferantILN = String.Empty
    Me.LieferantMatchcode = String.Empty
    Me.LieferantStrasse = String.Empty
    Me.LieferantLand = String.Empty
    Me.LieferantPlz = String.Empty
    Me.LieferantOrt = String.Empty
    Me.VorIdEk = Nothing 'unbekannt
    Me.BelIdEk = Nothing
    Me.BelegnummerEk = ""
    Me.VorIdVk = Nothing 'unbekannt
    Me.BelIdVk = Nothing
    Me.BelegnummerVk = ""
    Me.VaterVersandeinheit = ""
    Me.VaterBelegJahr = Nothing 'jeweilige Versandeinheit unbekannt
    ' The existing child collection is emptied rather than replaced. Unlike the VaterPalette
    ' setter, dropping the father link through the field touches neither the former father's
    ' ChildPaletten nor any recalculation, and VaterPosIndex is left as it is.
    If Not Me._childPaletten Is Nothing Then Me._childPaletten.Clear()
    Me._vaterPalette = Nothing 'Kein HauptVaterObjekt, da VaterLingo unbekannt
    Me._lfdNummerInFa = 0
    Me.Langtext = String.Empty
    Me.StatusBearbeiter = String.Empty
    Me.Aktiv = True
    Me.GUID = String.Empty

    For Each p As Renlarex.OfficeLine.Engine.UserDefinedField In Me.UserProperties
      ' The user field collection is kept, but each value is set to DBNull.Value.
      p.Value = DBNull.Value
    Next

    ' The next read of GarritixProperties creates a new empty bag.
    Me._garritixProperties = Nothing

  End Sub
  Public Overloads Function Equals(ByVal pal As Palette) As Boolean
    '1. UserDefFieldProperties PrÜfen

    'Wenn eine Eigenschaft nicht übereinstimmt, ist alles ander irrelevant
    For Each udef As Renlarex.OfficeLine.Engine.UserDefinedField In Me.UserProperties
      ' Compares by value, starting with the user fields: values are matched by field name and
      ' compared through ToString, and a Nothing on only one side counts as a difference.
      ' Positions, carrier and separators follow. Identity, weights and status fields are not
      ' compared.
      If Not udef.Value Is Nothing AndAlso Not pal.UserProperties(udef.Name).Value Is Nothing Then
        If udef.Value.ToString <> pal.UserProperties(udef.Name).Value.ToString Then Return False
      End If
      If udef.Value Is Nothing AndAlso Not pal.UserProperties(udef.Name).Value Is Nothing Then Return False
      If Not udef.Value Is Nothing AndAlso pal.UserProperties(udef.Name).Value Is Nothing Then Return False
    Next

    If Me.Positionen.Count <> pal.Positionen.Count Then Return False
    If Not Me.Positionen.Equals(pal.Positionen) Then Return False

    '3. LadungsträgerVergleich
    If Not Me.Ladungstraeger Is Nothing AndAlso Not pal.Ladungstraeger Is Nothing Then
      ' Carriers and separators match when both are Nothing, differ when only one is Nothing, and
      ' are otherwise decided by their own Equals.
      If Not Me.Ladungstraeger.Equals(pal.Ladungstraeger) Then Return False
    ElseIf Me.Ladungstraeger Is Nothing AndAlso pal.Ladungstraeger Is Nothing Then
    Else
      Return False
    End If

    If Not Me.Lagentrenner Is Nothing AndAlso Not pal.Lagentrenner Is Nothing Then
      If Not Me.Lagentrenner.Equals(pal.Lagentrenner) Then Return False
    ElseIf Me.Lagentrenner Is Nothing AndAlso pal.Lagentrenner Is Nothing Then
    Else
      Return False
    End If


    Return True
  End Function
#End Region 'Methoden

#Region "Interface"

  ''' <summary>
  ''' Initializes a new instance of the <see cref="Palette" /> class.
  ''' </summary>
  ''' 
  ''' <param name="man">Target Mandant</param>
  Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
    MyBase.New()

    ' A Mandant is required. A missing errors collection is replaced by a new one, so Errors
    ' cannot be Nothing afterwards.
    If man Is Nothing Then Throw New ArgumentNullException("man")
    Me._man = man
    Me._errors = errors
    If Me._errors Is Nothing Then Me._errors = New Renlarex.OfficeLine.Shared.ApplicationStateInfo
  End Sub
  Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant)
    ' Overload without errors; the cast selects the two-argument constructor, which then creates a
    ' new errors collection.
    Me.New(man, CType(Nothing, Renlarex.OfficeLine.Shared.ApplicationStateInfo))
  End Sub
  Public Function AddPosition(ByVal stId As Integer) As PalettePosition
    ' The new position takes Versandeinheit and Belegjahr as they are now, so identity should be
    ' set before positions are added. A positive stId is used as given; otherwise the next value
    ' after Positionen.MaxStID is used, so 3 gives 4.
    Dim newPosition As New PalettePosition(Me._man, Me.Errors)
    newPosition.Versandeinheit = Me.Versandeinheit
    newPosition.Belegjahr = Me.Belegjahr
    newPosition.ParentPalette = Me

    If stId > 0 Then
      newPosition.StID = stId
    Else
      newPosition.StID = Me.Positionen.MaxStID + 1
    End If

    Me.Positionen.Add(newPosition)
    Return newPosition
  End Function
  Public Sub CalcLfdNummerInCharge()
    Dim key As String
    ' Draws running numbers only for charges that have none yet (0 or less), so repeated calls
    ' keep existing numbers. The per-charge counter is keyed by the charge alone, and the
    ' per-article counter by Artikelnummer::AuspraegungID::Charge; article A1, variant 2 and
    ' charge C7 give "A1::2::C7". Each call to GetChargenTan draws one number.
    For Each p As PalettePosition In Me.Positionen
      For Each ch As Charge In p.Chargen
        key = String.Format("{0}::{1}::{2}", p.Artikelnummer, p.AuspraegungID, ch.Charge)
        If Not ch.LfdNummerInCharge > 0 Then
          ch.LfdNummerInCharge = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetChargenTan(Me._man, String.Format("{0}{1}", "abaPalChNr:=", ch.Charge), 1)
        End If
        If Not ch.LfdNummerInArtikelCharge > 0 Then
          ch.LfdNummerInArtikelCharge = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetChargenTan(Me._man, String.Format("{0}{1}", "abaPalArtChNr:=", key), 1)
        End If
      Next
    Next
  End Sub
  Public Sub CalcLfdNummerInFertigungsauftrag()
    ' Runs only for a positive production order number. Unlike the charge numbers, each call draws
    ' a new number and replaces the stored one.
    If Me.ProdAuftragNummer > 0 Then
      Me._lfdNummerInFa = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetPalettenTan(Me._man, String.Format("{0}{1}", "abaPalLfdNrFA:=", Me.ProdAuftragNummer), 1)
    End If
  End Sub
  Public Sub RFIDGenerate()
    ' Does nothing when an RFID is already present. Otherwise the RFID helper builds one from
    ' PalId, so PalId has to be set first; its errors go to Errors.
    If Not Info.IsNullOrEmpty(Me.RFID) Then Return
    Dim rf As New RFID
    Me._rfid = rf.GetRFID_SSCC96(Me._man, Me.PalId, Me.Errors)
  End Sub
  Public Sub ResetMenge()
    ' Recursive: own positions first, then every child palette.
    For Each p As PalettePosition In Me.Positionen
      p.ResetMenge()
    Next

    For Each c As Palette In Me.ChildPaletten
      c.ResetMenge()
    Next
  End Sub
  Public Sub Merge(ByVal palPos As PalettePosition)
    ' Only positions with this palette's own Versandeinheit and Belegjahr are supported; any other
    ' identity throws NotImplementedException.
    If Not (palPos.Versandeinheit = Me.Versandeinheit And palPos.Belegjahr = Me.Belegjahr) Then Throw New NotImplementedException("Not implemented for foreign positionen")
    ' The first own position with the same StID absorbs the incoming one through ToLagerPosition
    ' and Collis. If none matches, a new position with that StID is added and filled by CopyTo.
    For Each pos As PalettePosition In Me.Positionen
      If pos.StID = palPos.StID Then
        pos.Merge(palPos.ToLagerPosition(), palPos.Collis)
        Return
      End If
    Next


    'neue Palettenposition zur Palette addieren, evtl. Chargen auffüllen
    Dim _newPos As PalettePosition = Me.AddPosition(palPos.StID)
    palPos.CopyTo(_newPos)
  End Sub
  Public Sub Merge(ByVal pal As Palette)
    ' Merges the positions one at a time. A position with a different identity throws at that
    ' point, after the earlier positions have already been merged.
    For Each pos As PalettePosition In pal.Positionen
      Me.Merge(pos)
    Next
  End Sub
#End Region  '
#Region "Interfacebedingungen"

  Private ReadOnly Property Integration_Paletten_IPalette_Belegjahr As Short Implements Integration.Paletten.IPalette.Belegjahr
    Get
      ' The explicit interface members from here on forward to the public members, several of them
      ' read-only through the interface.
      Return Me.Belegjahr
    End Get
  End Property
  Private ReadOnly Property Integration_Paletten_IPalette_HauptPalette As Integration.Paletten.IPalette Implements Integration.Paletten.IPalette.HauptPalette
    Get
      Return Me.HauptPalette
    End Get
  End Property

  Private ReadOnly Property Integration_Paletten_IPalette_PalId As Integer Implements Integration.Paletten.IPalette.PalId
    Get
      Return Me.PalId
    End Get
  End Property

  Private ReadOnly Property Integration_Paletten_IPalette_Positionen As Integration.Paletten.PalettePositionenCollectionBase Implements Integration.Paletten.IPalette.Positionen
    Get
      Return Me.Positionen
    End Get
  End Property
  Private ReadOnly Property Integration_Paletten_IPalette_VaterPalette As Integration.Paletten.IPalette Implements Integration.Paletten.IPalette.VaterPalette
    Get
      Return Me.VaterPalette
    End Get
  End Property

  ''' <summary>
  ''' Belegjahr der VaterPalette, falls vorhanden; 
  ''' ansonsten "wahres VaterPalette"-Belegjahr identisch zu Me
  ''' </summary>
  Private ReadOnly Property Integration_Paletten_IPalette_VaterBelegjahr As Short Implements Integration.Paletten.IPalette.VaterBelegjahr
    Get
      Return Me.VaterBelegJahr
    End Get
  End Property
  ''' <summary>
  ''' Versandeinheit der derzeitigen VaterPalette, falls vorhanden; 
  ''' ansonsten "wahrer VaterPalette" identisch zu Me
  ''' </summary>
  Private ReadOnly Property Integration_Paletten_IPalette_VaterVersandeinheit As String Implements Integration.Paletten.IPalette.VaterVersandeinheit
    Get
      Return Me.VaterVersandeinheit
    End Get
  End Property

  Private ReadOnly Property Integration_Paletten_IPalette_childPaletten As Integration.Paletten.PalettenCollectionBase Implements Integration.Paletten.IPalette.ChildPaletten
    Get
      Return Me.ChildPaletten
    End Get
  End Property

  Public Function Clone1(ByVal deep As Boolean) As Integration.Paletten.IPalette Implements Integration.Paletten.IPalette.Clone
    ' The interface Clone forwards the caller's deep flag unchanged.
    Return Me.Clone(deep)
  End Function

  Public Sub ResetMenge1() Implements Integration.Paletten.IPalette.ResetMenge
    Me.ResetMenge()
  End Sub

  Private _garritixProperties As Renlarex.OfficeLine.Shared.ParameterBag
  Public ReadOnly Property GarritixProperties As Renlarex.OfficeLine.Shared.ParameterBag Implements Integration.Paletten.IPalette.GarritixProperties
    Get
      ' Created empty on first read; Clear sets it back to Nothing.
      If Me._garritixProperties Is Nothing Then Me._garritixProperties = New Renlarex.OfficeLine.Shared.ParameterBag
      Return Me._garritixProperties
    End Get
  End Property
  Private Property Integration_Paletten_IPalette_GescanntDatum As Date Implements Integration.Paletten.IPalette.GescanntDatum
    Get
      Return Me.GescanntDatum
    End Get
    Set(value As Date)
      Me.GescanntDatum = value
    End Set
  End Property

  Private Property Integration_Paletten_IPalette_IstScanVerarbeitet As Boolean Implements Integration.Paletten.IPalette.IstScanVerarbeitet
    Get
      Return Me.IstScanVerarbeitet
    End Get
    Set(value As Boolean)
      Me.IstScanVerarbeitet = value
    End Set
  End Property

  Private Property Integration_Paletten_IPalette_IstVerarbeitet2Fertigmeldung As Boolean Implements Integration.Paletten.IPalette.IstVerarbeitet2Fertigmeldung
    Get
      Return Me.IstVerarbeitet2Fertigmeldung
    End Get
    Set(value As Boolean)
      Me.IstVerarbeitet2Fertigmeldung = value
    End Set
  End Property

  Private Property Integration_Paletten_IPalette_Ladungstraeger As Integration.Paletten.ILadungstraeger Implements Integration.Paletten.IPalette.Ladungstraeger
    Get
      Return Me.Ladungstraeger
    End Get
    Set(value As Integration.Paletten.ILadungstraeger)
      ' DirectCast requires the concrete Ladungstraeger type, so any other ILadungstraeger
      ' implementation throws InvalidCastException. Assignment goes through the public setter,
      ' including its recalculation.
      Me.Ladungstraeger = DirectCast(value, Ladungstraeger)
    End Set
  End Property

  Private Property Integration_Paletten_IPalette_Lagentrenner As Integration.Paletten.LadungstraegerCollectionBase Implements Integration.Paletten.IPalette.Lagentrenner
    Get
      Return Me.Lagentrenner
    End Get
    Set(value As Integration.Paletten.LadungstraegerCollectionBase)
      ' Same cast rule for the separator collection, which then goes through the public setter and
      ' its recalculation for non-empty collections.
      Me.Lagentrenner = DirectCast(value, LadungstraegerCollection)
    End Set
  End Property

  Public Function ToPalPosReferenceCollection(Optional ByVal sortPaletten As abaEnumPal.PalettenPosRefSortEnum = abaEnumPal.PalettenPosRefSortEnum.None) As PalettePosReferenceCollection
    ' Builds one combined reference collection from own positions only, merging each position's
    ' references, which are built with sort order None.
    Dim result As New PalettePosReferenceCollection
    For Each pos As PalettePosition In Me.Positionen
      result.Merge(pos.ToPalPosReferenceCollection(abaEnumPal.PalettenPosRefSortEnum.None), True)
    Next
    Return result
  End Function

  Public Function GetLadungstraegerCollection(ByVal mitChildPaletten As Boolean) As LadungstraegerCollection
    ' Collects the carrier if its type is Palette, and every Lage separator with its Anzahl
    ' refreshed as in RecalcLagentrenner. When asked, the same is done recursively for each child
    ' and merged in. Unlike BruttogewichtMust, separators without weight are included, and Anzahl
    ' is updated on the original separator objects.
    Dim result As New LadungstraegerCollection

    Dim lt As Ladungstraeger = Me.Ladungstraeger
    If lt IsNot Nothing AndAlso lt.Typ = Integration.Paletten.PalettenEnum.LadungstraegerTyp.Palette Then
      result.Merge(lt)
    End If

    If Not Me.Lagentrenner Is Nothing Then
      For Each lt In Me.Lagentrenner
        If lt IsNot Nothing AndAlso lt.Typ = Integration.Paletten.PalettenEnum.LadungstraegerTyp.Lage Then
          Dim _kartons As Integer = 0
          If lt.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKartonLage Then
            '_kartons muss über AnzahlLagen gehen:
            For Each pos As PalettePosition In Me.Positionen
              _kartons += pos.AnzahlLagen * lt.AnzahlFaktor
            Next
          ElseIf lt.Berechnungsart = Integration.Paletten.PalettenEnum.LadungstraegerBerechnungsart.ProKarton Then
            _kartons += 1 * lt.AnzahlFaktor
          End If
          If Not lt.Anzahl = _kartons Then lt.Anzahl = _kartons
          result.Add(lt)
        End If
      Next
    End If
    If mitChildPaletten Then
      For Each cp As Palette In Me.ChildPaletten
        Dim _childResult As LadungstraegerCollection = cp.GetLadungstraegerCollection(mitChildPaletten)
        result.Merge(_childResult)
      Next
    End If
    Return result
  End Function

  Public Sub SetGewichte(ByVal value As Decimal, ByVal gewichtsangabe As Integration.abaEnum.Gewichtsangaben) Implements Integration.Paletten.IPalette.SetGewichte
    ' Only values above 0 are accepted; an accepted value is stored and flagged manual so
    ' RecalcGewicht keeps it. Setting brutto by hand does not update tara at once; the next
    ' RecalcGewicht derives tara from the stored brutto unless tara is manual too.
    Select Case gewichtsangabe
      Case Integration.abaEnum.Gewichtsangaben.Bruttogewicht
        If value > 0 Then
          Me.Bruttogewicht = value
          Me._istBruttogewichtManuell = True
        End If
      Case Integration.abaEnum.Gewichtsangaben.Nettogewicht
        If value > 0 Then
          Me.Nettogewicht = value
          Me._istNettogewichtManuell = True
        End If
      Case Integration.abaEnum.Gewichtsangaben.Taragewicht
        If value > 0 Then
          Me.Taragewicht = value
          Me._istTaragewichtManuell = True
        End If
    End Select
  End Sub

  Public Sub ResetGewichte() Implements Integration.Paletten.IPalette.ResetGewichte
    ' Only clears the flags; the stored weights stay until the next RecalcGewicht replaces them.
    Me._istBruttogewichtManuell = False
    Me._istNettogewichtManuell = False
    Me._istTaragewichtManuell = False
  End Sub
  Public Sub ResetLagen() Implements Integration.Paletten.IPalette.ResetLagen
    ' Only clears the flags; the counts are recomputed by the next RecalcLagen.
    Me._istAnzahlLagenManuell = False
    Me._istAnzahlIEKartonProLageManuell = False
  End Sub
  Public Sub SetLaengenmasse(ByVal value As Decimal, ByVal massangabe As Integration.abaEnum.Massangaben) Implements Integration.Paletten.IPalette.SetLaengenmasse
    ' Same rule as SetGewichte for the three dimensions: values above 0 are stored and flagged
    ' manual. Volumen and the related figures follow only on the next RecalcZusatzmasse.
    Select Case massangabe
      Case Integration.abaEnum.Massangaben.Breite
        If value > 0 Then
          Me._breite = value
          Me._istBreiteManuell = True
        End If
      Case Integration.abaEnum.Massangaben.Hoehe
        If value > 0 Then
          Me._hoehe = value
          Me._istHoeheManuell = True
        End If
      Case Integration.abaEnum.Massangaben.Laenge
        If value > 0 Then
          Me._laenge = value
          Me._istLaengeManuell = True
        End If
    End Select
  End Sub

  Public Sub SetLagen(ByVal anzahlLagen As Integer, ByVal lagenangabe As Integration.abaEnum.Lagenangaben) Implements Integration.Paletten.IPalette.SetLagen
    ' No range check: any value, including 0 or a negative number, is stored and flagged manual,
    ' which bypasses the minimum of 1 used by the recalculation.
    Select Case lagenangabe
      Case Integration.abaEnum.Lagenangaben.AnzahlLagen
        Me._anzahlLagen = anzahlLagen
        Me._istAnzahlLagenManuell = True
      Case Integration.abaEnum.Lagenangaben.AnzahlIEKartonProLage
        Me._anzahlIEKartonProLage = anzahlLagen
        Me._istAnzahlIEKartonProLageManuell = True
    End Select
  End Sub
  Public Sub ResetLaengenmasse() Implements Integration.Paletten.IPalette.ResetLaengenmasse
    ' Only clears the flags; the dimensions are recomputed by the next RecalcLaengenmasse.
    Me._istLaengeManuell = False
    Me._istHoeheManuell = False
    Me._istBreiteManuell = False
  End Sub
  Public Overloads Function Equals1(ByVal palette As Integration.Paletten.IPalette) As Boolean Implements Integration.Paletten.IPalette.equals
    ' Casts to the concrete Palette, so any other IPalette implementation throws
    ' InvalidCastException.
    Return Me.Equals(DirectCast(palette, Palette))
  End Function
  Private ReadOnly Property Integration_Paletten_IPalette_IstAnbruchPalette As Boolean Implements Integration.Paletten.IPalette.IstAnbruchPalette
    Get
      Return Me.IstAnbruchPalette
    End Get
  End Property
  Private ReadOnly Property Integration_Paletten_IPalette_Bruttogewicht As Decimal Implements Integration.Paletten.IPalette.Bruttogewicht
    Get
      Return Me.Bruttogewicht
    End Get
  End Property
  Private ReadOnly Property Integration_Paletten_IPalette_Nettogewicht As Decimal Implements Integration.Paletten.IPalette.Nettogewicht
    Get
      Return Me.Nettogewicht
    End Get
  End Property
  Private ReadOnly Property Integration_Paletten_IPalette_Taragewicht As Decimal Implements Integration.Paletten.IPalette.Taragewicht
    Get
      Return Me.Taragewicht
    End Get
  End Property


#End Region

#Region "Metrologie"
  ''' <summary>
  ''' Written by CalculateVolumen. Lademmeter and Raumgewicht are written by RecalcZusatzmasse,
  ''' which replaces any value assigned through these setters once the dimensions or the volume are
  ''' nonzero.
  ''' </summary>
  Private _Volumen As Decimal
  Public Property Volumen As Decimal
    Get
      Return Me._Volumen
    End Get
    Set(value As Decimal)
      Me._Volumen = value
    End Set
  End Property

  Private _Lademmeter As Decimal
  Public Property Lademmeter As Decimal
    Get
      Return Me._Lademmeter
    End Get
    Set(value As Decimal)
      Me._Lademmeter = value
    End Set
  End Property

  Private _Raumgewicht As Decimal
  Public Property Raumgewicht As Decimal
    Get
      Return Me._Raumgewicht
    End Get
    Set(value As Decimal)
      Me._Raumgewicht = value
    End Set
  End Property
#End Region

End Class
