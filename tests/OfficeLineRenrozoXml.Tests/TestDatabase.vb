Imports System.IO
Imports RenlarexHost
Imports Renlarex.OfficeLine.Engine
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A company database with the schema and data\vrnz-xml-seed.sql (made once, copied for each test), its XML
''' folders under a temporary directory.</summary>
Public Module TestDatabase

    Private ReadOnly Template As New Lazy(Of String)(
        Function()
            Dim file = Path.Combine(Path.GetTempPath(), "vrnzx-template-" & Guid.NewGuid().ToString("N") & ".db")
            HostSession.CreateDatabase(file, 1, HostSession.DefaultUser)
            HostSession.Seed(file, {Path.Combine(Data, "vrnz-xml-seed.sql")})
            Return file
        End Function)

    Public ReadOnly Property Data As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    ''' <summary>A fresh company file whose export and import folders (properties 250203837/8) lie in dir.</summary>
    Public Function NewFile(dir As String) As String
        Dim file = Path.Combine(dir, "company.db")
        IO.File.Copy(Template.Value, file)
        Directory.CreateDirectory(Path.Combine(dir, "export"))
        Directory.CreateDirectory(Path.Combine(dir, "import"))
        Using man = HostSession.Open(file, 1, Nothing, HostSession.DefaultUser)
            Execute(man, "UPDATE ELBELORMandanten SET Wert = '" & Path.Combine(dir, "export") & "' WHERE Eigenschaft = 250203837")
            Execute(man, "UPDATE ELBELORMandanten SET Wert = '" & Path.Combine(dir, "import") & "' WHERE Eigenschaft = 250203838")
        End Using
        Return file
    End Function

    Public Function Open(file As String) As Mandant
        Return HostSession.Open(file, 1, Nothing, HostSession.DefaultUser)
    End Function

    Public Sub Execute(man As Mandant, sql As String)
        Using cmd = man.MainDevice.RealConnection().CreateCommand()
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The first column of the first row of a query (Nothing when there is none).</summary>
    Public Function Scalar(man As Mandant, sql As String) As Object
        Using cmd = man.MainDevice.RealConnection().CreateCommand()
            cmd.CommandText = sql
            Dim v = cmd.ExecuteScalar()
            Return If(v Is DBNull.Value, Nothing, v)
        End Using
    End Function

End Module
