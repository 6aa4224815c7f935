Imports System.IO
Imports RenlarexHost
Imports Renlarex.OfficeLine.Engine
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A company database with the schema and every data\*.sql (name order), made once and copied for each test;
''' the Access print database of the print add-ins from print\vprt-print.sql.</summary>
Public Module TestDatabase

    Private ReadOnly Template As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "vprt-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"), "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal).ToArray())
            Return file
        End Function)

    Public Function NewFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "vprt-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(Template.Value, file)
        Return file
    End Function

    Private ReadOnly PrintTemplate As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "vprt-print-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            Return file
        End Function)

    ''' <summary>A new print database (SQLite file through the DAO stand-in): the schema (140/sql's print tables) and the rows of print\vprt-print.sql.</summary>
    Public Function NewPrintFile() As String
        Dim file = Path.Combine(Path.GetTempPath(), "vprt-print-" & Guid.NewGuid().ToString("N") & ".db")
        IO.File.Copy(PrintTemplate.Value, file)
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & file)
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "print", "vprt-print.sql"))
                cmd.ExecuteNonQuery()
            End Using
        End Using
        Return file
    End Function

    Public Function Open(file As String) As Mandant
        Return HostSession.Open(file, 1, Nothing, HostSession.DefaultUser)
    End Function

    ''' <summary>The first column of the first row of a query on a database file (Nothing when there is none).</summary>
    Public Function Scalar(file As String, sql As String) As Object
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & file & ";Pooling=False")
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                Dim v = cmd.ExecuteScalar()
                Return If(v Is DBNull.Value, Nothing, v)
            End Using
        End Using
    End Function

    ''' <summary>A statement on the print database file.</summary>
    Public Sub Execute(file As String, sql As String)
        Using conn As New Microsoft.Data.Sqlite.SqliteConnection("Data Source=" & file & ";Pooling=False")
            conn.Open()
            Using cmd = conn.CreateCommand()
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>A T-SQL statement on the company (through its connection: the ERP tables keep their row versions).</summary>
    Public Sub ExecuteCompany(file As String, sql As String)
        Using man = Open(file)
            man.MainDevice.GenericConnection.ExecuteNonQuery(sql)
        End Using
    End Sub

    ''' <summary>The host runner on the file with 140's assembly as plug-in (its GARRITIX handler only).</summary>
    Public Function RunHost(file As String, ParamArray command As String()) As Integer
        Dim plugin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "belnetor.OfficeLine.Wawi.RENROZO.Print.dll")
        Dim dao = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DAO.dll")
        ' each run registers the plug-in's handler anew, as a new host process would
        Renlarex.OfficeLine.Shared.Customizing.GarritixDefinitionManager.Clear()
        Return RenlarexHost.Program.Main({"--db", file, "--plugin", plugin, "--plugin", dao, "--handler", "GARRITIXHandler"}.Concat(command).ToArray())
    End Function

End Module
