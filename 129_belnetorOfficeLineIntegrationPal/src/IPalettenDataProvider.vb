' Declares the data access contract for pallets. The overloads load a PalettenCollectionBase
' starting from a document, a document position, a production feedback, a stock booking or an
' inventory count list position. The remaining members write pallets, addresses, load carriers and
' layer separators back. Every member takes the Mandant explicitly, so each call names the client
' it works on.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports rueck = Renlarex.OfficeLine.Pps.RueckmeldungEngine

''' <summary>
''' Liefert DataReader mit Paletteninformationen
''' für PalettenDataProvider. Die JOINS zu den IV- oder Fal-Daten sollten genutzt werden
''' um z.B. Artikelnummerdoblonen aus PalettenPos zu eliminieren
''' </summary>
Public Interface IPalettenDataProvider
#Region "GetOneTransaction"

    Function GetPaletten(man As Mandant, beleg As Beleg, fullStructure As Boolean) As PalettenCollectionBase

    Function GetPaletten(man As Mandant, belegPosition As BelegPosition) As PalettenCollectionBase
    Function GetPaletten(man As Mandant, rueckmeldung As rueck.Rueckmeldung) As PalettenCollectionBase

    Function GetPaletten(man As Mandant, lagerbuchung As belnetorLagerplatzBuchung) As PalettenCollectionBase

    ''' <summary>
    ''' This separate pair also returns a PalettenCollectionBase, but it exists only for document
    ''' positions and production feedback, not for documents or stock bookings.
    ''' </summary>
    Function GetPalettenDataBaseState(man As Mandant, belegPosition As BelegPosition) As PalettenCollectionBase
    Function GetPalettenDataBaseState(man As Mandant, rueckmeldung As rueck.Rueckmeldung) As PalettenCollectionBase


    Function GetPalettenInventur(man As Mandant, zaehlisteId As Integer, position As Integer) As PalettenCollectionBase


    ''' <summary>
    ''' The whole pallet collection is saved together with a single Rueckmeldung, so one save
    ''' belongs to one production feedback.
    ''' </summary>
    Sub Save(man As Mandant, paletten As PalettenCollectionBase, rueckmeldung As rueck.Rueckmeldung)
    Function SetAdresse(man As Mandant, palette As IPalette, adr As Integer, kunde As Boolean) As Boolean
    Sub SetLadungstraeger(man As Mandant, palette As IPalette,ByVal ladungstraegerKennzeichen as string)
    Sub SetLagentrenner(man As Mandant, palette As IPalette,ByVal lagentrennerKennzeichen as string, ByVal anzahl As Integer)

#End Region

#Region "DeleteInventurPaletten"
    Sub DeleteInventurPaletten(man As Mandant, ByVal zaehllisteId As Integer)
#End Region

End Interface
