''' <summary>
''' Typed list of SammelrueckmeldungArbeitsplatz entries that adds no members beyond those of List.
''' </summary>
Public Class SammelRueckmeldungArbeitsplatzCollection
  Inherits List(Of SammelrueckmeldungArbeitsplatz)
End Class
