Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports rueckmeldung = Renlarex.OfficeLine.Pps.RueckmeldungEngine
''' <summary>
''' Methodenempfehlungen für Palettendatenprovider, über die auch die Referencen der Ware im Rahmen des "Anbrechens" geladen werden können
''' </summary>
''' <remarks></remarks>
''' <history>
''' 23.12.2010 created
''' </history>
Public Interface IPalPosReferenceDataProvider

#Region "GetPalPosReferences"
''' <summary>
''' Bestimmt die Referencen zu einer BelegPos die in Paletten verbucht sind und liefert die Infos aus
''' diesen Referencen welche Paletenpositon noch übrig bleiben
''' </summary>
''' <param name="man">der Mandant</param>
''' <param name="belPos">Die Beleg-Position</param>
''' <returns></returns>
''' <remarks></remarks>
''' <history>
''' 23.12.2010 created
''' </history>
    Function GetPalPosReferencen(man As Mandant, belPos As BelegPosition) As PalettePosReferenceCollectionBase

''' <summary>
''' Bestimmt die Referencen zu einer LagerBuchung die in Paletten verbucht sind und liefert die Infos aus
''' diesen Referencen welche Paletenpositon noch übrig bleiben
''' </summary>
''' <param name="man">der Mandant</param>
''' <param name="lagerBuchung">Buchung die die Basis für korrigierende Buchungen im Wawi ist</param>
''' <returns></returns>
''' <remarks></remarks>
''' <history>
''' 23.12.2010 created
''' </history>
    Function GetPalPosReferencen(man As Mandant, lagerBuchung As LagerplatzBuchung) As PalettePosReferenceCollectionBase

''' <summary>
''' Bestimmt die Referencen zu einer Rueckmeldung die in Paletten verbucht sind und liefert die Infos aus
''' diesen Referencen welche Paletenpositon noch übrig bleiben
''' </summary>
''' <param name="man">der Mandant</param>
''' <param name="rm">die Rueckmeldung für die Palettenpos bestimmt werden soll</param>
''' <returns></returns>
''' <remarks></remarks>
''' <history>
''' 23.12.2010 created
''' </history>
    Function GetPalPosReferencen(man As Mandant, rm As rueckmeldung.Rueckmeldung) As PalettePosReferenceCollectionBase
#End Region

End Interface
