' Declares the pallet import contract. It gets or creates pallets (the latter with a machine
' number), adds positions by article and variant, and registers pallets and positions for import.
' Execute reports success as a Boolean next to Errors.
Imports Renlarex.OfficeLine.Engine

Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared

Public Interface IPalettenManagerImport

#Region "Properties"
    Property Errors() As ApplicationStateInfo
    Property SilentMode As Boolean
    ReadOnly Property PalettenZiel() As PalettenCollectionBase
#End Region

    Function GetPalette(versandeinheit As String, belegjahr As Short) As IPalette

    Function GetNewPalette(versandeinheit As String, belegjahr As Short, machineNummer As Short) As IPalette
    Function AddPosition2Palette(palette As IPalette, artikelnummer As String, auspraegungId As Integer) As IPalettePosition

#Region "Importieren"

    Sub ImportPalette(palette As IPalette)
    Sub ImportPalettePos(palettePos As IPalettePosition)
    Function Execute() As Boolean
#End Region

End Interface
