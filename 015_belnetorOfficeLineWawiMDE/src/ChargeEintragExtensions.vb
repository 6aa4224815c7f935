' Adds extension helpers to a batch collection: a comma-separated list of SQL-formatted batch
' values, and the sum of their quantities.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Friend Module ChargeEintragExtensions

    <Runtime.CompilerServices.Extension()>
    Public Function ToSqlInClause(chargen As ChargenEintragCollection) As String
        Const del = ", "
        ' An empty collection gives an empty string.
        Return String.Join(del, chargen.Select(Function(x) x.Charge.ToSqlString()).ToArray)
    End Function

    <Runtime.CompilerServices.Extension()>
    Public Function TotalMenge(chargen As ChargenEintragCollection) As Decimal
        Return chargen.Sum(Function(x) x.Menge)
    End Function

End Module
