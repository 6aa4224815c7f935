' Builds the SQL for the address import: plain SELECT strings that read the rows of a named table
' for one import ID, and parameterised commands that find an existing address, current account or
' bank connection by the value in the user field named by UserfieldEmpfaengerExtern. Every query
' keeps to the current Mandant and reads WITH READUNCOMMITTED, so it doesn't wait on locks and may
' see rows not yet committed. The lookup commands are created on the Mandant's main connection.
' Their ORDER BY decides which row comes first, which UIAdressenDataProvider relies on because it
' reads only the first row.
Option Strict On
Option Explicit On
Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices
Imports Renlarex.OfficeLine.Data.Devices.Main

Public Class SqlUiAdressen

    ''' <summary>
    ''' Selects one row by ID within an import, with the numbers formatted straight into the text.
    ''' Example: Mandant Id 3, importID 7, id 42 gives "... WHERE  (Mandant=3) AND (ImportID=7) AND
    ''' (ID=42) ORDER BY ID"; the doubled space comes from the clause's leading blank and does no
    ''' harm.
    ''' </summary>
    Friend Shared Function UIRecordSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal uiTableName As String, ByVal importID As Integer, ByVal id As Integer) As String

        Dim sql As String = ""
        Dim clause As StringBuilder = getClause(man, importID, id)
        Dim sb As New Text.StringBuilder

        sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", uiTableName)
        sb.AppendFormat(" WHERE {0}", clause.ToString())
        sb.Append(" ORDER BY ID")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Same statement without the ID filter, so it returns every row of the import in ascending ID
    ''' order.
    ''' </summary>
    Friend Shared Function UIRecordSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal uiTableName As String, ByVal importID As Integer) As String

        Dim sql As String = ""
        Dim clause As StringBuilder = getClause(man, importID)
        Dim sb As New Text.StringBuilder

        sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", uiTableName)
        sb.AppendFormat(" WHERE {0}", clause.ToString())
        sb.Append(" ORDER BY ID")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' The clause text starts with a space and has no WHERE keyword; both UIRecordSelect overloads
    ''' add it.
    ''' </summary>
    Private Shared Function getClause(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal importID As Integer) As StringBuilder
        Dim clause As New StringBuilder
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ImportID={0})", importID)
        Return clause
    End Function

    Private Shared Function getClause(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal importID As Integer, ByVal id As Integer) As StringBuilder
        Dim clause As New StringBuilder
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (ImportID={0})", importID)
        clause.AppendFormat(" AND (ID={0})", id)
        Return clause
    End Function

    Friend Shared Function selectAdresseIdByEmpfaengerExternCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal empfaengerExtern As String) As IGenericCommand

        Dim sql As New Text.StringBuilder
        sql.Append("SELECT ELBELORAdressen.Adresse, ELBELORAdressen.Matchcode")
        sql.Append(" FROM ELBELORAdressen WITH (ReadUncommitted)")
        sql.Append(" WHERE (ELBELORAdressen.Mandant = @Mandant)")
        ' A column name can't be bound as a parameter, so the constant is formatted into the text;
        ' only the values are bound.
        sql.AppendFormat(" AND (ELBELORAdressen.{0} = @EmpfaengerExtern)", UiAdressenKonstanten.UserfieldEmpfaengerExtern)
        sql.Append(" AND (ELBELORAdressen.Kategorie = 0)")
        sql.Append(" ORDER BY ELBELORAdressen.Adresse")

        Dim command As IGenericCommand

        command = man.MainDevice.GenericConnection.CreateCommand(GenericCommandType.Text, sql.ToString, False)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("empfaengerExtern", GetType(String), empfaengerExtern)

        Return command

    End Function

    ''' <summary>
    ''' Uses the same match as the address lookup, joined to the current accounts of that address in
    ''' the same Mandant and narrowed to one KtoArt. An address with several such accounts yields
    ''' several rows, ordered by address and then by account.
    ''' </summary>
    Friend Shared Function selectKontokorrentIdByEmpfaengerExternCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal empfaengerExtern As String, ByVal ktoArt As String) As IGenericCommand

        Dim sql As New Text.StringBuilder
        sql.Append("SELECT ELBELORKontokorrent.Kto")
        sql.Append(", ELBELORAdressen.Adresse, ELBELORAdressen.Matchcode")
        sql.Append(" FROM ELBELORAdressen WITH (ReadUncommitted)")
        sql.Append(" INNER JOIN ELBELORKontokorrent WITH (ReadUncommitted)")
        sql.Append("  ON ELBELORAdressen.Mandant = ELBELORKontokorrent.Mandant")
        sql.Append("  AND ELBELORAdressen.Adresse = ELBELORKontokorrent.Adresse")
        sql.Append(" WHERE (ELBELORAdressen.Mandant = @Mandant)")
        sql.AppendFormat(" AND (ELBELORAdressen.{0} = @EmpfaengerExtern)", UiAdressenKonstanten.UserfieldEmpfaengerExtern)
        sql.Append(" AND (ELBELORKontokorrent.KtoArt = @KtoArt)")
        sql.Append(" AND (ELBELORAdressen.Kategorie = 0)")
        sql.Append(" ORDER BY ELBELORAdressen.Adresse, ELBELORKontokorrent.Kto")

        Dim command As IGenericCommand

        command = man.MainDevice.GenericConnection.CreateCommand(GenericCommandType.Text, sql.ToString, False)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("EmpfaengerExtern", GetType(String), empfaengerExtern)
        command.AppendInParameter("KtoArt", GetType(String), ktoArt)

        Return command

    End Function

    ''' <summary>
    ''' Spaces are removed before binding, so "1234 5678" and "12345678" match the same stored
    ''' Konto, and stored Konto or BLZ values that contain spaces are never matched. Both arguments
    ''' must be non-Nothing, since Replace is called on them.
    ''' </summary>
    Friend Shared Function selectBankverbindungIdByEmpfaengerExternCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal empfaengerExtern As String, ByVal kto As String, ByVal blz As String) As IGenericCommand
        kto = kto.Replace(" ", "")
        blz = blz.Replace(" ", "")

        Dim sql As New Text.StringBuilder
        sql.Append("SELECT ELBELORBankverbindungenD.ID, ELBELORBankverbindungenD.Matchcode")
        ' The alias keeps the address matchcode apart from the bank connection's own Matchcode
        ' column.
        sql.Append(", ELBELORAdressen.Adresse, ELBELORAdressen.Matchcode AS AdrMatchcode")
        sql.Append(" FROM ELBELORAdressen WITH (ReadUncommitted)")
        sql.Append(" INNER JOIN ELBELORBankverbindungenD WITH (ReadUncommitted)")
        sql.Append("  ON ELBELORAdressen.Mandant = ELBELORBankverbindungenD.Mandant")
        sql.Append("  AND ELBELORAdressen.Adresse = ELBELORBankverbindungenD.Adresse")
        sql.Append(" WHERE (ELBELORAdressen.Mandant = @Mandant)")
        sql.AppendFormat(" AND (ELBELORAdressen.{0} = @EmpfaengerExtern)", UiAdressenKonstanten.UserfieldEmpfaengerExtern)
        sql.Append(" AND (ELBELORAdressen.Kategorie = 0)")
        ' Only bank connections with Attribut 1 are considered; ordering by address and then bank
        ' ID fixes which row comes first.
        sql.Append(" AND (ELBELORBankverbindungenD.Attribut = 1)")
        sql.Append(" AND (ELBELORBankverbindungenD.Konto = @Konto)")
        sql.Append(" AND (ELBELORBankverbindungenD.BLZ = @BLZ)")
        sql.Append(" ORDER BY ELBELORAdressen.Adresse, ELBELORBankverbindungenD.ID")

        Dim command As IGenericCommand

        command = man.MainDevice.GenericConnection.CreateCommand(GenericCommandType.Text, sql.ToString, False)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("empfaengerExtern", GetType(String), empfaengerExtern)
        command.AppendInParameter("Konto", GetType(String), kto)
        command.AppendInParameter("BLZ", GetType(String), blz)

        Return command

    End Function

End Class
