Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports RenlarexHost
Imports Renlarex.OfficeLine.Engine
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A company database with the schema and data\edi-seed.sql, made once and copied for each test; a private X
''' server on which the licence message boxes of 013/123 appear and are answered with OK.</summary>
Public Module TestDatabase

    Private ReadOnly Template As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "edi-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "edi-seed.sql")})
            Return file
        End Function)

    Public Function NewFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "edi-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(Template.Value, file)
        Return file
    End Function

    Private ReadOnly UiTemplate As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "vui-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, {Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "vui-seed.sql")})
            Return file
        End Function)

    ''' <summary>A company with the import definition ART of data\vui-seed.sql and its staging table.</summary>
    Public Function NewUiFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "vui-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(UiTemplate.Value, file)
        Return file
    End Function

    ''' <summary>The host runner on the file; what it printed, then "exit=" and its exit code.</summary>
    Public Function Runner(file As String, ParamArray args As String()) As String
        Dim out As New StringWriter, old = Console.Out, code As Integer
        Console.SetOut(out)
        Try
            code = RenlarexHost.Program.Main({"--db", file}.Concat(args).ToArray())
        Finally
            Console.SetOut(old)
            Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
        End Try
        Return out.ToString() & "exit=" & code
    End Function

    Public Function Open(Optional file As String = Nothing) As Mandant
        Return HostSession.Open(If(file, NewFile()), 1, Nothing, HostSession.DefaultUser)
    End Function

    Private ReadOnly Display As New Lazy(Of String)(
        Function()
            Dim xvfb = Process.Start(New ProcessStartInfo("Xvfb", ":94 -screen 0 1024x768x24 -nolisten tcp") With {.UseShellExecute = False, .RedirectStandardError = True})
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not xvfb.HasExited Then xvfb.Kill()
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If Not xvfb.HasExited Then xvfb.Kill()
            Thread.Sleep(1000)
            Environment.SetEnvironmentVariable("DISPLAY", ":94")
            Return ":94"
        End Function)

    ''' <summary>Runs a call that may show message boxes; each box that appears is answered with OK (Return).</summary>
    Public Function AnswerOk(Of T)(call_ As Func(Of T)) As T
        Dim d = Display.Value
        Dim done As Boolean
        Dim presser As New Thread(
            Sub()
                While Not Volatile.Read(done)
                    Thread.Sleep(500)
                    Dim p = Process.Start(New ProcessStartInfo("xdotool", "key Return") With {.UseShellExecute = False})
                    p.WaitForExit()
                End While
            End Sub)
        presser.IsBackground = True
        presser.Start()
        Try
            Return call_()
        Finally
            Volatile.Write(done, True)
            presser.Join()
        End Try
    End Function

End Module
