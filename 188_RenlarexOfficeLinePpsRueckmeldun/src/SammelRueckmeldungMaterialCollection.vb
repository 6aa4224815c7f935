''' <summary>
''' Typed list of material lines; Find returns the first entry that matches both the article number
''' and the variant handle, or Nothing when none does.
''' </summary>
Public Class SammelRueckmeldungMaterialCollection
  Inherits List(Of SammelRueckmeldungMaterial)
  Public Overloads Function Find(ByVal artikelnummer As String, ByVal auspraegungHandle As Integer) As SammelRueckmeldungMaterial
    Dim erg As SammelRueckmeldungMaterial = Nothing
    For Each it As SammelRueckmeldungMaterial In Me
      If it.Artikelnummer = artikelnummer And it.AuspraegungsHandle = auspraegungHandle Then
        erg = it
        Exit For
      End If
    Next
    Return erg
  End Function

End Class
