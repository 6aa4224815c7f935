Imports Renlarex.OfficeLine.Engine

Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Central pallet manager with source, destination and print collections. Data is collected in
''' ExecuteBeforeOL before the ERP posting, and the effective booking runs in ExecuteAfterOL after
''' it.
''' </summary>
Public Interface IPalettenManager


    ' -------------------------------------------------------------------------------------------------
    ' Properties
    ' -------------------------------------------------------------------------------------------------
#Region "Properties"
    ''' <summary>
    ''' Settable so a caller can hand in its own ApplicationStateInfo and read all errors in one
    ''' place.
    ''' </summary>
    Property Errors() As ApplicationStateInfo
    ''' <summary>
    ''' Pallets read as source of a booking.
    ''' </summary>
    ReadOnly Property PalettenQuell() As PalettenCollectionBase
    ''' <summary>
    ''' Pallets that receive goods; GetPalette adds pallets here when they are missing.
    ''' </summary>
    ReadOnly Property PalettenZiel() As PalettenCollectionBase
    ''' <summary>
    ''' Pallets queued for label printing through PreparePrint.
    ''' </summary>
    ReadOnly Property PalettenPrint() As PalettenCollectionBase


    ''' <summary>
    ''' Könnte nice sein mehr Properties des Palettenmanagers nach außen zu setzen
    ''' z.B. anbruch, mischpaletten, mde etc. pp.
    ''' was nur aber innerhalb der Lib interessant ist
    ''' <example>
    ''' properties.setValue("anbruch","true")
    ''' </example>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property Properties() As Renlarex.OfficeLine.Shared.ParameterBag


#End Region

    ' -------------------------------------------------------------------------------------------------
    ' Druck
    ' -------------------------------------------------------------------------------------------------
#Region "Druck"

    ''' <summary>
    ''' Liefert die DruckJobId zu suchen PaletteDruck Objekte aus der Collection
    ''' </summary>
    ''' <remarks></remarks>
    ''' <history>
    ''' created 12.05.2010
    ''' Changed 09.07.2012 Anderung vom Output,Output ist eine sehr spezielle Klasse
    ''' da eine Palette auch als "Formular" angesehen werden kann, die Ausgabe der GARRITIX 
    ''' kann anderst gehandhabt werden (für andere Formular)
    ''' </history>
    ReadOnly Property PalettenDruckJobId() As Integer


    ''' <summary>
    ''' Gibt die Collection der PaletteDruck Objekte zurück, die den Paletten entsprechen
    ''' </summary>
    ''' <history>
    ''' created 03.07.2012
    ''' 09.07.2012
    ''' Anderung vom Output, Output ist eine sehr spezielle Klasse
    ''' da eine Palette auch als "Formular" angesehen werden kann, die Ausgabe der GARRITIX 
    ''' kann anderst gehandhabt werden (für andere Formular)
    ''' </history>
    ReadOnly Property PaletteDruckCollection() As PaletteDruckCollectionBase

    ''' <summary>
    ''' Read-only; the report print mode is decided inside the manager.
    ''' </summary>
    ReadOnly Property Druckmodus() As abaEnum.DruckModusBerichte

#End Region

    ' -------------------------------------------------------------------------------------------------
    ' FLAGS
    ' -------------------------------------------------------------------------------------------------
#Region "FLAGS"

    ''' <summary>
    ''' Switch that lets a caller skip the GARRITIX handling.
    ''' </summary>
    Property IgnoreGARRITIX() As Boolean

    ''' <summary>
    ''' Switch that lets a caller skip the preparation of stock bookings.
    ''' </summary>
    Property IgnorePrepareLagerbuchung() As Boolean

    Property SilentMode As Boolean

#End Region


#Region "KommBelegeManager: Umlagerung für palettenlose Positionen"

    ''' <summary>
    ''' Picking manager used to transfer positions that are not on a pallet.
    ''' </summary>
    ReadOnly Property KommBelegManager() As IKomBelegManager

#End Region

    ' -------------------------------------------------------------------------------------------------
    ' Funktionen
    ' -------------------------------------------------------------------------------------------------
#Region "GetPalette/PalettePos: Palette den Ziel-Collections hinzufügen falls nicht vorhanden und ggf. laden"

    ''' <summary>
    ''' A pallet is always addressed by Versandeinheit together with Belegjahr; both are required.
    ''' </summary>
    Function GetPalette(versandeinheit As String, belegjahr As Short) As IPalette
    ''' <summary>
    ''' Separate from GetPalette, which adds the pallet to the destination collections.
    ''' </summary>
    Function GetPaletteStamm(versandeinheit As String, belegjahr As Short) As IPalette

    ''' <summary>
    ''' A position is addressed by the pallet key plus stId.
    ''' </summary>
    Function GetPalettePos(versandeinheit As String, belegjahr As Short, stId As Integer) As IPalettePosition

#End Region

