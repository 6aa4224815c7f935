' Declares the contract for a manager that collects picking positions, each tied to a source and a
' destination storage place and optionally to a source pallet position. Callers add positions
' through AddPosition and can set a destination pallet or start a mixed or colli pallet. Execute
' commits the collection, and Errors, CurrentKomBeleg and the booking counters expose the outcome.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared

Public Interface IKomBelegManager

#Region "Properties"
    Property Errors() As ApplicationStateInfo
    ReadOnly Property KomBelege() As KomBelegeCollectionBase
    ReadOnly Property CurrentKomBeleg() As IKomBeleg
    Property SilentMode As Boolean
    ' reported by 019's KomBelegManager while it saves the picking documents (defined by no folder)
    Event Progress As EventHandler(Of belnetor.OfficeLine.Integration.ProgressEventArgs)
    ''' <summary>Saves the picking documents and books their stock movements (saveByWarnings: save despite warnings).</summary>
    Sub Execute(ByVal saveByWarnings As Boolean)
#End Region

#Region "AddPosition(s)"
    ''' <summary>
    ''' The quantity is passed both in the entered unit (menge, mengeneinheit, mengeart) and as
    ''' mengeBasis, so the caller supplies both values instead of one being derived from the other
    ''' at this interface.
    ''' </summary>
    Function AddPosition(artikelnummer As String, auspraegungID As Integer, menge As Decimal, mengeneinheit As String, mengeart As ArtikelMengenart, mengeBasis As Decimal, chargen As ChargenCollection, seriennummern As SeriennummernEintragCollection, collis As ColliCollection,
                         ByVal herkunftsLagerplatzID As Integer, ByVal zielLagerplatzID As Integer, sourcePalPos As IPalettePosition) As IKomBelegPosition
#End Region

#Region "Palette"

    Sub SetDestinationPalette(palette As IPalette)

    Function InitMischpalette(herstellungsdatum As DateTime, empfaenger As String, bestellnummer As String, arbeitsplatz As String, faBelID As Integer) As Boolean

    Function InitColliPalette(artikelnummer As String, auspraegungID As Integer, mengeneinheit As String, mengeart As ArtikelMengenart, lagerpos As LagerPosition, collis As ColliCollection) As IPalettePosition

#End Region

#Region "Split"
    Function SplitPalette(ByVal palettePos As IPalettePosition, ByVal lagerPos As LagerPosition, ByVal resetPalPosMenge As Boolean) As IPalettePosition
#End Region

#Region "Statistik"
    ReadOnly Property AnzahlBuchungenOK() As Integer
    ReadOnly Property AnzahlBuchungenFehlerhaft() As Integer
#End Region

End Interface
