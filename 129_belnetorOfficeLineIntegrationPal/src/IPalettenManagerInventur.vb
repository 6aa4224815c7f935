' Declares the inventory-side pallet manager. It looks up pallets and pallet positions by
' Versandeinheit and Belegjahr and maps them to inventory document positions
' (IVBelegePositionenItem) in both directions. AddPalette registers counted positions, and Execute
' and SaveState persist the result, each returning a Boolean.
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data.Entities.Main

Public Interface IPalettenManagerInventur

#Region "Properties"
    Property Errors() As ApplicationStateInfo
    Property SilentMode As Boolean
    ReadOnly Property PalettenPrint() As PalettenCollectionBase
#End Region

    Function GetPalette(versandeinheit As String, belegjahr As Short) As IPalette
    Function GetPaletteStamm(versandeinheit As String, belegjahr As Short) As IPalette

    Function GetPalettePos(versandeinheit As String, belegjahr As Short, stId As Integer) As IPalettePosition

    Function GetPaletten(ivPosItem as IVBelegePositionenItem) as PalettenCollectionBase
    ''' <summary>
    ''' Resolves the inventory position ID from the pallet identity plus the article, since one
    ''' pallet can carry positions for several articles.
    ''' </summary>
    Function GetIVPosId(versandeinheit as String, belegjahr as short, artikel as string) as integer
    Sub AddPalette(palettePos As IPalettePosition, lagerPosition As LagerPosition,ivPosItem as IVBelegePositionenItem)
    Function Execute() As Boolean
    Function SaveState() As Boolean

    Function GetInventurePositionenMitPalette(ByVal versandeinheit as String, ByVal belegjahr as Short) as List(Of IVBelegePositionenItem)

End Interface
