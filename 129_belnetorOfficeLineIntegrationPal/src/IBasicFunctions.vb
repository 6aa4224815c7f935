Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine

''' <summary>
''' The pallet module's entry (its BasicFunctions, created by name in the PalettenIntegrationFactory of 015 and 108): the
''' pallet manager and load carriers of a document, and the name of a customizing list.
''' </summary>
Public Interface IBasicFunctions
    Function GetPalettenManager4AbfBeleg(man As Mandant, beleg As Beleg) As IPalettenManager
    Function GetLadungstraegerContainer(beleg As Beleg) As ILadungstraegerContainer
    Function GetDefinitionListname(garritixListId As abaEnum.abaGarritixListId) As String
End Interface
