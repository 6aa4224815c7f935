' Builds SQL Server statements that store and read reference rows carrying Charge, Verfallsdatum
' and Menge for a document position, in one of three tables chosen by the save mode. SaveCommand
' joins getTableName, the key predicate from getClause and the two column templates into one IF
' NOT EXISTS insert-else-update batch. It then fills the parameters from the same MdePositionRefCh
' through mdePosRefChFillCommand, so the templates and the parameter list must name the same
' columns. Key values are written into the WHERE text as literals, while stored values travel as
' named parameters. MdeBelPosRefChargenSelect returns a plain SELECT string for all rows of one
' reference position.
Option Explicit On
Option Strict On

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' Holds only Shared members and keeps no state between calls; every method works from its
''' arguments alone.
''' </summary>
Public Class SqlMdeBelegPositionReferenzCh

#Region "Member"

    ''' <summary>
    ''' STANDARD maps to the working table and ARCHIVE to the archive table; every other enum value
    ''' falls through to the history table.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
            Return "abaMdeBelegePositionenReferenzCh"
        ElseIf saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Return "abaMdeArchivBelPosRefCh"
        Else
            Return "abaMdeHistorieBelPosRefCh"
        End If
    End Function

    ''' <summary>
    ''' Returns the WHERE predicate for one row by its full key, with the values inlined as SQL
    ''' text. Only MachineID goes through SqlStrings.ToSqlString; the numeric IDs are formatted with
    ''' their default string form. For example, Mandant 1, SessionID 5 and MdeBelID 42 yield "
    ''' (Mandant=1) AND (MachineID=…) AND (SessionID=5) AND (MdeBelID=42) …".
    ''' </summary>
    Public Shared Function getClause( _
    ByVal man As Mandant, _
    ByVal mdePosRefCh As MdePositionRefCh, _
    ByVal saveMode As MdeEnum.MDE_SAVE_MODE) _
    As System.Text.StringBuilder

        Dim clause As New System.Text.StringBuilder
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(mdePosRefCh.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRefCh.sessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRefCh.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRefCh.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRefCh.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRefCh.ReferenzBelPosStId)
        clause.AppendFormat(" AND (MdeBelPosChID={0})", mdePosRefCh.MdeBelPosChID)
        ' In archive mode the change number joins the key, so each AenderungsNr of the same
        ' position is matched as its own row. The templates and the parameter list add the same
        ' column under the same condition.
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRefCh.AenderungsNummer)
        End If
        Return clause
    End Function

    ' Unterscheidung zwischen Update und Select für unsere L4-Pseudo-Methode
    Public Shared Function getClauseMdePosRefChargenAnalysen( _
    ByVal man As Mandant, _
    ByVal mdePosRefCh As MdePositionRefCh, _
    ByVal saveMode As MdeEnum.MDE_SAVE_MODE) _
    As System.Text.StringBuilder

        ' Builds the same predicate as getClause column for column, including the archive-only
        ' AenderungsNr term.
        Dim clause As New System.Text.StringBuilder
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(mdePosRefCh.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRefCh.sessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRefCh.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRefCh.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRefCh.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRefCh.ReferenzBelPosStId)
        clause.AppendFormat(" AND (MdeBelPosChID={0})", mdePosRefCh.MdeBelPosChID)
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRefCh.AenderungsNummer)
        End If
        Return clause
    End Function

    Private Shared Function mdePosRefChUpdateTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim update As New System.Text.StringBuilder
        update.Append(" Mandant = @Mandant")
        update.Append(", MachineID = @MachineID")
        update.Append(", SessionID = @SessionID")
        update.Append(", MdeBelID = @MdeBelID")
        update.Append(", MdeBelPosID = @MdeBelPosID")
        update.Append(", MdeBelPosChID = @MdeBelPosChID")
        update.Append(", ReferenzBelPosID = @ReferenzBelPosID")
        update.Append(", ReferenzBelPosStID = @ReferenzBelPosStID")
        update.Append(", Charge = @Charge")
        update.Append(", Verfallsdatum = @Verfallsdatum")
        update.Append(", Menge = @Menge")
        update.Append(", MdeFehler = @MdeFehler")
        update.Append(", MdeWarnungen = @MdeWarnungen")
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            update.Append(", AenderungsNr = @AenderungsNr")
        End If
        Return update.ToString
    End Function

    Private Shared Function mdePosRefChInsertTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim insert As New System.Text.StringBuilder
        insert.Append(" {0}Mandant")
        insert.Append(", {0}MachineID")
        insert.Append(", {0}SessionID")
        insert.Append(", {0}MdeBelID")
        insert.Append(", {0}MdeBelPosID")
        insert.Append(", {0}MdeBelPosChID")
        insert.Append(", {0}ReferenzBelPosID")
        insert.Append(", {0}ReferenzBelPosStID")
        insert.Append(", {0}Charge")
        insert.Append(", {0}Verfallsdatum")
        insert.Append(", {0}Menge")
        insert.Append(", {0}MdeFehler")
        insert.Append(", {0}MdeWarnungen")
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            insert.Append(", {0}AenderungsNr")
        End If
        Return insert.ToString
    End Function

    ''' <summary>
    ''' Adds typed input parameters whose names match the @ names in both templates. Mandant comes
    ''' from man.Id and everything else from mdePosRefCh.
    ''' </summary>
    Private Shared Sub mdePosRefChFillCommand( _
        ByVal man As Mandant, _
        ByVal mdePosRefCh As MdePositionRefCh, _
        ByVal saveMode As MdeEnum.MDE_SAVE_MODE, _
        ByVal command As IGenericCommand)

        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdePosRefCh.MachineID)
        command.AppendInParameter("SessionID", GetType(Int32), mdePosRefCh.sessionId)
        command.AppendInParameter("MdeBelID", GetType(Long), mdePosRefCh.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Int32), mdePosRefCh.MdeBelPosId)
        command.AppendInParameter("MdeBelPosChID", GetType(Int32), mdePosRefCh.MdeBelPosChID)
        command.AppendInParameter("ReferenzBelPosID", GetType(Int32), mdePosRefCh.ReferenzBelPosId)
        command.AppendInParameter("ReferenzBelPosStID", GetType(Int32), mdePosRefCh.ReferenzBelPosStId)
        command.AppendInParameter("Charge", GetType(String), mdePosRefCh.Charge)
        ' A date that DateTimeHelper.IsValidDate rejects is sent as DBNull, so the column stores
        ' NULL instead of that value.
        If DateTimeHelper.IsValidDate(mdePosRefCh.Verfallsdatum) Then
            command.AppendInParameter("Verfallsdatum", GetType(Date), mdePosRefCh.Verfallsdatum)
        Else
            command.AppendInParameter("Verfallsdatum", GetType(Date), DBNull.Value)
        End If
        command.AppendInParameter("Menge", GetType(Decimal), mdePosRefCh.Menge)
        command.AppendInParameter("MdeFehler", GetType(String), mdePosRefCh.Fehler)
        command.AppendInParameter("MdeWarnungen", GetType(String), mdePosRefCh.Warnungen)
        ' Added only in archive mode, matching the templates; in the other modes no AenderungsNr
        ' column is written.
        If saveMode = belnetor.OfficeLine.Wawi.MDE.MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            command.AppendInParameter("AenderungsNr", GetType(Int32), mdePosRefCh.AenderungsNummer)
        End If
        command.AppendInParameter("RowGuid", GetType(String), mdePosRefCh.RowGuid)
    End Sub

    ''' <summary>
    ''' Returns the command without running it. The batch tests for a row with the same key and
    ''' inserts it when missing, otherwise updates it, so saving the same object twice still leaves
    ''' one row.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdePosRefCh As MdePositionRefCh, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand

        Dim sql As New System.Text.StringBuilder
        Dim clause As New System.Text.StringBuilder

        clause = getClause(man, mdePosRefCh, saveMode)

        ' The same clause text goes into the EXISTS test and the UPDATE WHERE, so both branches
        ' address the same row.
        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", getTableName(saveMode), clause.ToString)
        sql.Append(" BEGIN ")
        sql.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        ' Column names and parameter names come from one template, so the VALUES entries line up
        ' with the column list.
        sql.Append((String.Format(mdePosRefChInsertTemplate(saveMode), "")))
        sql.Append(") VALUES (")
        sql.Append((String.Format(mdePosRefChInsertTemplate(saveMode), "@")))
        sql.Append(")")
        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")
        sql.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode))
        sql.Append(mdePosRefChUpdateTemplate(saveMode))
        sql.AppendFormat(" WHERE {0}", clause)
        sql.Append(" END ")

        ' With a Nothing or empty Charge, every @Charge reference, in both VALUES and SET, becomes
        ' the literal '', so the column stores an empty string. The Charge parameter is still
        ' added below but is no longer referenced by the SQL.
        If String.IsNullOrEmpty(mdePosRefCh.Charge) Then
            sql.Replace("@Charge", "''")
        End If

        ' The SQL text is handed over here, so the Charge replacement above has to happen before
        ' this line.
        Dim command As IGenericCommand = _
            man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString, True)
        mdePosRefChFillCommand(man, mdePosRefCh, saveMode, command)
        Return command
    End Function

    ''' <summary>
    ''' Returns SQL text, not a command. The row filter comes from
    ''' SqlMdeBelegPositionReferenz.getClauseMdePosRefChargen for the parent MdePositionReferenz.
    ''' </summary>
    Public Shared Function MdeBelPosRefChargenSelect(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, _
                                                ByVal saveMode As MdeEnum.MDE_SAVE_MODE, _
                                                ByVal aenderungsNummer As Integer) As String
        Dim sql As New System.Text.StringBuilder
        Dim clause As New System.Text.StringBuilder

        clause = SqlMdeBelegPositionReferenz.getClauseMdePosRefChargen(man, mdePosRef, saveMode)

        ' READUNCOMMITTED reads without shared locks, so the result can include rows from
        ' transactions not yet committed; ordering by MdeBelPosChID gives a stable row order.
        sql.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), clause.ToString)
        sql.Append(" ORDER BY MdeBelPosChID")

        Return sql.ToString()
    End Function

#End Region

End Class
