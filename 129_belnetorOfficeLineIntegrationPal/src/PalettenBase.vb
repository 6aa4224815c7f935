' The base collections, enums and behaviour settings of the pallet manager that the interfaces of this folder name and
' no folder defines (019 implements the interfaces and derives its collections from these).
Imports System.Collections.ObjectModel

''' <summary>Pallets keyed by Versandeinheit and Belegjahr (PalettenKey).</summary>
Public Class PalettenCollectionBase
    Inherits KeyedCollection(Of String, IPalette)

    Public Shared Function PalettenKey(versandeinheit As String, belegJahr As Short) As String
        Return versandeinheit & "|" & belegJahr
    End Function

    Protected Overrides Function GetKeyForItem(item As IPalette) As String
        Return PalettenKey(item.Versandeinheit, item.Belegjahr)
    End Function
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
        LagerBuchen = 16
        Keine = 0
        Zugang = 1
        Abgang = 2
        Umbuchung = 3
    End Enum

    ''' <summary>Kind of a load carrier line (values as belnetor.RENROZO.Paletten.Ladungstraegertyp of 026).</summary>
    Public Enum Ladungstraegertyp
        Ladungstraeger = 0
        Lagentrenner = 1
    End Enum

    ''' <summary>How the number of load carriers is worked out (values as 026's LadungstraegerBerechnungsart).</summary>
    Public Enum LadungstraegerBerechnungsart
        AnzahlProPalette = 0
        AnzahlProLage = 1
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
    End Enum

End Class
