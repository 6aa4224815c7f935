' Builds the SQL that reads and upserts the colli rows stored under a pallet of an MDE position
' reference. The save mode selects one of three tables, and getClause turns the colli's full key
' into literal WHERE text. SaveCommand joins an IF NOT EXISTS check, an INSERT and an UPDATE into
' one batch, and mdePosRefPalColliFillCommand supplies its parameters. AenderungsNr is part of the
' key, the columns and the parameters only in ARCHIVE mode, so all four builders test the mode the
' same way.
Imports Renlarex.OfficeLine.Engine


Public Class SqlMdeBelegPositionReferenzPalColli
#Region " Methods "

    ''' <summary>
    ''' Any mode other than STANDARD or ARCHIVE selects the history table.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then
            Return "abaMdeBelegePositionenReferenzPalCollis"
        ElseIf saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            Return "abaMdeArchivBelPosRefPalCollis"
        Else
            Return "abaMdeHistorieBelPosRefPalCol"
        End If
    End Function

    ''' <summary>
    ''' Produces the key of one colli row. For example, Mandant 1, SessionID 7, MdeBelID 100,
    ''' MdeBelPosID 2, ReferenzBelPosID 3, ReferenzBelPosStID 0, MdeBelPosPalID 1 and
    ''' MdeBelPosPalColliID 4 give ' (Mandant=1) AND (MachineID=...) AND (SessionID=7) AND
    ''' (MdeBelID=100) AND (MdeBelPosID=2) AND (ReferenzBelPosID=3) AND (ReferenzBelPosStID=0) AND
    ''' (MdeBelPosPalID=1) AND (MdeBelPosPalColliID=4)'. ARCHIVE mode adds ' AND (AenderungsNr=n)'.
    ''' </summary>
    Public Shared Function getClause(ByVal man As Mandant, ByVal mdePosRefPalColli As MdePositionRefPalColli, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Text.StringBuilder

        Dim clause As New Text.StringBuilder
        'Parameter zum ausfitrern der Position
        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRefPalColli.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRefPalColli.SessionID)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRefPalColli.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRefPalColli.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRefPalColli.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRefPalColli.ReferenzBelPosStId)
        clause.AppendFormat(" AND (MdeBelPosPalID={0})", mdePosRefPalColli.MdeBelPosPalID)
        clause.AppendFormat(" AND (MdeBelPosPalColliID={0})", mdePosRefPalColli.MdeBelPosPalColliID)


        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRefPalColli.AenderungsNummer)
        End If
        Return clause
    End Function

    ''' <summary>
    ''' Selects all collis of one pallet using the pallet filter from
    ''' SqlMdeBelegPositionReferenzPal. It reads with READUNCOMMITTED and sorts by
    ''' MdeBelPosPalColliID, so collis come back in ID order.
    ''' </summary>
    Public Shared Function MdeBelPosRefPalCollisSelect(ByVal man As Mandant, ByVal mdePosRefPal As MdePositionRefPal, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As String
        Dim sqlCommand As New Text.StringBuilder
        Dim clause As New Text.StringBuilder

        clause = SqlMdeBelegPositionReferenzPal.getClauseMdePosRefPalCollis(man, mdePosRefPal, saveMode)

        sqlCommand.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), clause.ToString)
        sqlCommand.Append(" ORDER BY MdeBelPosPalColliID")

        Return sqlCommand.ToString
    End Function

    ''' <summary>
    ''' Every column assigned here needs a parameter added in mdePosRefPalColliFillCommand.
    ''' </summary>
    Private Shared Function mdePosRefPalColliUpdateTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim sqlCommand As New Text.StringBuilder

        sqlCommand.Append(" Mandant = @Mandant")
        sqlCommand.Append(", MachineID = @MachineID")
        sqlCommand.Append(", SessionId = @sessionId")
        sqlCommand.Append(", MdeBelID = @MdeBelID")
        sqlCommand.Append(", MdeBelPosID = @MdeBelPosID")
        sqlCommand.Append(", MdeBelPosPalID = @MdeBelPosPalID")
        sqlCommand.Append(", ReferenzBelPosID = @ReferenzBelPosID")
        sqlCommand.Append(", ReferenzBelPosStID = @ReferenzBelPosStID")
        sqlCommand.Append(", MdeBelPosPalColliID = @MdeBelPosPalColliID")
        sqlCommand.Append(", Menge = @Menge")
        sqlCommand.Append(", GRAI = @GRAI")


        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            sqlCommand.Append(", AenderungsNr = @AenderungsNr")
        End If

        Return sqlCommand.ToString

    End Function

    ''' <summary>
    ''' Formatted once with '' for the column names and once with '@' for the values, so both lists
    ''' hold the same columns in the same order.
    ''' </summary>
    Private Shared Function mdePosRefPalColliInsertTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        Dim sqlCommand As New Text.StringBuilder

        sqlCommand.Append(" {0}Mandant")
        sqlCommand.Append(", {0}MachineID")
        sqlCommand.Append(", {0}SessionID")
        sqlCommand.Append(", {0}MdeBelID")
        sqlCommand.Append(", {0}MdeBelPosID")
        sqlCommand.Append(", {0}MdeBelPosPalID")
        sqlCommand.Append(", {0}ReferenzBelPosID")
        sqlCommand.Append(", {0}ReferenzBelPosStID")
        sqlCommand.Append(", {0}MdeBelPosPalColliID")
        sqlCommand.Append(", {0}Menge")
        sqlCommand.Append(", {0}GRAI")

        'Version ist beim Insert immer in Standardtabelle = Null
        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            sqlCommand.Append(", {0}AenderungsNr")
        End If

        Return sqlCommand.ToString

    End Function

    ''' <summary>
    ''' Menge and GRAI come from the Colli object, and the key values come from the reference
    ''' itself. AenderungsNr is added only in ARCHIVE mode, matching the templates.
    ''' </summary>
    Private Shared Sub mdePosRefPalColliFillCommand(ByVal man As Mandant, ByVal mdePosRefPalColli As MdePositionRefPalColli, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal command As Renlarex.OfficeLine.Data.IGenericCommand)

        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdePosRefPalColli.MachineID)
        command.AppendInParameter("SessionID", GetType(Integer), mdePosRefPalColli.SessionID)
        command.AppendInParameter("MdeBelID", GetType(Long), mdePosRefPalColli.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Integer), mdePosRefPalColli.MdeBelPosId)
        command.AppendInParameter("MdeBelPosPalID", GetType(Integer), mdePosRefPalColli.MdeBelPosPalID)
        command.AppendInParameter("ReferenzBelPosID", GetType(Integer), mdePosRefPalColli.ReferenzBelPosId)
        command.AppendInParameter("ReferenzBelPosStID", GetType(Integer), mdePosRefPalColli.ReferenzBelPosStId)
        command.AppendInParameter("MdeBelPosPalColliID", GetType(Integer), mdePosRefPalColli.MdeBelPosPalColliID)
        command.AppendInParameter("Menge", GetType(Decimal), mdePosRefPalColli.Colli.Menge)
        command.AppendInParameter("GRAI", GetType(String), mdePosRefPalColli.Colli.GRAI)


        If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
            command.AppendInParameter("AenderungsNr", GetType(Integer), mdePosRefPalColli.AenderungsNummer)
        End If
        command.AppendInParameter("RowGuid", GetType(String), mdePosRefPalColli.RowGuid)

    End Sub

    ''' <summary>
    ''' Inserts the row when its key is not found and updates it otherwise, so the call can be
    ''' repeated for the same colli. The key is matched by literals in the WHERE text, while the
    ''' written values travel as parameters.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdePosRefPalColli As MdePositionRefPalColli, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As Renlarex.OfficeLine.Data.IGenericCommand
        Dim sqlCommand As Text.StringBuilder = New Text.StringBuilder
        Dim clause As New Text.StringBuilder

        clause = getClause(man, mdePosRefPalColli, saveMode)

        ' entweder updaten oder einfügen
        sqlCommand.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})",
                                getTableName(saveMode),
                                clause.ToString)
        sqlCommand.Append(" BEGIN ")
        'Wenn noch nicht vorhanden, Insert
        sqlCommand.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        sqlCommand.Append(String.Format(mdePosRefPalColliInsertTemplate(saveMode), ""))
        sqlCommand.Append(") VALUES (")
        sqlCommand.Append(String.Format(mdePosRefPalColliInsertTemplate(saveMode), "@"))
        sqlCommand.Append(")")
        sqlCommand.Append(" END ")

        'Wenn vorhanden, Update
        sqlCommand.Append(" ELSE ")
        sqlCommand.Append(" BEGIN ")
        ' The UPDATE also reassigns the key columns from parameters filled from the same object
        ' the WHERE text was built from.
        sqlCommand.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode))
        sqlCommand.Append(mdePosRefPalColliUpdateTemplate(saveMode))
        sqlCommand.AppendFormat(" WHERE {0}", clause.ToString)
        sqlCommand.Append(" END ")

        Dim command As Renlarex.OfficeLine.Data.IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlCommand.ToString, True)

        mdePosRefPalColliFillCommand(man, mdePosRefPalColli, saveMode, command)
        ' Debug.Print is compiled in only when the DEBUG constant is defined.
        Debug.Print("SqlMdeBelegPositionReferenzPalColli SaveCommand:  " & command.DynamicSql)
        Return command
    End Function

#End Region 'Methods

End Class
