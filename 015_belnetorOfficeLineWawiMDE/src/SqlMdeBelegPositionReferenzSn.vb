' Builds the SQL that reads and upserts the serial-number rows of an MDE position reference. The
' save mode picks one of three tables, and getClause writes the row key as literal WHERE text.
' SaveCommand puts an IF NOT EXISTS check, an INSERT and an UPDATE into one batch, and
' mdePosRefSnFillCommand supplies the values as parameters. In ARCHIVE mode AenderungsNr joins the
' key, both column lists and the parameters, so these builders have to change together.
Imports Renlarex.OfficeLine.Engine


Public Class SqlMdeBelegPositionReferenzSn
#Region " Methods "

    ''' <summary>
    ''' Every mode other than STANDARD or ARCHIVE maps to the history table.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
            Return "abaMdeBelegePositionenReferenzSn"
        ElseIf saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Return "abaMdeArchivBelPosRefSn"
        Else
            Return "abaMdeHistorieBelPosRefSn"
        End If
    End Function

    ''' <summary>
    ''' Produces the key of one serial-number row, ending with MdeBelPosSnID. For example, SessionID
    ''' 5, MdeBelID 20, MdeBelPosID 1 and MdeBelPosSnID 3 contribute ' AND (SessionID=5) AND
    ''' (MdeBelID=20) AND (MdeBelPosID=1) ... AND (MdeBelPosSnID=3)'. The serial number is not part
    ''' of the key, so a changed number for the same ID updates the existing row.
    ''' </summary>
    Public Shared Function getClause(ByVal man As Mandant, ByVal mdePosRefSn As MdePositionRefSn, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Text.StringBuilder

        Dim clause As New Text.StringBuilder
        'Parameter zum ausfitrern der Position
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRefSn.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRefSn.sessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRefSn.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRefSn.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRefSn.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRefSn.ReferenzBelPosStId)
        clause.AppendFormat(" AND (MdeBelPosSnID={0})", mdePosRefSn.mdeBelPosSnId)

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRefSn.AenderungsNummer)
        End If
        Return clause
    End Function

    ''' <summary>
    ''' Seriennummer, MdeFehler and MdeWarnungen are the data columns; the rest repeat the key with
    ''' values from the parameters.
    ''' </summary>
    Private Shared Function mdePosRefSnUpdateTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim sqlCommand As New Text.StringBuilder

        sqlCommand.Append(" Mandant = @Mandant")
        sqlCommand.Append(", MachineID = @MachineID")
        sqlCommand.Append(", SessionId = @SessionId")
        sqlCommand.Append(", MdeBelID = @MdeBelID")
        sqlCommand.Append(", MdeBelPosID = @MdeBelPosID")
        sqlCommand.Append(", MdeBelPosSnID = @MdeBelPosSnID")
        sqlCommand.Append(", ReferenzBelPosID = @ReferenzBelPosID")
        sqlCommand.Append(", ReferenzBelPosStID = @ReferenzBelPosStID")
        sqlCommand.Append(", Seriennummer = @Seriennummer")
        sqlCommand.Append(", MdeFehler = @MdeFehler")
        sqlCommand.Append(", MdeWarnungen = @MdeWarnungen")


        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            sqlCommand.Append(", AenderungsNr = @AenderungsNr")
        End If

        Return sqlCommand.ToString

    End Function

    ''' <summary>
    ''' Formatted with '' for the column list and with '@' for the value list, which keeps names and
    ''' values aligned.
    ''' </summary>
    Private Shared Function mdePosRefSnInsertTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim sqlCommand As New Text.StringBuilder

        sqlCommand.Append(" {0}Mandant")
        sqlCommand.Append(", {0}MachineID")
        sqlCommand.Append(", {0}SessionID")
        sqlCommand.Append(", {0}MdeBelID")
        sqlCommand.Append(", {0}MdeBelPosID")
        sqlCommand.Append(", {0}MdeBelPosSnID")
        sqlCommand.Append(", {0}ReferenzBelPosID")
        sqlCommand.Append(", {0}ReferenzBelPosStID")
        sqlCommand.Append(", {0}Seriennummer")
        sqlCommand.Append(", {0}MdeFehler")
        sqlCommand.Append(", {0}MdeWarnungen")

        'Version ist beim Insert immer in Standardtabelle = Null
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            sqlCommand.Append(", {0}AenderungsNr")
        End If

        Return sqlCommand.ToString

    End Function

    ''' <summary>
    ''' MdeFehler and MdeWarnungen take the object's Fehler and Warnungen values. Each name used in
    ''' the templates must have a parameter added here.
    ''' </summary>
    Private Shared Sub mdePosRefSnFillCommand(ByVal man As Mandant, ByVal mdeposRefSn As MdePositionRefSn, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)

        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdeposRefSn.MachineID)
        command.AppendInParameter("SessionID", GetType(Integer), mdeposRefSn.sessionId)
        command.AppendInParameter("MdeBelID", GetType(Long), mdeposRefSn.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Integer), mdeposRefSn.MdeBelPosId)
        command.AppendInParameter("MdeBelPosSnID", GetType(Integer), mdeposRefSn.mdeBelPosSnId)
        command.AppendInParameter("ReferenzBelPosID", GetType(Integer), mdeposRefSn.ReferenzBelPosId)
        command.AppendInParameter("ReferenzBelPosStID", GetType(Integer), mdeposRefSn.ReferenzBelPosStId)
        command.AppendInParameter("Seriennummer", GetType(String), mdeposRefSn.Seriennummer)
        command.AppendInParameter("MdeFehler", GetType(String), mdeposRefSn.Fehler)
        command.AppendInParameter("MdeWarnungen", GetType(String), mdeposRefSn.Warnungen)

        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            command.AppendInParameter("AenderungsNr", GetType(Integer), mdeposRefSn.AenderungsNummer)
        End If
        command.AppendInParameter("RowGuid", GetType(String), mdeposRefSn.RowGuid)

    End Sub

    ''' <summary>
    ''' The literal key decides whether the INSERT or the UPDATE branch runs. The parameters carry
    ''' the values written in either case, so repeated saves of the same row update it in place.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdePosRefSn As MdePositionRefSn, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Renlarex.OfficeLine.Data.IGenericCommand

        Dim sqlCommand As Text.StringBuilder = New Text.StringBuilder
        Dim clause As New Text.StringBuilder

        clause = getClause(man, mdePosRefSn, saveMode)

        ' entweder updaten oder einfügen
        sqlCommand.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                                getTableName(saveMode),
                                clause.ToString)
        sqlCommand.Append(" BEGIN ")
        'Wenn noch nicht vorhanden, Insert
        sqlCommand.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        sqlCommand.Append(String.Format(mdePosRefSnInsertTemplate(saveMode), ""))
        sqlCommand.Append(") VALUES (")
        sqlCommand.Append(String.Format(mdePosRefSnInsertTemplate(saveMode), "@"))
        sqlCommand.Append(")")
        sqlCommand.Append(" END ")

        'Wenn vorhanden, Update
        sqlCommand.Append(" ELSE ")
        sqlCommand.Append(" BEGIN ")
        sqlCommand.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode))
        sqlCommand.Append(mdePosRefSnUpdateTemplate(saveMode))
        sqlCommand.AppendFormat(" WHERE {0}", clause.ToString)
        sqlCommand.Append(" END ")

        Dim command As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)

        mdePosRefSnFillCommand(man, mdePosRefSn, saveMode, command)

        Return command
    End Function

    ''' <summary>
    ''' Reads all serial-number rows of one position reference using the filter from
    ''' SqlMdeBelegPositionReferenz. It reads with READUNCOMMITTED and has no ORDER BY, so the
    ''' server decides the row order.
    ''' </summary>
    Public Shared Function MdeBelPosRefSeriennummernSelect(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE,
                                                           ByVal aenderungsNummer As Integer) As String
        Dim sqlCommand As New Text.StringBuilder
        Dim clause As New Text.StringBuilder

        clause = SqlMdeBelegPositionReferenz.getClauseMdePosRefSeriennummern(man, mdePosRef, saveMode)

        sqlCommand.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), clause.ToString)
        Return sqlCommand.ToString
    End Function

#End Region 'Methods

End Class
