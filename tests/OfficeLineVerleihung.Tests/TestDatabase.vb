Imports System.IO
Imports RenlarexHost
Imports Renlarex.OfficeLine.Engine
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A company database with the schema and the seeds of data\, made once and copied for each test.</summary>
Public Module TestDatabase

    Private ReadOnly Template As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "vlh-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, {"vlh-seed.sql"}.Select(Function(s) Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)))
            Return file
        End Function)

    Public Function NewFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "vlh-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(Template.Value, file)
        Return file
    End Function

    ''' <summary>Opens company 1 on a fresh copy, with the application date 18.12.2026 set in the user configuration.</summary>
    Public Function Open(Optional file As String = Nothing, Optional user As String = HostSession.DefaultUser) As Mandant
        Renlarex.Settings.OfficeLine.ConfigurationService.ConfigurationAccess.CurrentUserConfig.SetValue("Abf", "ELBELORDateAuto", "0")
        Renlarex.Settings.OfficeLine.ConfigurationService.ConfigurationAccess.CurrentUserConfig.SetValue("Abf", "ELBELORDate", "2026-12-18")
        Return HostSession.Open(If(file, NewFile()), 1, Nothing, user)
    End Function

    ''' <summary>The first column of the first row of a query (Nothing when there is none).</summary>
    Public Function Scalar(man As Mandant, sql As String) As Object
        Using cmd = man.MainDevice.RealConnection().CreateCommand()
            cmd.CommandText = sql
            Dim v = cmd.ExecuteScalar()
            Return If(v Is DBNull.Value, Nothing, v)
        End Using
    End Function

End Module
