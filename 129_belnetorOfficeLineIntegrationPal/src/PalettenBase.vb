' The base collections, enums and behaviour settings of the pallet manager that the interfaces of this folder name and
' no folder defines (019 implements the interfaces and derives its collections from these).
Imports System.Collections.ObjectModel

''' <summary>Pallets keyed by their CollectionKey (by default Versandeinheit:Belegjahr, as PalettenKey gives it).</summary>
Public Class PalettenCollectionBase
    Inherits KeyedCollection(Of String, IPalette)

    Public Shared Function PalettenKey(versandeinheit As String, belegJahr As Short) As String
        Return versandeinheit & ":" & belegJahr
    End Function

    Protected Overrides Function GetKeyForItem(item As IPalette) As String
        Return item.CollectionKey
    End Function

    ''' <summary>Files palette under its CollectionKey again after the key changed (019's PalettenManager).</summary>
    Public Sub RefreshCollectionKey(ByVal palette As IPalette)
        If Not Items.Contains(palette) Then Return
        Dim all As New List(Of IPalette)(Items)
        Clear()
        For Each p As IPalette In all
            Add(p)
        Next
    End Sub

    Public Sub New()
    End Sub

    ''' <summary>As 015 and 016 create it: man's pallets belonging to parent (Nothing: none), problems reported to errors; the
    ''' base keeps only the pallets (019's PalettenCollection keeps man, parent and errors).</summary>
    Public Sub New(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal parent As Object, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
    End Sub
End Class

Public Class PalettePositionenCollectionBase
    Inherits List(Of IPalettePosition)
End Class

Public Class PalettePosReferenceCollectionBase
    Inherits List(Of IPalettePosReference)
End Class

Public Class LadungstraegerCollectionBase
    Inherits List(Of ILadungstraeger)

    ''' <summary>A collection of the same kind holding a clone of each load carrier, tied to parentPalette.</summary>
    Public Function Clone(ByVal parentPalette As IPalette) As LadungstraegerCollectionBase
        Dim copy As LadungstraegerCollectionBase = DirectCast(Activator.CreateInstance(Me.GetType()), LadungstraegerCollectionBase)
        For Each lt As ILadungstraeger In Me
            copy.Add(lt.Clone(parentPalette))
        Next
        Return copy
    End Function

    ' Lookup and merging by Kennzeichen, as 019 and 131 (EtikettenConfig.Lagentrenner) use the collection.
    Default Public Overloads ReadOnly Property Item(ByVal kennzeichen As String) As ILadungstraeger
        Get
            Return Find(Function(lt) lt.Kennzeichen = kennzeichen)
        End Get
    End Property

    Public Function ContainsLagentrenner(ByVal kennzeichen As String) As Boolean
        Return FindIndex(Function(lt) lt.Kennzeichen = kennzeichen) >= 0
    End Function

    ''' <summary>Adds lt; a carrier of the same kind and Kennzeichen already here takes over its count instead.</summary>
    Public Sub Merge(ByVal lt As ILadungstraeger)
        Dim own As ILadungstraeger = Find(Function(x) x.Kennzeichen = lt.Kennzeichen AndAlso x.Typ = lt.Typ)
        If own Is Nothing Then
            Add(lt)
            lt.ParentCollection = Me
        Else
            own.Anzahl += lt.Anzahl
        End If
    End Sub

    Public Sub Merge(ByVal carriers As LadungstraegerCollectionBase)
        If carriers Is Nothing Then Return
        For Each lt As ILadungstraeger In carriers.ToArray()
            Merge(lt.Clone())
        Next
    End Sub

    ''' <summary>Called by a carrier before its key changes; the collection finds carriers by Kennzeichen, so nothing is re-keyed.</summary>
    Public Sub RefreshKey(ByVal lt As ILadungstraeger, ByVal newKey As String)
    End Sub
End Class

Public Class PaletteDruckCollectionBase
    Inherits List(Of IPaletteDruck)
End Class

''' <summary>A picking document of the picking manager.</summary>
Public Interface IKomBeleg
    ' the members the MDE picking release (015 MdeBuildKomm, MdeBuildLager, MdeBelegHelper) reads and sets
    Property BelegKennzeichen As String
    Property MdeBelegkennzeichen As String
    Property Standardtext As String
    Property Belegdatum As Date
    ReadOnly Property Belegjahr As Short
    ReadOnly Property BelID As Integer
    Property Bearbeiter As String
    Property A0Empfaenger As String
    ReadOnly Property A0Matchcode As String
    Property Bestellnummer As String
    ReadOnly Property ResultPalette As IPalette
    ReadOnly Property LagerJob As Renlarex.OfficeLine.Wawi.LagerEngine.LagerJob
    ReadOnly Property Errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo
End Interface

Public Class KomBelegeCollectionBase
    Inherits List(Of IKomBeleg)
End Class

''' <summary>How a pallet manager books: stock effect, splitting, whether blocked pallets may be used.</summary>
Public Class BehaviorConfiguration
    Public Property LagerWirkung As PalettenEnum.PalLagerWirkung
    Public Property Split As Boolean
    Public Property GesperrtePalettenZulaessig As Boolean
    ' the further settings 019's BehaviourConfigurationDataProvider fills (abaPalBehaviour columns) and its managers read
    Public Property PalettePruefBestand As PalettenEnum.PalettenBestandCheck
    Public Property OnlineKommisionierungModus As belnetor.OfficeLine.Integration.OnlineKommissionierungModus
    Public Property IstPalettenLagerplatzAktualisieren As Boolean
    Public Property IstVerteiltePalettenZusammenfassen As Boolean
    Public Property IstMengePalettenAenderbar As Boolean
    Public Property NichtVorhandenePalettenZulaessig As Boolean
    Public Property PaletteNegativeMengeZulassig As Boolean
    Public Property IgnoreResetMenge As Boolean
    ''' <summary>Whether a pallet booked out of its parent pallet is detached from it.</summary>
    Public Property RemoveFromVater As Boolean = True
    ''' <summary>True while the manager undoes a booking (between two Reverce calls).</summary>
    Public Property IsReversed As Boolean

    ''' <summary>Switches between booking and undoing a booking: an issue (Abgang) becomes a receipt (Zugang) and back, so the
    ''' undoing gives the quantity back; a move and the other kinds stay.</summary>
    Public Sub Reverce()
        IsReversed = Not IsReversed
        If LagerWirkung = PalettenEnum.PalLagerWirkung.Abgang Then
            LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang
        ElseIf LagerWirkung = PalettenEnum.PalLagerWirkung.Zugang Then
            LagerWirkung = PalettenEnum.PalLagerWirkung.Abgang
        End If
    End Sub
End Class

Public Class PalettenEnum

    ''' <summary>Stock effect of a pallet booking.</summary>
    Public Enum PalLagerWirkung
        ' names of 015: Vk/We the outgoing/incoming effect, KeinLagerPflicht/PalLagerWirkungKeine further names of Keine;
        ' the others own kinds (distinct: 015 switches on UseCONFIGATABACUS/CREATEDEFAULT and on LpNo/LpYes)
        Vk = 2
        We = 1
        KeinLagerPflicht = 0
        PalLagerWirkungKeine = 0
        UseCONFIGATABACUS = 10
        CREATEDEFAULT = 11
        PalLagerWirkungLpNo = 12
        PalLagerWirkungLpYes = 13
        UnknownWirkung = 14
        PalLW_Palette = 15
        ' MdeBuildPpsKorrektur: the missing pallet quantity is used up (taken off the pallet)
        LagerBuchen = Abgang
        Keine = 0
        Zugang = 1
        Abgang = 2
        Umbuchung = 3
        ' names of 019's PalettenManager for the kinds its BehaviourConfigurationDataProvider sets: Bestand books in (target
        ' place), Jahreszugang takes out (source place), jahresZugangMitBestand moves (LgrGo); the rest further names of Keine
        Bestand = Zugang
        Jahreszugang = Abgang
        jahresZugangMitBestand = Umbuchung
        palInEigeneMenge = 7
        ausTerminal = 8
        KeineBuchung = Keine
        kein = Keine
        nichts = Keine
        ' names of 019: booking in and taking out of the inventory, the moved pallet (distinct from abgang/ausTerminal in
        ' PalettenManagerLager); pallet into another quantity, manual correction kept/not kept consistent are kinds of their own
        ZugangEinbuchen = Zugang
        EntnahmeAbbuchen = Abgang
        pal = Umbuchung
        palInAndereMenge = 9
        Konsistent = 10
        Unkonsistent = 11
        ' names of 097: the pallets have no stock effect
        IgnorePalletten = Keine
        Bestandsfortschreibungsfrei = Keine
        ' names of 016 (MDE pallets): booking in / taking out; consumed and BistLif (pallets out of stock) take out
        Einlagern = Zugang
        Auslagern = Abgang
        aoPalErhoeheBestand = Zugang
        aoPalVerringerBestand = Abgang
        Verbraucht = Abgang
        BistLif = Abgang
        ' name of 151: the pallets consumed by a production order's feedback
        Verbrauch = Abgang
    End Enum

    ''' <summary>Whether a booking checks that the pallet is in stock (abaPalBehaviour.PruefPalInBest; values as 026's PalettenBestandCheck).</summary>
    Public Enum PalettenBestandCheck As Short
        KeinePruefung = 0
        Warnung = 1
        Fehler = 2
        Ignorieren = KeinePruefung
        NichtPruefen = KeinePruefung
        IgnoriereUnterschreitung = KeinePruefung
        Warn = Warnung
        Yes = Fehler
        AbbruchWennKeinerDa = Fehler
        ' names of 019: check once per pallet / on every booking
        Einmalig = 7
        Immer = 8
    End Enum

    ''' <summary>Kind of a load carrier line (values as belnetor.RENROZO.Paletten.Ladungstraegertyp of 026).</summary>
    Public Enum Ladungstraegertyp
        Ladungstraeger = 0
        Lagentrenner = 1
        ' further names (019): the pallet's carrier line and the layer line; Beleg: a carrier of the document itself
        Palette = Ladungstraeger
        Paletten = Ladungstraeger
        Ladungstraegerzeile = Ladungstraeger
        Lage = Lagentrenner
        Lagentrennerzeile = Lagentrenner
        Beleg = 2
        ' name of 151 (label job's carrier rows): the layer separator
        Zwischentraeger = Lagentrenner
    End Enum

    ''' <summary>How the number of load carriers is worked out (values as 026's LadungstraegerBerechnungsart).</summary>
    Public Enum LadungstraegerBerechnungsart
        AnzahlProPalette = 0
        AnzahlProLage = 1
        ' names of 019: per carton (of the pallet) and per carton layer
        ProKarton = AnzahlProPalette
        ProKartonLage = AnzahlProLage
        ' names of 019: every X layers (a new separator starts with factor 1), and the cleared carrier's unset mode
        JedeX = AnzahlProLage
        NotSet = -1
        ' names of 151: the carrier counted per pallet, the separators per layer (also those added by code)
        Ladungstraeger = AnzahlProPalette
        Lagentrenner = AnzahlProLage
        HoheitLeer = AnzahlProLage
    End Enum

    ''' <summary>Who caused a load carrier movement.</summary>
    Public Enum AbfLadungstraegerVerursacher
        ' names of 015: MDE-recorded carriers in and out; Undefiniert the automatic ones
        Mde = 1
        MdeAb = 2
        Undefiniert = 0
        Auto = 0
        Lieferant = 1
        Ruecklieferung = 2
        ' names of 019
        Lief = Lieferant
        Rueck = Ruecklieferung
        Rueckgabe = Ruecklieferung
        Automatik = Auto
        Manuell_Lieferant = Lieferant
        Manuell_Rueckmeldung = Ruecklieferung
        ' name of 016 (MDE pallets): the customer's carriers, recorded outgoing by the MDE
        LT_Verursacher_KD_UaP = MdeAb
        ' names of 020: the automatic carriers and the returned ones
        Automatisch = Auto
        Rueckwaerts = Ruecklieferung
        ' names of 140 (print): the supplier's carriers and the own ones given back
        Lieferung = Lieferant
        Eigen = Ruecklieferung
    End Enum

End Class
