' Holds one record as plain read/write auto-properties with no validation, computation or
' behavior, so every value is whatever the caller assigns.
Imports belnetor.Sage100.Wawi.Mde.DatabaseModel.Vorgang

Public Class MdeRueckmeldungItem
    Public Property Mandant As Short
    Public Property MachineID As String
    Public Property MdeRueckMeldungID As Integer
    Public Property ReferenzBelID As Integer
    Public Property ReferenzBelPosID As Integer

    Public Property MdeErfasserStart As String
    Public Property MdeErfasserEnde As String

    Public Property Typ As Short
    Public Property Arbeitsplatznummer As String
    Public Property Mitarbeiternummer As String
    Public Property IstRuesten As Boolean
    ''' <summary>
    ''' Unset DateTime properties here hold DateTime.MinValue, and nothing in the class keeps the
    ''' end times after the start times.
    ''' </summary>
    Public Property DatumZeitStart As DateTime
    Public Property DatumZeitEnde As DateTime
    Public Property PauseStart As DateTime
    Public Property PauseEnde As DateTime

    ''' <summary>
    ''' Both decimals start at zero, and the class enforces no relation between them.
    ''' </summary>
    Public Property Menge As Decimal
    Public Property MengeGut As Decimal
    Public Property IstEnde As Boolean
    Public Property Stillstandnummer As String

    Public Property FARueckMeldungID As Integer
    Public Property Status As Short
    Public Property StatusBearbeiter As String
    Public Property StatusDatum As DateTime
    ''' <summary>
    ''' String properties stay Nothing until they are assigned.
    ''' </summary>
    Public Property MdeFehler As String
    Public Property MdeWarnungen As String

    Public Property RowGuid As Guid
    Public Property Leistungsgrad As Decimal
End Class
