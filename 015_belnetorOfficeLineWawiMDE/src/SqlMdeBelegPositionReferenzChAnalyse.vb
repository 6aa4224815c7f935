Imports System.Text
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.Core.Tools


''' <summary>
''' SQL-Anweisungen für die Analysen der Chargen-Referenzen von MDE-Belegpositionen
''' </summary>
Public Class SqlMdeBelegPositionReferenzChAnalyse
    ''' <summary>
    ''' Welche Tabellen sollen aktualisiert werden
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String

        ' Standard mode uses the working table and archive mode the archive table.
        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD) Then
            Return "abaMdeBelegePositionenReferenzChAnalysen"
        ElseIf (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            Return "abaMdeArchivBelPosRefChAnalysen"
        End If

        ' Every other mode value ends here and is mapped to the history table.
        Return "abaMdeHistorieBelPosRefChAnalysen"

    End Function

    ''' <summary>
    ''' Where-Bedingung für die Datenaktualisierung erstellen
    ''' </summary>
    Public Shared Function getClause(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdePosRefChAnalyse As MdePositionRefChAnalyse, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder

        ' Builds the row key as literal SQL text, not parameters. Only MachineID is quoted
        ' through ToSqlString; the other values are inserted as their formatted text.
        ' SaveCommand uses the same clause for the existence check and for the UPDATE filter.
        Dim sbClause As New StringBuilder()

        'fill the clause in parts
        sbClause.AppendFormat(" (Mandant={0})", CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id)
        sbClause.AppendFormat(" AND (MachineID={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRefChAnalyse.MachineID))
        sbClause.AppendFormat(" AND (SessionID={0})", mdePosRefChAnalyse.sessionId)
        sbClause.AppendFormat(" AND (MdeBelID={0})", mdePosRefChAnalyse.MdeBelID)
        sbClause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRefChAnalyse.MdeBelPosId)
        sbClause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRefChAnalyse.ReferenzBelPosId)
        sbClause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRefChAnalyse.ReferenzBelPosStId)
        sbClause.AppendFormat(" AND (MdeBelPosChID={0})", mdePosRefChAnalyse.MdeBelPosChID)
        sbClause.AppendFormat(" AND (AnalyseID={0})", mdePosRefChAnalyse.AnalyseID)

        ' Archive rows also carry a change number, so it joins the key only in archive mode.
        ' Without it, every archived change of the same analysis would match one key.
        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then sbClause.AppendFormat(" AND (AenderungsNr={0})", mdePosRefChAnalyse.AenderungsNummer)

        Return sbClause


    End Function

    ''' <summary>
    ''' Template für Update
    ''' </summary>
    Private Shared Function mdePosRefChAnalyseUpdateTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        ' Each "@Name" here must match a parameter added in mdePosRefChAnalyseFillCommand. The
        ' key columns are also overwritten, but with the same values the WHERE clause already
        ' matched.
        Dim sb As New StringBuilder()

        sb.Append(" Mandant = @Mandant")
        sb.Append(", MachineID = @MachineID")
        sb.Append(", SessionID = @SessionID")
        sb.Append(", MdeBelID = @MdeBelID")
        sb.Append(", MdeBelPosID = @MdeBelPosID")
        sb.Append(", MdeBelPosChID = @MdeBelPosChID")
        sb.Append(", ReferenzBelPosID = @ReferenzBelPosID")
        sb.Append(", ReferenzBelPosStID = @ReferenzBelPosStID")
        sb.Append(", AnalyseID = @AnalyseID")
        sb.Append(", MerkmalID = @MerkmalID")
        sb.Append(", Bemerkungen = @Bemerkungen")
        sb.Append(", Bearbeiter = @Bearbeiter")
        sb.Append(", Datum = @Datum")
        sb.Append(", Istwert = @Istwert")
        sb.Append(", Sollwert = @Sollwert")
        sb.Append(", ToleranzAbsolutMin = @ToleranzAbsolutMin")
        sb.Append(", ToleranzAbsolutMax = @ToleranzAbsolutMax")
        sb.Append(", MdeFehler = @MdeFehler")
        sb.Append(", MdeWarnungen = @MdeWarnungen")


        ' Must stay in step with the archive-only AenderungsNr parameter in
        ' mdePosRefChAnalyseFillCommand and the archive-only column in the insert template.
        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then sb.Append(", AenderungsNr = @AenderungsNr")

        Return sb.ToString

    End Function


    ''' <summary>
    ''' Template für Insert
    ''' </summary>
    Private Shared Function mdePosRefChAnalyseInsertTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String

        ' One list serves both halves of the INSERT. "{0}" becomes "" for the column list and
        ' "@" for the value list, so ", {0}MachineID" yields ", MachineID" and ", @MachineID".
        Dim sb As New StringBuilder

        sb.Append(" {0}Mandant")
        sb.Append(", {0}MachineID")
        sb.Append(", {0}SessionID")
        sb.Append(", {0}MdeBelID")
        sb.Append(", {0}MdeBelPosID")
        sb.Append(", {0}MdeBelPosChID")
        sb.Append(", {0}ReferenzBelPosID")
        sb.Append(", {0}ReferenzBelPosStID")
        sb.Append(", {0}AnalyseID")
        sb.Append(", {0}MerkmalID")
        sb.Append(", {0}Bemerkungen")
        sb.Append(", {0}Bearbeiter")
        sb.Append(", {0}Datum")
        sb.Append(", {0}Istwert")
        sb.Append(", {0}Sollwert")
        sb.Append(", {0}ToleranzAbsolutMin")
        sb.Append(", {0}ToleranzAbsolutMax")
        sb.Append(", {0}MdeFehler")
        sb.Append(", {0}MdeWarnungen")

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then sb.Append(", {0}AenderungsNr")

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Sql-Query abfüllen
    ''' </summary>
    Private Shared Sub mdePosRefChAnalyseFillCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdePosRefChAnalyse As MdePositionRefChAnalyse, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)

        'Parameters
        command.AppendInParameter("Mandant", GetType(Int16), CType(man, Renlarex.OfficeLine.Engine.MandantBase).Id)
        command.AppendInParameter("MachineID", GetType(String), mdePosRefChAnalyse.MachineID)
        command.AppendInParameter("SessionID", GetType(Int32), mdePosRefChAnalyse.sessionId)
        command.AppendInParameter("MdeBelID", GetType(Int64), mdePosRefChAnalyse.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Int32), mdePosRefChAnalyse.MdeBelPosId)
        command.AppendInParameter("MdeBelPosChID", GetType(Int32), mdePosRefChAnalyse.MdeBelPosChID)
        command.AppendInParameter("ReferenzBelPosID", GetType(Int32), mdePosRefChAnalyse.ReferenzBelPosId)
        command.AppendInParameter("ReferenzBelPosStID", GetType(Int32), mdePosRefChAnalyse.ReferenzBelPosStId)
        command.AppendInParameter("AnalyseID", GetType(Int32), mdePosRefChAnalyse.AnalyseID)
        command.AppendInParameter("MerkmalID", GetType(Int32), mdePosRefChAnalyse.MerkmalID)
        command.AppendInParameter("Bemerkungen", GetType(String), mdePosRefChAnalyse.Bemerkungen)
        command.AppendInParameter("Bearbeiter", GetType(String), mdePosRefChAnalyse.Bearbeiter)

        ' A date that IsValidDate rejects is stored as NULL instead of the raw value.
        If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(mdePosRefChAnalyse.Datum) Then
            command.AppendInParameter("Datum", GetType(Date), mdePosRefChAnalyse.Datum)
        Else
            command.AppendInParameter("Datum", GetType(Date), System.DBNull.Value)
        End If

        ' A nullable decimal without a value is sent as DBNull, so the column is stored as
        ' NULL and not 0. The same rule applies to Sollwert and both tolerance limits below.
        If mdePosRefChAnalyse.Istwert.HasValue Then
            command.AppendInParameter("Istwert", GetType(Decimal), mdePosRefChAnalyse.Istwert)
        Else
            command.AppendInParameter("Istwert", GetType(Decimal), System.DBNull.Value)
        End If

        If mdePosRefChAnalyse.Sollwert.HasValue Then
            command.AppendInParameter("Sollwert", GetType(Decimal), mdePosRefChAnalyse.Sollwert)
        Else
            command.AppendInParameter("Sollwert", GetType(Decimal), System.DBNull.Value)
        End If

        If mdePosRefChAnalyse.ToleranzAbsolutMin.HasValue Then
            command.AppendInParameter("ToleranzAbsolutMin", GetType(Decimal), mdePosRefChAnalyse.ToleranzAbsolutMin)
        Else
            command.AppendInParameter("ToleranzAbsolutMin", GetType(Decimal), System.DBNull.Value)
        End If

        If mdePosRefChAnalyse.ToleranzAbsolutMax.HasValue Then
            command.AppendInParameter("ToleranzAbsolutMax", GetType(Decimal), mdePosRefChAnalyse.ToleranzAbsolutMax)
        Else
            command.AppendInParameter("ToleranzAbsolutMax", GetType(Decimal), System.DBNull.Value)
        End If

        command.AppendInParameter("MdeFehler", GetType(String), mdePosRefChAnalyse.Fehler)
        command.AppendInParameter("MdeWarnungen", GetType(String), mdePosRefChAnalyse.Warnungen)

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then command.AppendInParameter("AenderungsNr", GetType(Int32), mdePosRefChAnalyse.AenderungsNummer)

        command.AppendInParameter("RowGuid", GetType(String), mdePosRefChAnalyse.RowGuid)

    End Sub

    ''' <summary>
    ''' Cursor für die Datenaktualisierung erstellen
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdePosRefChAnalyse As MdePositionRefChAnalyse, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Renlarex.OfficeLine.Data.IGenericCommand

        ' Builds a single batch: IF NOT EXISTS on the key, then INSERT, otherwise UPDATE. A
        ' save therefore creates the row the first time and overwrites it afterwards.
        Dim sbSql As New StringBuilder
        Dim sbClause As New StringBuilder

        sbClause = getClause(man, mdePosRefChAnalyse, saveMode)

        'build sql-query
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", getTableName(saveMode), sbClause.ToString)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        ' Column names come from the template with an empty prefix; the next VALUES list uses
        ' the "@" prefix.
        sbSql.Append(String.Format(mdePosRefChAnalyseInsertTemplate(saveMode), ""))
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(mdePosRefChAnalyseInsertTemplate(saveMode), "@"))
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode))
        sbSql.Append(mdePosRefChAnalyseUpdateTemplate(saveMode))
        ' Uses the same key clause as the existence check, so the UPDATE hits exactly the row
        ' that was found.
        sbSql.AppendFormat(" WHERE {0}", sbClause)
        sbSql.Append(" END ")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)

        ' Parameters are added after the command is created. Their names must match every "@"
        ' placeholder in both templates.
        mdePosRefChAnalyseFillCommand(man, mdePosRefChAnalyse, saveMode, command)

        Return command

    End Function

    ''' <summary>
    ''' Sql-Statement für das Lesen der Analysen einer Chargen-Referenz
    ''' </summary>
    Public Shared Function MdeBelPosRefChargenAnalysenSelect(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal mdePosRefCh As MdePositionRefCh, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Int32) As String

        ' The row filter comes from SqlMdeBelegPositionReferenzCh, so it is keyed on the batch
        ' reference and not on a single analysis.
        Dim sb As New StringBuilder
        Dim sbClause As New StringBuilder

        ' The table still follows saveMode through getTableName.
        sbClause = SqlMdeBelegPositionReferenzCh.getClauseMdePosRefChargenAnalysen(man, mdePosRefCh, saveMode)

        'build sql-query
        sb.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), sbClause.ToString)

        Return sb.ToString

    End Function

End Class
