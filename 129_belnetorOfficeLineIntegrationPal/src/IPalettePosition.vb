Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' One article line on a pallet, addressed by Versandeinheit, Belegjahr and StID. Quantities,
''' weights, batches, serial numbers and collis belong to this line.
''' </summary>
Public Interface IPalettePosition

    ' -------------------------------------------------------------------------------------------------
    ' Eigenschaften
    ' -------------------------------------------------------------------------------------------------
#Region "Eigenschaften"

    '' <summary>
    '' Palettenid
    '' </summary>
    ReadOnly Property Versandeinheit() As String

    '' <summary>
    '' Belegjahr
    '' </summary>
    ReadOnly Property Belegjahr() As Short

    '' <summary>
    '' Positions ID
    '' </summary>
    ReadOnly Property StID() As Integer

    '' <summary>
    '' Stuecklisten ID des Vaterteiles
    '' </summary>
    ReadOnly Property ReferenzStID() As Integer

    '' <summary>
    '' Wird hier auf die BelPosId referenziert
    '' Die Beleg-Positions-ID für neue Paletten-/Beleg-Positionen
    '' </summary>
    Property ReferenzBelPosStID() As Integer
    

    '' <summary>
    '' Stuecklistentyp
    '' </summary>
    Property StuecklistenTyp() As Short


    ''' <summary>
    ''' CollectionKey für normale (external) Collectionverarbeitung
    ''' </summary>
    ''' <remarks></remarks>
    Property GUID As String

    '' <summary>
    '' CollectionKey für normale Collectionverarbeitung
    '' </summary>
    Property CollectionKey() As String

    '' <summary>
    '' Artikelnummer
    '' </summary>
    Property Artikelnummer() As String

    ''' <summary>
    ''' Artikelauspraegung
    ''' </summary>
    Property AuspraegungID As Integer

    '' <summary>
    '' Bezeichnung 1
    '' </summary>
    Property Bezeichnung1() As String

    '' <summary>
    '' Bezeichnung 2
    '' </summary>
    Property Bezeichnung2() As String

    '' <summary>
    '' Mengenart (mengenneutral, menge, taragewicht, nettogewicht, bruttogewicht)
    '' </summary>
    Property Mengeart() As Short

    '' <summary>
    '' Mengeart (int), beim Zugriff auf Menge, Bruttogewicht, Nettogewicht, Taragewicht wird gerundet(Mengennks), daher werden die foglenden Props angeboten
    '' </summary>
    ReadOnly Property Menge() As Decimal

    ''' <summary>
    ''' Quantity in the base unit, whose unit is MengeBasisEinheit, while Menge is in Mengeneinheit.
    ''' Callers that convert must keep both in step.
    ''' </summary>
    ReadOnly Property MengeBasis() As Decimal
    ReadOnly Property Mengeneinheit() As String
    ReadOnly Property MengeBasisEinheit() As String
    ''' <summary>
    ''' Quantity counted in trade units, kept apart from Menge and MengeBasis.
    ''' </summary>
    ReadOnly Property MengeHandelseinheiten() As Decimal


    ''' <summary>
    ''' Number of decimal places for the base quantity.
    ''' </summary>
    ReadOnly Property MengeBasisNKS() As Short

    ''' <summary>
    ''' Decimal places for stock quantities and for sales quantities respectively. The base, stock
    ''' and sales figures can differ, so round with the one that matches the unit in use.
    ''' </summary>
    ReadOnly Property MengeLagerNks() As Short
    ReadOnly Property MengeVKNKS() As Short

    ''' <summary>
    ''' Bruttogewicht
    ''' </summary>
    ReadOnly Property Bruttogewicht As Decimal

    ''' <summary>
    ''' Nettogewicht
    ''' </summary>
    ReadOnly Property Nettogewicht As Decimal

    ''' <summary>
    ''' Taragewicht
    ''' </summary>
    ReadOnly Property Taragewicht As Decimal

    ''' <summary>
    ''' gefüllte Collection mit Chargeninfo (Abgabecharge, nicht Eingang/Zugangscharge)
    ''' </summary>
    ReadOnly Property Chargen As ChargenCollection

    ''' <summary>
    ''' liste mit Seriennummern
    ''' </summary>
    Property Seriennummern As SeriennummernEintragCollection

    ''' <summary>
    ''' Collis bezogen auf die Menge des Lagerplatzes
    ''' </summary>
    ReadOnly Property Collis As ColliCollection

    ''' <summary>
    ''' Verweis zur ParentPalette
    ''' </summary>
    Property ParentPalette() As IPalette
#End Region


    ' -------------------------------------------------------------------------------------------------
    ' UserProperties
    ' -------------------------------------------------------------------------------------------------
#Region "UserProperties"
    ''' <summary>
    ''' UserProperties 
    ''' </summary>
    Property UserProperties() As UserDefinedFieldCollection

    ''' <summary>
    ''' Liefert den Wert eines UserDefined Properties
    ''' </summary>
    ''' <param name="name">Name des Property</param>
    ''' <returns>Wert des Properties</returns>
    ''' <remarks></remarks>
    ''' <history>
    '''   27.08.2008	created
    ''' </history>
    Default Property UserDefinedProperty(ByVal name As String) As Object
#End Region

#Region "ZielBeleg"

    ''' <summary>
    ''' Ziel-Fa-Beleg ID
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>Created 30.01.2013</history>
    Property ZielFaBelID() As Integer

    ''' <summary>
    ''' Ziel-Fa-Beleg-Pos ID
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>Created 30.01.2013</history>
    Property ZielFaBelPosID() As Integer
#End Region

#Region "Methoden"

    ''' <summary>
    ''' Builds a stock position from this pallet position, the opposite direction to SetMenge.
    ''' </summary>
    Function ToLagerPosition() As LagerPosition
    ''' <summary>
    ''' Übernimmt die Menge einer LagerPosition in die Menge dieser PalettePosition
    ''' BruttoGewicht, Nettogewicht, Taragewicht, Chargen und Collis werden kontextorientiert verarbeitet
    ''' </summary>
    ''' <param name="collis">gültig wenn mit Collis gearbeitet wird besondere Crux VK (Mengenart: ME mit ME-Faktor > 1)</param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 01.07.2012 Created
    ''' 17.07.2012 added Collis
    ''' </history>
    Sub SetMenge(ByVal lagerPos As LagerPosition, ByVal collis As ColliCollection)

    ''' <summary>
    ''' Kopiert die Eigenschaften dieser Palettenposition nach palPos
    ''' </summary>
    ''' <param name="palPos"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 20.08.2012 Created
    ''' </history>
    Overloads Sub CopyTo(ByVal palPos As IPalettePosition)
    ''' <summary>
    ''' Copies into an existing palPos instead of returning a new object, so palPos must be an
    ''' instance. deepCopy chooses the copy depth.
    ''' </summary>
    Overloads Sub CopyTo(ByVal palPos As IPalettePosition, ByVal deepCopy As Boolean)

    '' <summary>
    '' Clears the quantity of this position together with its batches, serial numbers and collis
    '' </summary>
    Sub ResetMenge()

#End Region

#Region "Properties"
    ''' <summary>
    ''' Errors (reserviert für Laufzeitfehler)
    ''' </summary>
    ReadOnly Property Errors() As ApplicationStateInfo

#End Region
End Interface
