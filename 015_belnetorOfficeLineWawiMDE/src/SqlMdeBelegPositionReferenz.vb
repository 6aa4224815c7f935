' Builds the SQL for saving and reading the reference rows of an MDE document position, each tied
' to a referenced position by ReferenzBelPosID and ReferenzBelPosStID. getTableName picks the
' live, archive or history table from the save mode, and getClause forms the literal key filter.
' SaveCommand wraps that filter in an insert-or-update batch: mdePosRefInsertTemplate and
' mdePosRefUpdateTemplate give the columns, and mdePosRefFillCommand gives the values. The
' templates and the fill routine must name the same columns and parameters, with AenderungsNr
' present only in archive mode. MdeBelPosReferenzenSelect returns SELECT text for all references
' of one position, using a filter from SqlMdeBelegPosition.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports System.Text

Public Class SqlMdeBelegPositionReferenz

    ''' <summary>
    ''' Standard mode maps to the live table, archive mode to the archive table, and any other mode
    ''' value to the history table.
    ''' </summary>
    Friend Shared Function getTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD) Then
            Return "abaMdeBelegePositionenReferenz"
        ElseIf (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            Return "abaMdeArchivBelPosReferenz"
        Else
            Return "abaMdeHistorieBelPosRef"
        End If
    End Function

    ''' <summary>
    ''' Key filter for one reference row, written with literal values rather than parameters. With
    ''' Mandant 5, SessionID 3 and MdeBelID 100 the text contains " (Mandant=5)", " AND
    ''' (SessionID=3)" and " AND (MdeBelID=100)" in that order. Only MachineID goes through
    ''' SqlStrings.ToSqlString; the numeric ids are formatted directly.
    ''' </summary>
    Public Shared Function getClause(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As New StringBuilder()

        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRef.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRef.SessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRef.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRef.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRef.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRef.ReferenzBelPosStId)

        ' In archive mode AenderungsNr is part of the key, so each change number of the same
        ' reference is matched as its own row; without it, the existence check would also find
        ' rows of other change numbers.
        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRef.AenderungsNummer)
        End If

        Return clause
    End Function

    ''' <summary>
    ''' Returns the same filter text as getClause for the same arguments.
    ''' </summary>
    Public Shared Function getClauseMdePosRefSeriennummern(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As New StringBuilder()

        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRef.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRef.SessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRef.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRef.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRef.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRef.ReferenzBelPosStId)

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRef.AenderungsNummer)
        End If

        Return clause
    End Function

    ''' <summary>
    ''' Returns the same filter text as getClause for the same arguments.
    ''' </summary>
    Public Shared Function getClauseMdePosRefChargen(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As New StringBuilder()

        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRef.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRef.SessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRef.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRef.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRef.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRef.ReferenzBelPosStId)

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRef.AenderungsNummer)
        End If

        Return clause
    End Function

    ''' <summary>
    ''' Returns the same filter text as getClause for the same arguments.
    ''' </summary>
    Public Shared Function getClauseMdePosRefPaletten(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
        Dim clause As New StringBuilder()

        clause.AppendFormat(" (Mandant={0})", man.Id)
        clause.AppendFormat(" AND (MachineID={0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(mdePosRef.MachineID))
        clause.AppendFormat(" AND (SessionID={0})", mdePosRef.SessionId)
        clause.AppendFormat(" AND (MdeBelID={0})", mdePosRef.MdeBelID)
        clause.AppendFormat(" AND (MdeBelPosID={0})", mdePosRef.MdeBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosID={0})", mdePosRef.ReferenzBelPosId)
        clause.AppendFormat(" AND (ReferenzBelPosStID={0})", mdePosRef.ReferenzBelPosStId)

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            clause.AppendFormat(" AND (AenderungsNr={0})", mdePosRef.AenderungsNummer)
        End If

        Return clause
    End Function

    ''' <summary>
    ''' SET list for the update branch, covering every stored column except RowGuid, so an existing
    ''' row keeps its guid. Key columns are written back with the values they were matched on. Each
    ''' @ name here needs a parameter from mdePosRefFillCommand.
    ''' </summary>
    Private Shared Function mdePosRefUpdateTemplate(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        'Int-Params
        Dim c As New StringBuilder()
        c.Append(" Mandant = @Mandant")
        c.Append(", MachineID = @MachineID")
        c.Append(", SessionID = @SessionID")
        c.Append(", MdeBelID = @MdeBelID")
        c.Append(", MdeBelPosID = @MdeBelPosID")
        c.Append(", ReferenzBelPosID = @ReferenzBelPosID")
        c.Append(", ReferenzBelPosStID = @ReferenzBelPosStID")
        c.Append(", ReferenzTyp = @ReferenzTyp")
        c.Append(", ReferenzBelID = @ReferenzBelID")
        c.Append(", Referenznummer = @Referenznummer")
        c.Append(", ReferenzA0Empfaenger = @ReferenzA0Empfaenger")
        c.Append(", ReferenzA1AdressNr = @ReferenzA1AdressNr")
        c.Append(", Menge = @Menge")
        c.Append(", MengeBasis = @MengeBasis")
        c.Append(", MengeVerarbeitet = @MengeVerarbeitet")
        c.Append(", MengeBasisGescannt = @MengeBasisGescannt")
        c.Append(", VorPosID = @VorPosID")
        c.Append(", Liefertermin = @Liefertermin")
        c.Append(", Kostenstelle = @Kostenstelle")
        c.Append(", Kostentraeger = @Kostentraeger")
        c.Append(", IstVerarbeitet = @IstVerarbeitet")
        c.Append(", BelIdELBELOR = @BelIdELBELOR")
        c.Append(", BelPosIdELBELOR = @BelPosIdELBELOR")
        c.Append(", BelegnummerELBELOR = @BelegnummerELBELOR")
        c.Append(", MdeFehler = @MdeFehler")
        c.Append(", MdeWarnungen = @MdeWarnungen")

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            c.Append(", AenderungsNr = @AenderungsNr")
        End If

        Return c.ToString()
    End Function

    ''' <summary>
    ''' Column list with a {0} prefix placeholder that SaveCommand formats once with an empty string
    ''' and once with @, so the order here fixes the pairing of columns and values. RowGuid is
    ''' listed only when the reference carries a non-empty RowGuid; otherwise the insert gives no
    ''' value for that column.
    ''' </summary>
    Private Shared Function mdePosRefInsertTemplate(ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
        'Int-Params
        Dim c As New StringBuilder()
        c.Append(" {0}Mandant")
        c.Append(", {0}MachineID")
        c.Append(", {0}SessionID")
        c.Append(", {0}MdeBelID")
        c.Append(", {0}MdeBelPosID")
        c.Append(", {0}ReferenzBelPosID")
        c.Append(", {0}ReferenzBelPosStID")
        c.Append(", {0}ReferenzTyp")
        c.Append(", {0}ReferenzBelID")
        c.Append(", {0}Referenznummer")
        c.Append(", {0}ReferenzA0Empfaenger")
        c.Append(", {0}ReferenzA1AdressNr")
        c.Append(", {0}Menge")
        c.Append(", {0}MengeBasis")
        c.Append(", {0}MengeVerarbeitet")
        c.Append(", {0}MengeBasisGescannt")
        c.Append(", {0}VorPosID")
        c.Append(", {0}Liefertermin")
        c.Append(", {0}Kostenstelle")
        c.Append(", {0}Kostentraeger")
        c.Append(", {0}IstVerarbeitet")
        c.Append(", {0}BelIdELBELOR")
        c.Append(", {0}BelPosIdELBELOR")
        c.Append(", {0}BelegnummerELBELOR")
        c.Append(", {0}MdeFehler")
        c.Append(", {0}MdeWarnungen")

        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            c.Append(", {0}AenderungsNr")
        End If

        If Not String.IsNullOrEmpty(mdePosRef.RowGuid) Then
            c.Append(", {0}RowGuid")
        End If

        Return c.ToString()
    End Function

    ''' <summary>
    ''' Supplies the values for the @ names used in both templates, each with its .NET type. Most
    ''' values are passed as they are held on the reference; Liefertermin and IstVerarbeitet are
    ''' adjusted first.
    ''' </summary>
    Private Shared Sub mdePosRefFillCommand(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal command As IGenericCommand)

        command.AppendInParameter("Mandant", GetType(Short), man.Id)
        command.AppendInParameter("MachineID", GetType(String), mdePosRef.MachineID)
        command.AppendInParameter("SessionID", GetType(Integer), mdePosRef.SessionId)
        command.AppendInParameter("MdeBelID", GetType(Long), mdePosRef.MdeBelID)
        command.AppendInParameter("MdeBelPosID", GetType(Integer), mdePosRef.MdeBelPosId)
        command.AppendInParameter("ReferenzBelPosID", GetType(Integer), mdePosRef.ReferenzBelPosId)
        command.AppendInParameter("ReferenzBelPosStID", GetType(Integer), mdePosRef.ReferenzBelPosStId)
        command.AppendInParameter("ReferenzTyp", GetType(String), mdePosRef.ReferenzTyp)
        command.AppendInParameter("ReferenzBelID", GetType(Integer), mdePosRef.ReferenzBelId)
        command.AppendInParameter("Referenznummer", GetType(String), mdePosRef.Referenznummer)
        command.AppendInParameter("ReferenzA0Empfaenger", GetType(String), mdePosRef.ReferenzA0Empfaenger)
        command.AppendInParameter("ReferenzA1AdressNr", GetType(Integer), mdePosRef.ReferenzA1AdressNr)
        command.AppendInParameter("Menge", GetType(Decimal), mdePosRef.Menge)
        command.AppendInParameter("MengeBasis", GetType(Decimal), mdePosRef.MengeBasis)
        command.AppendInParameter("MengeVerarbeitet", GetType(Decimal), mdePosRef.MengeVerarbeitet)
        command.AppendInParameter("MengeBasisGescannt", GetType(Decimal), mdePosRef.MengeBasisGescannt)
        command.AppendInParameter("VorPosID", GetType(Integer), mdePosRef.VorPosId)
        ' A Liefertermin that DateTimeHelper.IsValidDateTime rejects is stored as NULL instead of
        ' being sent as a date.
        If Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(mdePosRef.Liefertermin) Then
            command.AppendInParameter("Liefertermin", GetType(DateTime), mdePosRef.Liefertermin)
        Else
            command.AppendInParameter("Liefertermin", GetType(DateTime), DBNull.Value)
        End If
        command.AppendInParameter("Kostenstelle", GetType(String), mdePosRef.Kostenstelle)
        command.AppendInParameter("Kostentraeger", GetType(String), mdePosRef.Kostentraeger)
        command.AppendInParameter("IstVerarbeitet", GetType(Short), CShort(mdePosRef.IstVerarbeitet))
        command.AppendInParameter("BelIdELBELOR", GetType(Integer), mdePosRef.BelIdELBELOR)
        command.AppendInParameter("BelPosIdELBELOR", GetType(Integer), mdePosRef.BelPosIdELBELOR)
        command.AppendInParameter("BelegnummerELBELOR", GetType(String), mdePosRef.BelegnummerELBELOR)
        command.AppendInParameter("MdeFehler", GetType(String), mdePosRef.Fehler())
        command.AppendInParameter("MdeWarnungen", GetType(String), mdePosRef.Warnungen())

        ' Added only in archive mode, matching the AenderungsNr column in both templates and in
        ' the clause.
        If (saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE) Then
            command.AppendInParameter("AenderungsNr", GetType(Integer), mdePosRef.AenderungsNummer)
        End If
        command.AppendInParameter("RowGuid", GetType(String), mdePosRef.RowGuid)

    End Sub

    ''' <summary>
    ''' Returns a parameterized command that inserts the reference when no row matches getClause and
    ''' otherwise updates the matching row; the caller runs it.
    ''' </summary>
    Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
        Dim sql As New StringBuilder()
        Dim clause As New StringBuilder()

        clause = getClause(man, mdePosRef, saveMode)

        'IF EXISTS wird nicht immer mit Archiv AenderungsNr von Header gefüllt ausgeführt, daher Umweg mit IF NOT EXISTS stattdessen...
        '(Guid macht für die meisten Eigenschaften, welche bei jeder Änderung gelöscht/inseriert werden, keinen Sinn, Archiv-PK ist aber auch nicht eindeutig über mehrere Iterationen bei Negativrückmeldungen)
        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", getTableName(saveMode), clause.ToString())
        sql.Append(" BEGIN ")
        sql.AppendFormat(" INSERT INTO {0} ( ", getTableName(saveMode))
        ' The same template formatted with "" and "@" gives the column list and the value list in
        ' one order; for example " {0}Mandant, {0}MachineID" becomes " Mandant, MachineID" and "
        ' @Mandant, @MachineID".
        sql.Append(String.Format(mdePosRefInsertTemplate(mdePosRef, saveMode), ""))
        sql.Append(") VALUES (")
        sql.Append(String.Format(mdePosRefInsertTemplate(mdePosRef, saveMode), "@"))
        sql.Append(")")
        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")
        sql.AppendFormat(" UPDATE {0} SET  ", getTableName(saveMode))
        sql.Append(mdePosRefUpdateTemplate(saveMode))
        ' The update is limited by the same key filter as the existence check; AppendFormat writes
        ' the StringBuilder out through its ToString.
        sql.AppendFormat(" WHERE {0}", clause)
        sql.Append(" END ")

        ' Parameters are attached only after the command is created, and every @ name in the batch
        ' must get its value from mdePosRefFillCommand.
        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString(), True)

        mdePosRefFillCommand(man, mdePosRef, saveMode, command)

        Return command
    End Function

    ''' <summary>
    ''' Returns SELECT text for all reference rows of one position, filtered by
    ''' SqlMdeBelegPosition.getClauseMdePosReferenzen. The READUNCOMMITTED hint means rows from open
    ''' transactions can appear.
    ''' </summary>
    Public Shared Function MdeBelPosReferenzenSelect(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer) As String
        Dim sql As New StringBuilder()
        Dim clause As New StringBuilder()

        clause = SqlMdeBelegPosition.getClauseMdePosReferenzen(man, mdePos, saveMode)

        'Liefert nur aktuelle Eigenschaften, keine Aktualisierung durch Plugin-Replace
        sql.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", getTableName(saveMode), clause.ToString())
        ' Sorting by position and then by both reference ids keeps the references of each position
        ' together and in a fixed order.
        sql.Append(" ORDER BY MdeBelPosID, ReferenzBelPosID, ReferenzBelPosStID")

        Return sql.ToString()
    End Function


End Class
