' The rental engine's shared functions (belnetor.OfficeLine.Wawi.Verleihung.BasicFunctions), which no folder of the
' first commit holds: the rental effect of a document type and the movement protocol of a job.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class BasicFunctions

    ''' <summary>
    ''' The rental effect of a sales or purchase document type: its user field USER_VerleihBewegungsartKennung
    ''' (as 186's BelegartHelper reads it); None when the type or the field is not there.
    ''' </summary>
    Public Shared Function BelegartGetVerleihbewegungsArtKennung(ByVal man As Mandant, ByVal kennzeichen As String) As abaEnum.VerleihWirkung
        For Each table As String In New String() {"ELBELORVKBelegarten", "ELBELOREKBelegarten"}
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateCommand(
                "SELECT USER_VerleihBewegungsartKennung FROM " & table & " WHERE Kennzeichen = @Kennzeichen")
            cmd.AppendInParameter("@Kennzeichen", GetType(String), kennzeichen)
            Using r As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd)
                If r.Read() Then
                    Return CType(ConversionHelper.ToInt16(r("USER_VerleihBewegungsartKennung")), abaEnum.VerleihWirkung)
                End If
            End Using
        Next
        Return abaEnum.VerleihWirkung.None
    End Function

    ''' <summary>
    ''' Writes the movement protocol entry of a job (abaVerleihbewegungsprotokoll): which job was booked for which
    ''' movement date, by whom and when.
    ''' </summary>
    Public Shared Sub AbfVerleihBewegungsProtokoll(ByVal man As Mandant, ByVal job As Integer, ByVal bewegungsdatum As Date)
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateCommand(
            "INSERT INTO abaVerleihbewegungsprotokoll (Mandant, Job, Bewegungsdatum, Benutzer, Zeitpunkt) VALUES (@Mandant, @Job, @Bewegungsdatum, @Benutzer, @Zeitpunkt)")
        cmd.AppendInParameter("@Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("@Job", GetType(Integer), job)
        cmd.AppendInParameter("@Bewegungsdatum", GetType(Date), bewegungsdatum)
        cmd.AppendInParameter("@Benutzer", GetType(String), man.Benutzer.Name)
        cmd.AppendInParameter("@Zeitpunkt", GetType(Date), Date.Now)
        man.MainDevice.GenericConnection.ExecuteNonQuery(cmd)
    End Sub

End Class
