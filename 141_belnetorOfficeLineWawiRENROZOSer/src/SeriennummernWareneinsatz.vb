' Holds one material usage row as plain properties, with no database access of its own. The
' constructor takes the key of the produced serial number and stamps Datum and StatusDatum with
' the local time. String fields start as "" and integers as 0, so a new row has empty component
' fields until the caller fills them.
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' A row of abaSeriennummernWareneinsatz: which component serial number (WE*) went into a serial
''' number. MachineID "" and WareneinsatzID 0 are filled in on save.
''' </summary>
Public Class SeriennummernWareneinsatz

    Public Sub New(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal seriennummer As String)
        Me.Artikelnummer = artikelnummer
        Me.AuspraegungId = auspraegungId
        Me.Seriennummer = seriennummer
        ' DateTime.Now is read twice, so Datum and StatusDatum can differ by a few ticks.
        Datum = DateTime.Now
        StatusDatum = DateTime.Now
    End Sub

    Public Property MachineID As String = ""
    Public Property WareneinsatzID As Integer
    Public Property Artikelnummer As String
    Public Property AuspraegungId As Integer
    Public Property Seriennummer As String
    Public Property WEArtikelnummer As String = ""
    Public Property WEAuspraegungId As Integer
    Public Property WESeriennummer As String = ""
    Public Property Bemerkungen As String = ""
    Public Property Datum As DateTime
    Public Property StatusBearbeiter As String = ""
    Public Property StatusDatum As DateTime
    Public Property FABelID As Integer
    Public Property Arbeitsplatznummer As String = ""
    Public Property RueckmeldungId As Integer
    Public Property MachineIdCharge As String = ""
    Public Property WareneinsatzIdCharge As Integer

End Class
