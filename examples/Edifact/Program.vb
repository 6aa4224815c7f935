' The EDIFACT tools as a VB6/Access client reaches them: CreateObject of the COM face (116, ProgId
' obvetorIEdifactTools90.clsMain), late bound. On a company database the host runner made and seeded:
'   Edifact.Example <company.db> <outgoing records file> <incoming records file>
' Menu dispatch (licence check), outgoing records of document 4711 into the file, the incoming file's records read by
' their mapping rows, partner lookups.
Imports Renlarex.OfficeLine.Engine

Module Program
    Function Main(args As String()) As Integer
        Dim man As Mandant = ApplicationEngine.CreateSession(args(0), ApplicationToken.AddOn, Nothing, New Renlarex.Core.Tools.NamePasswordCredential("sa", String.Empty)).CreateMandant(1)
        Dim edi As Object = CreateObject("obvetorIEdifactTools90.clsMain")
        Console.WriteLine("CreateObject(""obvetorIEdifactTools90.clsMain"") = " & edi.GetType().FullName)
        Dim oMan As Object = New Renlarex.OfficeLine.Interop90.Mandant(man)
        Console.WriteLine("gsOpenParameters(102) = """ & edi.gsOpenParameters(102, oMan, Nothing) & """")

        Dim beleg As New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(man, Renlarex.OfficeLine.Wawi.Tools.Erfassungsart.Verkauf)
        beleg.Load(4711)
        Dim abf As Object = New Renlarex.OfficeLine.Wawi.BelegEngine.Interop90.AbfBeleg(beleg)
        Dim saetze As New List(Of String)
        For Each art In {"RG", "LS", "AU", "OR", "WE", "PR", "AR"}
            Dim satz As String = edi.AusgabeSatzEDI2(abf, 1, art & "100", 40, art)
            Console.WriteLine("AusgabeSatzEDI2 " & art & "100 = """ & satz & """")
            saetze.Add(satz)
        Next
        IO.File.WriteAllLines(args(1), saetze)

        For Each zeile In IO.File.ReadAllLines(args(2))
            Dim ok As Boolean = edi.eingabesatzEDI2(zeile, Left(zeile, 5), 1, "ZA")
            Console.WriteLine("eingabesatzEDI2 " & Left(zeile, 5) & " = " & ok & ": Wert1String=""" & edi.Wert1String & """ Wert2String=""" & edi.Wert2String & """ Wert1decimal=" & edi.Wert1decimal)
        Next
        Console.WriteLine("SatzZA200 = " & edi.SatzZA200(CreateObject("obvetorIEdifactZA90.EDI_ZA200")))
        Console.WriteLine("AdresseAusKto(D10000, 1) = """ & edi.AdresseAusKto("D10000", 1) & """")
        Console.WriteLine("FKTILN(4012345000009) = """ & edi.FKTILN("4012345000009") & """")
        Console.WriteLine("gReset = " & edi.gReset(oMan))
        Return 0
    End Function
End Module
