' Builds test company databases: each of the two templates, a general one and a PPS one, is
' created and seeded once per process on first use, and every test then gets its own temp-file
' copy. Open connects to a given file or to a fresh general copy. Runner calls the host's Main
' in-process and captures its console output, which needs the assembly-wide ban on parallel tests
' because Console.Out is global.
Imports System.IO
Imports RenlarexHost
Imports Renlarex.OfficeLine.Engine
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A company database with the schema and the seeds, made once and copied for each test.</summary>
Public Module TestDatabase

    ''' <summary>
    ''' Lazy runs this factory only on the first access to Value; later calls reuse the same
    ''' template path.
    ''' </summary>
    Private ReadOnly Template As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "t25-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, {"telrirel-seed.sql", "vext-seed.sql"}.Select(Function(s) Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)))
            Return file
        End Function)

    Private ReadOnly PpsTemplate As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "t25-pps-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, {"vpps10.sql", "vpps09-seed.sql"}.Select(Function(s) Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", s)))
            Return file
        End Function)

    ''' <summary>A company with production order 1001 (vpps10.sql) and the total-completion settings of vpps09-seed.sql.</summary>
    Public Function NewPpsFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "t25-pps-" & Guid.NewGuid().ToString("N") & ".db")
        ' Tests write only to the copy, so the template stays as seeded for every later test.
        IO.File.Copy(PpsTemplate.Value, file)
        Return file
    End Function

    Public Function NewFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "t25-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(Template.Value, file)
        Return file
    End Function

    Public Function Open(Optional file As String = Nothing) As Mandant
        ' NewFile is called only when no file is given.
        Return HostSession.Open(If(file, NewFile()), 1, Nothing, HostSession.DefaultUser)
    End Function

    ''' <summary>The host runner on the file; what it printed, then "exit=" and its exit code.</summary>
    Public Function Runner(file As String, ParamArray args As String()) As String
        Dim out As New StringWriter, old = Console.Out, code As Integer
        Console.SetOut(out)
        Try
            ' The database option is put before the caller's arguments.
            code = RenlarexHost.Program.Main({"--db", file}.Concat(args).ToArray())
        Finally
            Console.SetOut(old)
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
        End Try
        ' A run that prints "ok" and returns 0 yields "ok" plus a line break, then "exit=0".
        Return out.ToString() & "exit=" & code
    End Function

End Module
