' Defines the column-mapping lookups. IUiMapping finds the import column for a target class and
' field (optionally with an option string), finds the target field for an import column, and lists
' mapping items for entity names. IUiMappingItem exposes one mapping row's values and fills itself
' from an open reader through Read.
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Data

Public Interface IUiMapping
    Function ContainsKey(ByVal key As String) As Boolean
    Function GetImportSpalte(ByVal zielKlasse As String, ByVal zielFeld As String) As String
    Function GetImportSpalte(ByVal zielKlasse As String, ByVal zielFeld As String, ByVal uiOption As String) As String
    Function GetZielFeldName(ByVal zielKlasse As String, ByVal importSpalte As String) As String
    Function GetImportSpalten(ByVal uiEntityNames As String) As IList(Of IUiMappingItem)
End Interface

Public Interface IUiMappingItem
    ReadOnly Property ImportSpalte As String
    ReadOnly Property ZielKlasse As String
    ReadOnly Property ZielFeld As String
    ReadOnly Property Beschreibung As String
    ReadOnly Property Sichtbar As Boolean
    ReadOnly Property Pflichtfeld As Boolean
    ReadOnly Property AlternativFelder As String
    ReadOnly Property Optionen As String
    Sub Read(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal reader As Renlarex.OfficeLine.Data.IGenericReader)
End Interface
