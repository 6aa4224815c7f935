''' <summary>
''' Typed list of SammelRueckmeldungFa entries with no members of its own.
''' </summary>
Public Class SammelRueckmeldungFaPositionCollection
  Inherits List(Of SammelRueckmeldungFa)

End Class
