' Writes a user name onto one storage booking job row of the current client through the main
' connection.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class LagerJobDataProvider

    Public Shared Sub UpdateLagerJobBenutzer(ByVal man As Mandant, ByVal jobId As Integer, ByVal benutzer As String)

        Dim device As GenericDevice
        Dim sql As System.Text.StringBuilder

        sql = New System.Text.StringBuilder()

        ' The name is quoted through ToSqlString, while the client and job IDs are formatted in as
        ' numbers; a job with no row changes nothing and raises no error.
        sql.AppendFormat("UPDATE ELBELORLagerplatzbuchungenJobs SET Benutzer = {0} WHERE Mandant = {1} AND Job = {2}", Renlarex.Core.Tools.SqlStrings.ToSqlString(benutzer), man.Id, jobId)

        device = DirectCast(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice)
        device.GenericConnection.ExecuteNonQuery(sql.ToString())

    End Sub

End Class
