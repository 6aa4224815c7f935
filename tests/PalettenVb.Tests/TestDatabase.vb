Imports System.IO
Imports RenlarexHost
Imports Renlarex.OfficeLine.Engine
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A company database with the schema and every data\*.sql (name order), made once and copied for each test.</summary>
Public Module TestDatabase

    Private ReadOnly Template As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "vpal-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"), "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal).ToArray())
            Return file
        End Function)

    Public Function NewFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "vpal-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(Template.Value, file)
        Return file
    End Function

    Public Function Open(Optional file As String = Nothing) As Mandant
        Return HostSession.Open(If(file, NewFile()), 1, Nothing, HostSession.DefaultUser)
    End Function

    ''' <summary>The first column of the first row of a query (Nothing when there is none).</summary>
    Public Function Scalar(man As Mandant, sql As String) As Object
        Using cmd = man.MainDevice.RealConnection().CreateCommand()
            cmd.CommandText = sql
            Dim v = cmd.ExecuteScalar()
            Return If(v Is DBNull.Value, Nothing, v)
        End Using
    End Function

    Public Sub Execute(man As Mandant, sql As String)
        man.MainDevice.GenericConnection.ExecuteNonQuery(sql)
    End Sub

    ''' <summary>The host runner on the file with 029's and 019's assemblies as plug-ins (the README's starts).</summary>
    Public Function RunHost(file As String, ParamArray command As String()) As Integer
        Dim basis = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.Sage100.Integration.dll")
        Dim plugin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.OfficeLine.Wawi.RENROZO.Paletten.dll")
        Return RenlarexHost.Program.Main({"--db", file, "--plugin", basis, "--plugin", plugin}.Concat(command).ToArray())
    End Function

End Module