#Region "GetNewPalette: Neue Palette erzeugen?"
    ''' <summary>
    ''' Creates a pallet under the given key instead of loading one.
    ''' </summary>
    Function GetNewPalette(versandeinheit As String, belegjahr As Short) As IPalette
#End Region

#Region "AddPalette2Palette: Palette an einer Palette anmelden"
    '''' <summary>
    '''' Palette an einer Palette anmelden, bewirkt ein automatisches release
    '''' der chilpaletten, die vorher an der vaterpalette angemeldet waren
    '''' folgenden undo können keine Palette sehen
    '''' </summary>
    '''' <param name="vaterPalette"></param>
    '''' <param name="pal"></param>
    '''' <remarks></remarks>
    Sub AddPalette2Palette(vaterPalette As IPalette, pal As IPalette)
#End Region

#Region "PalettenUmbuchung: Palette Umbuchung"
    ''' <summary>
    ''' Only prepares the transfer to zielLagerPlatzId; bewegungsArt and reference are passed on
    ''' with it.
    ''' </summary>
    Sub PreparePaletteUmbuchung(palette As IPalette, zielLagerPlatzId As Integer, bewegungsArt As String, reference As String)
#End Region

#Region "AddPalette: Palette zur bestehenden Stammware (DB) buchen"

    ''' <summary>
    ''' Overloads differ by what triggers the booking: an ERP document or document position, a stock
    ''' booking with a target place, or a production feedback. Each can be called with a key
    ''' (versandeinheit, belegjahr, stId) or with a position already loaded.
    ''' </summary>
    Function AddPalette(pal As IPalette, olBeleg As Beleg) As IPalette

    Function AddPalette(versandeinheit As String, belegjahr As Short, stId As Integer, lagerPosition As LagerPosition, collis As ColliCollection, destinationPalette As IPalette, belegPosition As BelegPosition) As IPalettePosition
    Function AddPalette(palettePos As IPalettePosition, lagerPosition As LagerPosition, collis As ColliCollection, destinationPalette As IPalette, belegPosition As BelegPosition) As IPalettePosition
    ''' <summary>
    ''' The offline variants take no destination pallet.
    ''' </summary>
    Function AddPaletteOffline(palettePos As IPalettePosition, lagerPosition As LagerPosition, belegPosition As BelegPosition) As IPalettePosition
    Function AddPaletteOffline(palettePos As IPalettePosition, lagerPosition As LagerPosition, collis As ColliCollection, belegPosition As BelegPosition) As IPalettePosition


    ''' <summary>
    ''' zielLagerPlatz is the target storage place of the stock booking.
    ''' </summary>
    Function AddPalette(versandeinheit As String, belegjahr As Short, stId As Integer, lagerPosition As LagerPosition, collis As ColliCollection, destinationPalette As IPalette, lagerbuchung As belnetorLagerplatzBuchung, zielLagerPlatz As Integer) As IPalettePosition
    Function AddPalette(palettePos As IPalettePosition, lagerPosition As LagerPosition, collis As ColliCollection, destinationPalette As IPalette, lagerbuchung As belnetorLagerplatzBuchung, zielLagerPlatz As Integer) As IPalettePosition

    Function AddPalette(versandeinheit As String, belegjahr As Short, stId As Integer, lagerPosition As LagerPosition, collis As ColliCollection, destinationPalette As IPalette, rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As IPalettePosition
    Function AddPalette(palettePos As IPalettePosition, lagerPosition As LagerPosition, collis As ColliCollection, destinationPalette As IPalette, rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As IPalettePosition

#End Region

#Region "Beforedif: Dateneinsammlung"
    ''' <summary>
    ''' Must run before the ERP posting, with ExecuteAfterOL after it. Each step reports success as
    ''' a Boolean.
    ''' </summary>
    Function ExecuteBeforeOL() As Boolean
#End Region

#Region "Afterdif: Aktionen für OL und effektive Pakdif-Buchung"
    Function ExecuteAfterOL() As Boolean
#End Region

#Region "PreparePrint: Etikettendruck - Objekte anlegen"
    ''' <summary>
    ''' Overloads for one pallet or a collection, each with or without document id and capture type.
    ''' anzahlEtiketten is the number of labels per pallet.
    ''' </summary>
    Function PreparePrint(palette As IPalette, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean

    Function PreparePrint(palette As IPalette, belID As Integer, erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean
    Function PreparePrint(paletten As PalettenCollectionBase, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean
    Function PreparePrint(paletten As PalettenCollectionBase, belID As Integer, erfassungsart As Renlarex.OfficeLine.Wawi.Tools.Erfassungsart, bericht As String, drucker As String, anzahlEtiketten As Short, preview As Boolean) As Boolean
#End Region

#Region "RM-Palette lesen aus Rueckmeldung"
    ''' <summary>
    ''' Reads the pallet with this key from the feedback and reports only success.
    ''' </summary>
    Function ExtractPalette(versandeinheit As String, belegJahr As Short, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As Boolean
#End Region

#Region "Behavior"
    ''' <summary>
    ''' The behaviour configuration works as a stack: each PushBehaviorConfig needs a matching
    ''' PopBehaviorConfig, or later calls keep using the pushed configuration.
    ''' </summary>
    ReadOnly Property BehaviorConfig() As BehaviorConfiguration
    Sub PushBehaviorConfig(behConfig As BehaviorConfiguration)
    Sub PopBehaviorConfig()

#End Region

    ''' <summary>
    ''' Detaches pal from its father pallet.
    ''' </summary>
    Sub RemovePaletteFromVater(ByVal pal As IPalette)

    ''' <summary>
    ''' Fills palPos with article master data.
    ''' </summary>
    Sub SetStammdatenPalettePos(ByVal palPos As IPalettePosition)

End Interface
