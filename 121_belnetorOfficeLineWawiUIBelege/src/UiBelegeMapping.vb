' Mapping list for document imports, keyed by import column. GetImportSpalten gathers the items
' whose target class matches any of several comma-separated entity names. The items come back in
' entity order, with no import column repeated.
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools

Public Class UiBelegeMapping
    Inherits UiMapping

    ''' <summary>
    ''' Because items are keyed by import column, ContainsKey below checks the import column.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(ByVal item As IUiMappingItem) As String
        Return item.ImportSpalte
    End Function

    Public Overrides Function GetImportSpalten(ByVal uiEntityNames As String) As IList(Of IUiMappingItem)
        Dim result = GetImportSpalten1(uiEntityNames)
        Return result.Cast(Of IUiMappingItem)().ToList()
    End Function

    Friend Function GetImportSpalten1(ByVal uiEntityNames As String) As IList(Of UiBelegeMappingItem)

        Dim belegEntities As New UiBelegeMapping()
        Dim posEntities As IList(Of UiBelegeMappingItem) = New List(Of UiBelegeMappingItem)

        If Not String.IsNullOrEmpty(uiEntityNames) Then
            ' Entities are taken by position, from 1 up to the count Expression.Count gives for
            ' the comma-separated text, and each is trimmed; empty entries are skipped.
            Dim entityCount As Short = CShort(Expression.Count(uiEntityNames, ","))
            For i As Short = 1 To entityCount
                Dim belegEntity As String = Expression.Parse(uiEntityNames, i, ",").Trim()
                If Not String.IsNullOrEmpty(belegEntity) Then
                    ' Target classes are matched case-insensitively with invariant culture.
                    Dim entities As List(Of IUiMappingItem) = Me.Where(Function(p) String.Equals(p.ZielKlasse, belegEntity, StringComparison.InvariantCultureIgnoreCase)).ToList()
                    For Each item As UiBelegeMappingItem In entities
                        ' belegEntities serves only to find duplicates. For a column that appears
                        ' under two entities, the item of the first listed entity is kept.
                        ' Example: with "Kopf, Pos" and column X in both, Kopf's item is returned.
                        If Not belegEntities.ContainsKey(item.ImportSpalte) Then
                            belegEntities.Add(item)
                            posEntities.Add(item)
                        End If
                    Next
                End If
            Next
        End If

        Return posEntities
    End Function

    ''' <summary>The import column names GetImportSpalten1 gathers for the entities.</summary>
    Friend Function GetImportSpalten2(ByVal uiEntityNames As String) As IList(Of String)
        Return GetImportSpalten1(uiEntityNames).Select(Function(p) p.ImportSpalte).ToList()
    End Function

End Class
