' The rental movement types of a company (belnetor.OfficeLine.Wawi.Verleihung.Verleihbewegungsarten, table
' abaVerleihbewegungsarten), which no folder of the first commit holds.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Public Class Verleihbewegungsarten

    ''' <summary>The movement type with this code, or Nothing when the company has none.</summary>
    Public Function VerleihbewegungsArt(ByVal man As Mandant, ByVal kennung As Short) As Verleihbewegungsart
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateCommand(
            "SELECT Kennung, Bezeichnung, Wirkung, Optionen, Standardtext FROM abaVerleihbewegungsarten WHERE Mandant = @Mandant AND Kennung = @Kennung")
        cmd.AppendInParameter("@Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("@Kennung", GetType(Short), kennung)
        Using r As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(cmd)
            If Not r.Read() Then Return Nothing
            Return New Verleihbewegungsart With {
                .Kennung = ConversionHelper.ToInt16(r("Kennung")),
                .Bezeichnung = ConversionHelper.ToString(r("Bezeichnung")),
                .Wirkung = ConversionHelper.ToInt16(r("Wirkung")),
                .Optionen = ConversionHelper.ToInt32(r("Optionen")),
                .Standardtext = ConversionHelper.ToString(r("Standardtext"))}
        End Using
    End Function

End Class
