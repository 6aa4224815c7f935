' The add-on's properties per kind and area (table abaEigenschaften: Mandant, Typ, Eigenschaft, Bereich, Wert), read by
' 019's label configuration per terminal-server client and by 015 per MDE document type; defined by no folder. A row of
' Mandant 0 holds the value for every client. Kind and property numbers are our own.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class abaEigenschaften

    Public Enum Typen As Short
        MdeBelegart = 1
        Terminalserver = 2
    End Enum

    Public Enum Eigenschaften
        MdeChargenabschlag = 40083
        Terminalserver_PalettenetikettDrucker = 40101
        Terminalserver_PalettenetikettName = 40102
        Terminalserver_PalettenetikettFA = 40103
    End Enum

    Public Shared Function EigenschaftExists(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As Boolean
        Return getWert(man, typ, eigenschaft, bereich) IsNot Nothing
    End Function

    Public Shared Function abaEigenschaftenGetStringValue(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As String
        Return ConversionHelper.ToString(getWert(man, typ, eigenschaft, bereich))
    End Function

    Public Shared Function abaEigenschaftenGetInt32Value(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As Integer
        Return ConversionHelper.ToInt32(getWert(man, typ, eigenschaft, bereich))
    End Function

    ' the value of the client's own row, else of the row for all clients (Mandant 0); Nothing when neither exists
    Private Shared Function getWert(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As Object
        Dim com As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(
            "SELECT Wert FROM abaEigenschaften WHERE (Mandant = @Mandant OR Mandant = 0) AND Typ = @Typ AND Eigenschaft = @Eigenschaft AND Bereich = @Bereich ORDER BY Mandant DESC")
        com.AppendInParameter("Mandant", GetType(Int16), man.Id)
        com.AppendInParameter("Typ", GetType(Int16), CShort(typ))
        com.AppendInParameter("Eigenschaft", GetType(Int32), CInt(eigenschaft))
        com.AppendInParameter("Bereich", GetType(String), If(bereich, ""))
        Using reader As IGenericReader = com.ExecuteReader()
            If reader.Read() Then Return If(IsDBNull(reader("Wert")), "", reader("Wert"))
        End Using
        Return Nothing
    End Function

End Class
