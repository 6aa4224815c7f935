Imports Renlarex.OfficeLine.Engine
imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' A pallet is addressed by Versandeinheit together with Belegjahr. It can have a father pallet and
''' child pallets, and it holds article positions, one load carrier and layer separators.
''' </summary>
Public Interface IPalette

#Region "Eigenschaften"

    '' <summary>
    '' Palettenid
    '' </summary>
    ReadOnly Property Versandeinheit() As String

    '' <summary>
    '' Belegjahr
    '' </summary>
    ReadOnly Property Belegjahr() As Short

    ''' <summary>
    ''' PosID
    ''' </summary>
    ReadOnly Property PalId As Integer

    '' <summary>
    '' GUID
    '' </summary>
    Property GUID() As String

    '' <summary>
    '' CollectionKey
    '' </summary>
    Property CollectionKey() As String

    ''' <summary>
    ''' Ablageort der garritix
    ''' </summary>
    ReadOnly Property GarritixProperties() As Renlarex.OfficeLine.Shared.ParameterBag

    '' <summary>
    '' Herstellungsdatum
    '' </summary>
    Property Herstellungsdatum() As DateTime

    '' <summary>
    '' HergestelltVon (ApplikationsName zBsp. "STAMM", "POSDIR", "PRODUKTIONSMAN")
    '' </summary>
    Property HergestelltVon() As String

    '' <summary>
    '' HergestelltVon Benutzer
    '' </summary>
    Property HergestelltVonBenutzer() As String

    '' <summary>
    '' LagerplatzID
    '' </summary>
    Property LagerplatzID() As Integer

    '' <summary>
    '' IstInBestand
    '' </summary>
    Property IstInBestand() As Boolean

    '' <summary>
    '' IstMischpalette
    '' </summary>
    ReadOnly Property IstMischpalette() As Boolean

    '' <summary>
    '' IstAnbruchPalette
    '' </summary>
    ReadOnly Property IstAnbruchPalette() As Boolean

    ''' <summary>
    ''' Processing flags set from outside: whether the scan is processed and whether the pallet is
    ''' processed for finished-goods reporting.
    ''' </summary>
    Property IstScanVerarbeitet() As Boolean

    Property IstVerarbeitet2Fertigmeldung() As Boolean

    '' <summary>
    '' GescanntDatum
    '' </summary>
    Property GescanntDatum() As DateTime


    '' <summary>
    '' AuftragsNr der Palette (bei Vaterpalette bleibt die PalettenPos (einzige) Auftrangsnr, bei Mischpalette kann diese abweichen)
    '' </summary>
    Property ProdAuftragNummer() As Integer


    '' <summary>
    '' Transporteinheit (ist für die vom Object gekapelte DB_Version standardisiert)
    '' </summary>
    Property Transporteinheit() As String

    '' <summary>
    '' Positionen
    '' </summary>
    ReadOnly Property Positionen() As PalettePositionenCollectionBase
    
    '' <summary>
    '' Vaterpalette (wenn Child, sonst Nothing)
    '' </summary>
    ReadOnly Property VaterPalette() As IPalette


    ''' <summary>
    ''' VaterVersandeinheit
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property VaterVersandeinheit As String

    ''' <summary>
    ''' VaterBelegJahr
    ''' </summary>
    ''' <remarks></remarks>
    ReadOnly Property VaterBelegjahr As Short

    '' <summary>
    '' Hauptpalette (wenn Blattpalette, sonst reurn me)
    '' </summary>
    ReadOnly Property HauptPalette() As IPalette
    
    '' <summary>
    '' Blattpalette (wenn Child, sonst Nothing)
    '' </summary>
    ReadOnly Property ChildPaletten() As PalettenCollectionBase

    '' <summary>
    '' Errors (reserviert für Laufzeitfehler)
    '' </summary>
    ReadOnly Property Errors() As ApplicationStateInfo

    ''' <summary>
    '''  FreigabeStatus
    ''' </summary>
    ''' <remarks></remarks>
    Property FreigabeStatus() As abaEnum.abaFREIGABE_STATUS

    ''' <summary>
    ''' Ladungstraeger
    ''' </summary>
    ''' <remarks></remarks>
    Shadows Property Ladungstraeger() As ILadungstraeger
    ''' <summary>
    ''' Ladungstraeger is a single carrier, while Lagentrenner is a collection, so a pallet can
    ''' carry several kinds of separators.
    ''' </summary>
    Property Lagentrenner() As LadungstraegerCollectionBase

    ''' <summary>
    ''' Bruttogewicht holen
    ''' </summary>
    ReadOnly Property Bruttogewicht() As Decimal


    ''' <summary>
    ''' Nettogewicht holen
    ''' </summary>
    ReadOnly Property Nettogewicht() As Decimal


    ''' <summary>
    ''' Taragewicht holen
    ''' </summary>
    ReadOnly Property Taragewicht() As Decimal

    ''' <summary>
    ''' Palette Laenge
    ''' </summary>
    ReadOnly Property Laenge() As Decimal

    ''' <summary>
    ''' Palette Breite
    ''' </summary>
    ReadOnly Property Breite() As Decimal

    ''' <summary>
    ''' Palette Hoehe
    ''' </summary>
    ReadOnly Property Hoehe() As Decimal

    ''' <summary>
    ''' Palette Anzahl Lagen
    ''' </summary>
    ReadOnly Property AnzahlLagen() As Integer

    ''' <summary>
    ''' Palette Anzahl IE-Karton pro Lage
    ''' </summary>
    ReadOnly Property AnzahlIEKartonProLage() As Integer
#End Region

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
    '''   27.08.2008  created
    ''' </history>
    Default Property UserDefinedProperty(ByVal name As String) As Object

#End Region

#Region "Methoden"
    ''' <summary>
    ''' Typed comparison with another pallet, separate from Object.Equals.
    ''' </summary>
    Function Equals(ByVal palette As IPalette) As Boolean

    ''' <summary>
    ''' deep chooses whether positions and sub-structures are cloned with the pallet.
    ''' </summary>
    Overloads Function Clone(ByVal deep As Boolean) As IPalette

    '' <summary>
    '' Löscht die Menge auf allen Positionen aller Unterstrukturen
    '' </summary>
    Sub ResetMenge()

    ''' <summary>
    ''' Wert und Gewichtsangabe für alle Untertrukturen setzen
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="gewichtsangabe"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 30.07.2010
    ''' </history>
    Sub SetGewichte(ByVal value As Decimal, ByVal gewichtsangabe As abaEnum.Gewichtsangaben)


    ''' <summary>
    ''' Gewichte auf allen Positionen aller Unterstrukturen
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' 30.07.2010
    ''' </history>
    Sub ResetGewichte()

    ''' <summary>
    ''' Laengenmass
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="massangabe"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 30.07.2010
    ''' </history>
    Sub SetLaengenmasse(ByVal value As Decimal, ByVal massangabe As abaEnum.Massangaben)


    '' <summary>
    '' setzt Länge, Breite, Höhe inkl. Unterstrukturen auf 0
    '' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' 30.07.2010
    ''' </history>
    Sub ResetLaengenmasse()


    ''' <summary>
    ''' Anzahl Lagen
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="lagenangabe"></param>
    ''' <remarks></remarks>
    ''' <history>
    ''' 30.07.2010
    ''' </history>
    Sub SetLagen(ByVal value As Integer, ByVal lagenangabe As abaEnum.Lagenangaben)

    ''' <summary>
    ''' Anzahl Lagen, IE, Karton auf 0
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' 30.07.2010
    ''' </history>
    Sub ResetLagen()

#End Region

End Interface
