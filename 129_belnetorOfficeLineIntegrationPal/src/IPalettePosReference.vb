Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

''' <summary>
''' Reference to goods booked on a pallet position. It carries the batch, serial numbers, storage
''' place and movement from which the remaining position is determined.
''' </summary>
Public Interface IPalettePosReference

    ''' <summary>
    '''  Versandeinheit
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property Versandeinheit As String


    ''' <summary>
    '''  Belegjahr
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property BelegJahr As Short

    ''' <summary>
    '''  PositionsID
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property StId As Integer

    ''' <summary>
    '''  Artikelnummer
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property Artikelnummer As String

    ''' <summary>
    '''  AuspraegungID
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property AuspraegungId As Integer


    ''' <summary>
    ''' CollectionKey
    ''' </summary>
    ''' <remarks></remarks>
    Property CollectionKey() As String

    ''' <summary>
    '''  Charge
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property Charge As String

    ''' <summary>
    '''  MHD
    ''' </summary>
    ''' <remarks></remarks>
    Property MHD As DateTime

    ''' <summary>
    '''  SerienNrEintraege der Palette
    ''' </summary>
    ''' <remarks></remarks>
    Property SerienNrEintraege As SeriennummernEintragCollection

    ''' <summary>
    '''  Chargen der Palette
    ''' </summary>
    ''' <remarks></remarks>
    Property Chargen As ChargenEintragCollection

    ''' <summary>
    ''' Lagerplatz der Buchung aus der die Menge stammt
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' 23.12.2010 created
    ''' </history>
    Property PlatzId As Integer

    ''' <summary>
    '''  Bewegungsid (entsprechend der PalettePositionsID)
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' 23.12.2010 created
    ''' </history>
    Property BewegungsId As Integer

    ''' <summary>
    ''' Production date of the referenced goods, kept beside MHD.
    ''' </summary>
    Property HerstellungsDatum As DateTime


    ''' <summary>
    ''' Liefert den Anteil der Charge an der zu verbuchenden Menge
    ''' Basiert auf der Summation der Mengen der Chargen 
    ''' </summary>
    Property ReservedLagerPos As LagerPosition


    ''' <summary>
    ''' Returns an independent reference, so the clone can be changed without touching the original.
    ''' </summary>
    Function Clone() As IPalettePosReference

    ''' <summary>
    ''' Merges item into this reference; mergeBestand chooses whether the stock quantities are
    ''' merged too.
    ''' </summary>
    Sub Merge(ByVal item As IPalettePosReference, ByVal mergeBestand As Boolean)

    ''' <summary>
    ''' Resolves the pallet position in the context of a whole document or of one document position.
    ''' </summary>
    Function GetPalettePosition(man As Mandant, beleg As Beleg) As IPalettePosition
    Function GetPalettePosition(man As Mandant, ByVal belegPosition As BelegPosition) As IPalettePosition
End Interface
