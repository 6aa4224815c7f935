' Holds the loaded mapping items keyed by ImportSpalte and picks out those whose ZielKlasse
' matches one of several comma-separated class names. Each import column is returned at most once.
' When two classes map the same column, the class listed earlier in the string wins. The item
' class only passes reading on to its base.
Imports belnetor.OfficeLine.Wawi.UI.Basic
Imports Renlarex.Core.Tools
Imports System.Linq

Namespace Entity
Public Class UiPalettenMapping
    Inherits UiMapping

    Protected Overrides Function GetKeyForItem(item As IUiMappingItem) As String
        Return item.ImportSpalte
    End Function

    Public Overrides Function GetImportSpalten(uiEntityNames As String) As IList(Of IUiMappingItem)
        Return GetImportSpalten1(uiEntityNames).Cast(Of IUiMappingItem)().ToList()
    End Function

    Friend Overloads Function GetImportSpalten1(uiEntityNames As String) As IList(Of UiPalettenMappingItem)
        ' tmpUi only records which ImportSpalte values were already taken, across all requested
        ' classes.
        Dim tmpUi As New UiPalettenMapping
        Dim lst As IList(Of UiPalettenMappingItem) = New List(Of UiPalettenMappingItem)()

        If Not String.IsNullOrEmpty(uiEntityNames) Then
            Dim maxItems As Short = Expression.Count(uiEntityNames, ",")
            For i As Short = 1 To maxItems Step 1
                ' Each token is trimmed and blank ones are skipped, so spaces after commas do not
                ' affect matching.
                Dim uiClass As String = Expression.Parse(uiEntityNames, i, ",").Trim()
                If Not String.IsNullOrEmpty(uiClass) Then
                    ' ZielKlasse is compared ignoring case under the invariant culture.
                    For Each m As UiPalettenMappingItem In Me.Where(Function(p) String.Equals(p.ZielKlasse, uiClass, StringComparison.InvariantCultureIgnoreCase)).ToList()
                        If Not tmpUi.ContainsKey(m.ImportSpalte) Then
                            tmpUi.Add(m)
                            lst.Add(m)
                        End If
                    Next
                End If
            Next
        End If

        Return lst
    End Function
End Class

Public Class UiPalettenMappingItem
    Inherits UiMappingItem

    Public Overrides Sub Read(man As Renlarex.OfficeLine.Engine.Mandant, reader As Renlarex.OfficeLine.Data.IGenericReader)
        MyBase.Read(man, reader)
    End Sub
End Class
End Namespace
