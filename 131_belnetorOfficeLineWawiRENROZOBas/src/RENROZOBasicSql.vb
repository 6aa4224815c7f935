' Builds SQL commands for the abaDruckChargenSerienNr table, and offers a helper that turns
' delimited text into a comma-separated list of converted values. The select command returns the
' rows for the current Mandant and one Kennzeichen that are not yet printed. The insert command
' adds one job row and returns its new ID. Its column list and value list come from one template
' formatted twice, and chargeSerienNrDruckFillCommand adds a parameter for each placeholder, so a
' new column must be added in both places.
Imports Renlarex.Core.Tools.StringHelper
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports System.Text

Public Class RENROZOBasicSql

    ''' <summary>
    ''' Nothing counts as empty. Each part between delimiters is trimmed and passed through
    ''' SqlStrings.ToSqlString, then the parts are joined with ", ". Empty input still yields one
    ''' converted empty part, because Split returns one element.
    ''' </summary>
    Public Shared Function ValueListToSqlValueList(ByVal valueList As String, ByVal del As Char) As String
        If valueList Is Nothing Then valueList = String.Empty

        Return String.Join(", ", valueList.Split(del).Select(Function(p) Renlarex.Core.Tools.SqlStrings.ToSqlString(p.Trim)))
    End Function



    Public Shared Function PrintChargenSerienNrSelectCommand(man As Mandant, kennzeichen As String) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append("SELECT * FROM abaDruckChargenSerienNr WITH (ReadUncommitted)")
        sb.Append(" WHERE Mandant = @Mandant")
        sb.Append("  AND Kennzeichen = @Kennzeichen")
        ' ISNULL makes a NULL IstGedruckt count as not printed.
        sb.Append("  AND ISNULL(IstGedruckt, 0) = 0")
        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)

        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Kennzeichen", GetType(String), kennzeichen)

        Return cmd
    End Function

    Public Shared Function ChargenSerienNrDruckInsertCommand(man As Mandant, chargeSerienNrDruck As ChargeSerienNrDruck, chargeSerienNr As String, kennzeichen As String) As IGenericCommand
        Dim sb As New StringBuilder
        sb.Append(" INSERT INTO abaDruckChargenSerienNr ( ")
        ' Formatted with "", the template gives the column names; formatted with "@" for VALUES,
        ' it gives the matching parameter names, e.g. " Mandant, ChargeSerienNr" and " @Mandant,
        ' @ChargeSerienNr". Both lists therefore keep the same order.
        sb.Append(String.Format(chargeSerienNrEtikettPrintSqlInsertCommandTemplate, ""))
        sb.Append(")")
        ' The OUTPUT clause sits between the column list and VALUES, where T-SQL requires it, and
        ' returns the generated ID under the name DruckJobID.
        sb.Append(" OUTPUT inserted.ID AS DruckJobID")
        sb.Append(" VALUES (")
        sb.Append(String.Format(chargeSerienNrEtikettPrintSqlInsertCommandTemplate, "@"))
        sb.Append(")")

        Dim cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString, True)
        chargeSerienNrDruckFillCommand(man, chargeSerienNrDruck, chargeSerienNr, kennzeichen, cmd)

        Return cmd
    End Function

    Private Shared Function chargeSerienNrEtikettPrintSqlInsertCommandTemplate() As String
        Dim sb As New StringBuilder
        sb.Append(" {0}Mandant")
        sb.Append(", {0}ChargeSerienNr")
        sb.Append(", {0}Kennzeichen")
        sb.Append(", {0}Artikelnummer")
        sb.Append(", {0}AuspraegungID")
        sb.Append(", {0}Bericht")
        sb.Append(", {0}Drucker")
        sb.Append(", {0}AnzahlEtiketten")
        sb.Append(", {0}DruckMitVorschau")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Parameters are added in a different order from the template, so each name here must match
    ''' one placeholder. DruckMitVorschau is sent as a Short through ConversionHelper.ToInt16.
    ''' </summary>
    Private Shared Sub chargeSerienNrDruckFillCommand(man As Mandant, chargeSerienNrDruck As ChargeSerienNrDruck, chargeSerienNr As String, kennzeichen As String, command As IGenericCommand)
        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("Artikelnummer", GetType(String), chargeSerienNrDruck.Artikelnummer)
        command.AppendInParameter("AuspraegungID", GetType(Integer), chargeSerienNrDruck.AuspraegungID)
        command.AppendInParameter("ChargeSerienNr", GetType(String), chargeSerienNr)
        command.AppendInParameter("Kennzeichen", GetType(String), kennzeichen)

        command.AppendInParameter("Drucker", GetType(String), chargeSerienNrDruck.Drucker)
        command.AppendInParameter("Bericht", GetType(String), chargeSerienNrDruck.Bericht)
        command.AppendInParameter("AnzahlEtiketten", GetType(Short), chargeSerienNrDruck.AnzahlEtiketten)
        command.AppendInParameter("DruckMitVorschau", GetType(Short), Renlarex.Core.Tools.ConversionHelper.ToInt16(chargeSerienNrDruck.DruckMitVorschau))
    End Sub

End Class
