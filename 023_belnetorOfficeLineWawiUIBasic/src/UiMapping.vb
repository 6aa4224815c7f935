' Keeps import mapping items keyed by their import column and answers lookups between import
' columns and target class fields, with all lookups comparing case-insensitively. Derived classes
' supply GetImportSpalten for a given entity name.
Imports System.Collections.ObjectModel
Imports Renlarex.Core.Tools

Public MustInherit Class UiMapping
    Inherits KeyedCollection(Of String, IUiMappingItem)
    Implements IUiMapping

    Public MustOverride Function GetImportSpalten(uiEntityNames As String) As IList(Of IUiMappingItem) Implements IUiMapping.GetImportSpalten

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Keys use the default string comparer, so adding a second item with the same ImportSpalte
    ''' makes Add throw ArgumentException, while columns that differ only in case are both accepted.
    ''' </summary>
    Protected Overrides Function GetKeyForItem(item As IUiMappingItem) As String
        Return item.ImportSpalte
    End Function

    Public Function ContainsKey(key As String) As Boolean Implements IUiMapping.ContainsKey
        ' Scans every item case-insensitively instead of using the key lookup, so "NAME" finds an
        ' item keyed "Name" even though the inherited Contains would not.
        Dim treffer As IList(Of IUiMappingItem) = Me.Where(Function(p) String.Equals(p.ImportSpalte, key, StringComparison.InvariantCultureIgnoreCase)).ToList()
        Return treffer.Any()
    End Function

    Public Function GetImportSpalte(zielKlasse As String, zielFeld As String) As String Implements IUiMapping.GetImportSpalte
        Return GetImportSpalte(zielKlasse, zielFeld, "")
    End Function

    Public Function GetImportSpalte(zielKlasse As String, zielFeld As String, uiOption As String) As String Implements IUiMapping.GetImportSpalte
        ' Candidates must match both the target class and the target field, ignoring case. Without
        ' uiOption, the first match in insertion order wins.
        Dim treffer As IList(Of IUiMappingItem) = Me.Where(Function(p) String.Equals(p.ZielKlasse, zielKlasse, StringComparison.InvariantCultureIgnoreCase) And String.Equals(p.ZielFeld, zielFeld, StringComparison.InvariantCultureIgnoreCase)).ToList()
        Dim gefiltert As IList(Of IUiMappingItem)

        If String.IsNullOrEmpty(uiOption) Then
            If treffer.Count > 0 Then Return treffer.FirstOrDefault().ImportSpalte
        Else
            ' This is only a substring prefilter. Option "lager" keeps an item with Optionen
            ' "Lagerort", but the loop below then requires a trimmed comma token equal to uiOption
            ' ignoring case, so that item is dropped.
            treffer = treffer.Where(Function(p) Not String.IsNullOrEmpty(p.Optionen) AndAlso p.Optionen.ToUpperInvariant().Contains(uiOption.ToUpperInvariant())).ToList()
            gefiltert = New List(Of IUiMappingItem)()
            For Each item As UiMappingItem In treffer
                Dim optionen As String = ConversionHelper.ToString(item.Optionen)
                Dim anzahl As Short = CShort(Expression.Count(optionen, ","))
                For i As Short = 1 To anzahl
                    Dim opt As String = Expression.Parse(optionen, i, ",").Trim()
                    If Not String.IsNullOrEmpty(opt) Then
                        If String.Equals(opt, uiOption, StringComparison.InvariantCultureIgnoreCase) Then gefiltert.Add(item)
                    End If
                Next
            Next
            If gefiltert.Count > 0 Then Return gefiltert.FirstOrDefault().ImportSpalte
        End If

        ' An empty string, not Nothing, signals that no mapping was found.
        Return String.Empty
    End Function

    Public Function GetZielFeldName(zielKlasse As String, importSpalte As String) As String Implements IUiMapping.GetZielFeldName
        Dim treffer As IList(Of IUiMappingItem) = Me.Where(Function(p) String.Equals(p.ZielKlasse, zielKlasse, StringComparison.InvariantCultureIgnoreCase) And String.Equals(p.ImportSpalte, importSpalte, StringComparison.InvariantCultureIgnoreCase)).ToList()
        If treffer.Count > 0 Then
            Return treffer.FirstOrDefault().ZielFeld
        Else
            Return String.Empty
        End If
    End Function

End Class
