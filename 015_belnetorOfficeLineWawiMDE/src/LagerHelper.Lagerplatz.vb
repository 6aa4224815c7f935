Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine

' The bin names of LagerHelper that the MDE release calls unqualified: the short name of a bin, the store-level bin of a
' store and the condition for a ";"-separated list of bins (InventurHelper).
Partial Public Class LagerHelper

    Public Shared Function GetLagerkennung(ByVal man As Mandant, ByVal platzId As Integer) As String
        Return Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, platzId)
    End Function

    ''' <summary>The bin of store <paramref name="lagerkennung"/> on its top level (0 when there is none).</summary>
    Public Shared Function GetLagerplatzHandle(ByVal man As Mandant, ByVal lagerkennung As String) As Integer
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand("SELECT PlatzID FROM ELBELORLagerplaetze WHERE Mandant = @Mandant AND Lagerkennung = @Lagerkennung ORDER BY Dimensionsebene, PlatzID")
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Lagerkennung", GetType(String), lagerkennung)
        Using reader = cmd.ExecuteReader()
            If reader.Read() Then Return reader.GetInt32("PlatzID")
        End Using
        Return 0
    End Function

    ''' <summary>Kurzbezeichnung IN the bins listed (";"-separated) in <paramref name="von"/>, else in <paramref name="bis"/>.</summary>
    Public Shared Function LagerplatzClause(ByVal von As String, ByVal bis As String) As String
        Dim liste As String = If(String.IsNullOrEmpty(von), bis, von)
        Dim namen = liste.Split(";"c).Where(Function(n) n.Trim().Length > 0).Select(Function(n) SqlStrings.ToSqlString(n.Trim()))
        Return "Kurzbezeichnung IN (" & String.Join(", ", namen) & ")"
    End Function

End Class
