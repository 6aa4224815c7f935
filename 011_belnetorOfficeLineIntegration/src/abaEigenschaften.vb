' The abaEigenschaften reader 015 and 019 call: a company/client property (abaEigenschaften: Typ, Eigenschaft, Bereich,
' Wert) for a Bereich, a row for the Bereich coming before the '*' row.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' All three public readers go through GetWert, so each call runs one query against
''' abaEigenschaften and nothing is cached between calls.
''' </summary>
Public Class abaEigenschaften

    ''' <summary>abaEigenschaften.Typ (values as 143's PropertyTypeEnum: 1 MDE, 2 client computer).</summary>
    Public Enum Typen As Short
        MdeBelegart = 1
        Terminalserver = 2
    End Enum

    ''' <summary>abaEigenschaften.Eigenschaft; the pallet-label printer is 3901 and its report 3903 per client as 097 reads them.</summary>
    Public Enum Eigenschaften As Integer
        Terminalserver_PalettenetikettDrucker = 3901
        Terminalserver_PalettenetikettName = 3903
        Terminalserver_PalettenetikettFA = 3905
        MdeChargenabschlag = 1010
    End Enum

    ''' <summary>
    ''' True only when the chosen row has a non-NULL Wert. A row whose Wert is NULL counts as
    ''' missing here.
    ''' </summary>
    Public Shared Function EigenschaftExists(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As Boolean
        Return GetWert(man, typ, eigenschaft, bereich) IsNot Nothing
    End Function

    ''' <summary>
    ''' A missing property reaches ConversionHelper as Nothing, so the result is whatever ToInt32
    ''' gives for Nothing.
    ''' </summary>
    Public Shared Function abaEigenschaftenGetInt32Value(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As Integer
        Return Renlarex.Core.Tools.ConversionHelper.ToInt32(GetWert(man, typ, eigenschaft, bereich))
    End Function

    Public Shared Function abaEigenschaftenGetStringValue(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As String
        Return Renlarex.Core.Tools.ConversionHelper.ToString(GetWert(man, typ, eigenschaft, bereich))
    End Function

    Private Shared Function GetWert(ByVal man As Mandant, ByVal typ As Typen, ByVal eigenschaft As Eigenschaften, ByVal bereich As String) As Object
        ' DESC puts the specific Bereich row first as long as its value sorts above '*' under the
        ' column's collation.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT Wert FROM abaEigenschaften WHERE Mandant = @Mandant AND Typ = @Typ AND Eigenschaft = @Eigenschaft AND (Bereich = @Bereich OR Bereich = '*') ORDER BY Bereich DESC")
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Typ", GetType(Short), CShort(typ))
        cmd.AppendInParameter("Eigenschaft", GetType(Integer), CInt(eigenschaft))
        ' An empty or Nothing bereich becomes '*', so both sides of the OR then match only the
        ' wildcard row.
        cmd.AppendInParameter("Bereich", GetType(String), If(String.IsNullOrEmpty(bereich), "*", bereich))
        Using rdr As IGenericReader = cmd.ExecuteReader()
            ' Only the top row is read. A specific row with a NULL Wert therefore hides the '*'
            ' row instead of falling back to it.
            If rdr.Read() AndAlso Not IsDBNull(rdr.Item("Wert")) Then Return rdr.Item("Wert")
        End Using
        Return Nothing
    End Function

End Class
