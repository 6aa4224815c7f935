' A rental movement type (belnetor.OfficeLine.Wawi.Verleihung.Verleihbewegungsart, a row of abaVerleihbewegungsarten),
' which no folder of the first commit holds.
Public Class Verleihbewegungsart
    Public Property Kennung As Short
    Public Property Bezeichnung As String
    ''' <summary>1 = issue (Ausgabe), 2 = return (Rücknahme), 0 = none.</summary>
    Public Property Wirkung As Short
    Public Property Optionen As Integer
    Public Property Standardtext As String
End Class
