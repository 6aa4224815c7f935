' Builds parameterized SQL commands that save palette positions and their Charge rows into a
' family of tables, picked by the overload's context argument. Each method assembles the SQL text
' in a StringBuilder, then creates an IGenericCommand on the Mandant's main device connection. A
' shared fill helper binds the common parameters, and the method appends any extra key parameters
' itself. Most overloads emit an IF NOT EXISTS … INSERT … ELSE UPDATE batch keyed on one WHERE
' string. The tracking, EK/VK and Charge-print variants insert unconditionally, the inventory
' Charge variant deletes and then inserts, and a final command removes positions of one palette
' that are no longer in a collection. Commands are only built and returned; the caller runs them.
Imports belnetor.OfficeLine.Integration.Print
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Partial Public Class SqlPaletten

#Region "Constants for table names"
#End Region

#Region "Command functions"

    ''' <summary>
    ''' Upserts a position into TABLE_PALETTENPOS, keyed on Mandant, Versandeinheit, BelegJahr and
    ''' StId: a second save with the same four values takes the UPDATE branch instead of inserting a
    ''' duplicate.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' The same WHERE text feeds both the existence probe and the UPDATE, so both branches
        ' always address the same row; a key change needs editing only this string.
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOS, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOS)
        ' Fields and values come from two helpers called with the same arguments, so the column
        ' list and the parameter list line up by position; any column added after them must be
        ' added to both lists in the same order.
        sbSql.Append(palettePositionSqlInsertCommandFields(man, palettePos))
        sbSql.Append(") VALUES (")
        sbSql.Append(palettePositionSqlInsertCommandValues(man, palettePos))
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOS)
        ' The UPDATE SET list is produced by its own helper, so it may differ from the insert
        ' column list; columns absent from it are written only on first insert.
        sbSql.Append(palettePositionSqlUpdateCommandText(man, palettePos))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        ' None of the @ parameters used in the text are added in this method; the fill call below
        ' is the only binding step, so it must run before the command is executed.
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        ' The language comes from the all-users properties here, whereas the print overload
        ' receives it from its caller.
        palettePositionFillCommand(man, palettePos, man.PropertyManager.PropertiesAllUsers.Sprache, cmd)

        Return cmd

    End Function

    ''' <summary>
    ''' Saves a print copy of a position into TABLE_PALETTENPOS_PRINT, only if no row with the same
    ''' Mandant, StId, DruckJobId and ID exists; there is no ELSE branch, so an existing row is left
    ''' unchanged.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal druckJobId As Integer, druckJobIdSubID As Integer, ByVal sprache As String) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' Unlike the other keys, this one has no Versandeinheit or BelegJahr, and it uses
        ' @DruckJobId and @ID, which this method does not add itself.
        Dim sqlWhere As String = "Mandant = @Mandant AND StId = @StId AND DruckJobId = @DruckJobId  AND ID = @ID"
        Dim cmd As IGenericCommand

        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOS_PRINT, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOS_PRINT)
        ' The same insert template is formatted twice: with "" its placeholders give plain column
        ' names, with "@" they give parameter names; a template such as "{0}StId, {0}Menge" yields
        ' "StId, Menge" and "@StId, @Menge".
        sbSql.Append(String.Format(palettePositionPrintSqlInsertCommand(man, palettePos), ""))
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionPrintSqlInsertCommand(man, palettePos), "@"))
        sbSql.Append(")")
        sbSql.Append(" END ")

        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        ' The print job id, sub id and caller-supplied language all go to the print fill helper
        ' instead of the generic palettePositionFillCommand.
        palettePositionPrintFillCommand(man, palettePos, druckJobId, druckJobIdSubID, sprache, cmd)
        Return cmd

    End Function

    ''' <summary>
    ''' Writes a tracking row as a plain INSERT with no existence check, so each call adds one more
    ''' row to TABLE_PALETTENPOS_TRACKING for the given event.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal trackingEvent As TrackingEvent) As IGenericCommand
        Dim sbSql As New Text.StringBuilder

        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOS_TRACKING)
        sbSql.Append(palettePositionSqlInsertCommandFields(man, palettePos))
        ' TrackingId is appended after the shared column list and mirrored after the shared value
        ' list, keeping both lists in the same order.
        sbSql.Append(", TrackingId")
        sbSql.Append(") VALUES (")
        sbSql.Append(palettePositionSqlInsertCommandValues(man, palettePos))
        sbSql.Append(", @TrackingId")
        sbSql.Append(")")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionFillCommand(man, palettePos, man.PropertyManager.PropertiesAllUsers.Sprache, cmd)
        ' TrackingId is bound after the fill helper, as the only parameter that helper cannot
        ' supply.
        cmd.AppendInParameter("TrackingId", GetType(Integer), trackingEvent.TrackingId)

        Return cmd
    End Function

    ''' <summary>
    ''' Inserts a position linked to a document position; every call adds a row, because there is no
    ''' existence check or update branch.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal belPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, ByVal belPosStId As Integer) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        Dim cmd As IGenericCommand
        Dim tablename As String

        ' Einkauf positions go to TABLE_PALETTENPOS_EK; every other Erfassungsart, Standard
        ' included, goes to TABLE_PALETTENPOS_VK.
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Einkauf Then
            tablename = TABLE_PALETTENPOS_EK
        Else
            tablename = TABLE_PALETTENPOS_VK
        End If

        sbSql.AppendFormat(" INSERT INTO {0} ( ", tablename)
        sbSql.Append(palettePositionSqlInsertCommandFields(man, palettePos))
        sbSql.Append(", BelId")
        sbSql.Append(", BelPosID")
        ' BelPosStId is added only for Standard positions; for any other Erfassungsart the
        ' belPosStId argument is not used at all.
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Standard Then
            sbSql.Append(", BelPosStId")
        End If
        sbSql.Append(") VALUES (")
        sbSql.Append(palettePositionSqlInsertCommandValues(man, palettePos))
        sbSql.Append(", @BelId")
        sbSql.Append(", @BelPosID")
        ' This test must stay identical to the column test above and the parameter test below, or
        ' the column count, value count and bound parameters no longer match.
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Standard Then
            sbSql.Append(", @BelPosStId")
        End If
        sbSql.Append(")")

        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionFillCommand(man, palettePos, man.PropertyManager.PropertiesAllUsers.Sprache, cmd)
        cmd.AppendInParameter("BelID", GetType(Integer), belPos.BelegHandle)
        cmd.AppendInParameter("BelPosID", GetType(Integer), belPos.Handle)
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Standard Then
            cmd.AppendInParameter("BelPosStId", GetType(Integer), belPosStId)
        End If

        Return cmd

    End Function

    ''' <summary>
    ''' Upserts a position into TABLE_PALETTENPOS_KOM for a KomBeleg, keyed on the usual four
    ''' columns plus BelId, with BelPosID fixed at 0.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal komBeleg As KomBeleg) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' BelPosID is the literal 0 here and is also bound to 0 below, so rows inserted by this
        ' method are the ones later probes find.
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND BelId = @BelID AND BelPosID = 0"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOS_KOM, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOS_KOM)
        sbSql.Append(palettePositionSqlInsertCommandFields(man, palettePos))
        sbSql.Append(", BelId")
        sbSql.Append(", BelPosID")
        ' The Source* columns appear only in the INSERT branch; the UPDATE below uses the shared
        ' update text, so they keep their first-inserted values.
        sbSql.Append(", SourceVersandeinheit")
        sbSql.Append(", SourceBelegjahr")
        sbSql.Append(", SourceStID")
        sbSql.Append(", SourceRefStID")
        sbSql.Append(") VALUES (")
        sbSql.Append(palettePositionSqlInsertCommandValues(man, palettePos))
        sbSql.Append(", @BelId")
        sbSql.Append(", @BelPosID")
        sbSql.Append(", @SourceVersandeinheit")
        sbSql.Append(", @SourceBelegjahr")
        sbSql.Append(", @SourceStID")
        sbSql.Append(", @SourceRefStID")
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOS_KOM)
        sbSql.Append(palettePositionSqlUpdateCommandText(man, palettePos))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionFillCommand(man, palettePos, man.PropertyManager.PropertiesAllUsers.Sprache, cmd)
        cmd.AppendInParameter("BelID", GetType(Integer), komBeleg.BelID)
        ' Bound to 0 to match the literal in the key.
        cmd.AppendInParameter("BelPosID", GetType(Integer), 0)
        ' SourceVersandeinheit is bound as Long from the position's SourceNVE.
        cmd.AppendInParameter("SourceVersandeinheit", GetType(Long), palettePos.SourceNVE)
        ' No separate source year is used: the position's own Belegjahr is stored as
        ' SourceBelegjahr.
        cmd.AppendInParameter("SourceBelegjahr", GetType(Short), palettePos.Belegjahr)
        cmd.AppendInParameter("SourceStID", GetType(Integer), palettePos.SourceStID)
        cmd.AppendInParameter("SourceRefStID", GetType(Integer), palettePos.SourceRefStID)

        Return cmd

    End Function

    ''' <summary>
    ''' Upserts a position into TABLE_PALETTENPOS_LAGER per stock posting, with the posting's
    ''' BuchungsHandle added to the key as BuchungsId.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal lagerbuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND BuchungsId = @BuchungsId"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOS_LAGER, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOS_LAGER)
        sbSql.Append(palettePositionSqlInsertCommandFields(man, palettePos))
        sbSql.Append(", BuchungsId")
        sbSql.Append(") VALUES (")
        sbSql.Append(palettePositionSqlInsertCommandValues(man, palettePos))
        sbSql.Append(", @BuchungsId")
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOS_LAGER)
        sbSql.Append(palettePositionSqlUpdateCommandText(man, palettePos))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionFillCommand(man, palettePos, man.PropertyManager.PropertiesAllUsers.Sprache, cmd)
        ' BuchungsId is used both in the key WHERE and in the inserted values, so one binding
        ' serves both branches.
        cmd.AppendInParameter("BuchungsId", GetType(Integer), lagerbuchung.BuchungsHandle)

        Return cmd
    End Function

    ''' <summary>
    ''' Upserts a position into TABLE_PALETTENPOS_PPS per Rueckmeldung, keyed by the usual four
    ''' columns plus RueckmeldungID taken from RueckmeldungsHandle.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommand(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND RueckmeldungID = @RueckmeldungID"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOS_PPS, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOS_PPS)
        sbSql.Append(palettePositionSqlInsertCommandFields(man, palettePos))
        sbSql.Append(", RueckmeldungID")
        sbSql.Append(") VALUES (")
        sbSql.Append(palettePositionSqlInsertCommandValues(man, palettePos))
        sbSql.Append(", @RueckmeldungID")
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOS_PPS)
        sbSql.Append(palettePositionSqlUpdateCommandText(man, palettePos))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionFillCommand(man, palettePos, man.PropertyManager.PropertiesAllUsers.Sprache, cmd)
        cmd.AppendInParameter("RueckmeldungID", GetType(Integer), rueckmeldung.RueckmeldungsHandle)

        Return cmd
    End Function


    ''' <summary>
    ''' Upserts a position into TABLE_PALETTENPOS_IV for one count list line, with ZaehllisteID and
    ''' position added to the key and to the inserted columns.
    ''' </summary>
    Public Shared Function PalettePositionSaveCommandInventur(ByVal man As Mandant, ByVal palettePos As PalettePosition, ByVal zaehllisteID As Integer, ByVal position As Integer) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' Adding position to the key lets the same palette position appear once per count list
        ' line; e.g. ZaehllisteID 5 with positions 1 and 2 gives two separate rows.
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND ZaehllisteID = @ZaehllisteID AND position = @position"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOS_IV, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOS_IV)
        sbSql.Append(palettePositionSqlInsertCommandFields(man, palettePos))
        sbSql.Append(", ZaehllisteID")
        sbSql.Append(", position")
        sbSql.Append(") VALUES (")
        sbSql.Append(palettePositionSqlInsertCommandValues(man, palettePos))
        sbSql.Append(", @ZaehllisteID")
        sbSql.Append(", @position")
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOS_IV)
        sbSql.Append(palettePositionSqlUpdateCommandText(man, palettePos))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionFillCommand(man, palettePos, man.PropertyManager.PropertiesAllUsers.Sprache, cmd)
        cmd.AppendInParameter("ZaehllisteID", GetType(Integer), zaehllisteID)
        cmd.AppendInParameter("position", GetType(Integer), position)

        Return cmd

    End Function

    ''' <summary>
    ''' Upserts a Charge row of a position into TABLE_PALETTENPOSCHARGEN, keyed on the position key
    ''' plus Charge, so each Charge of a position has at most one row.
    ''' </summary>
    Public Shared Function PalettePositionChargeSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Charge = @Charge"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSCHARGEN, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCHARGEN)
        ' The Charge template is called with True for the column list, the value list and the
        ' update text alike, so all three are built from the same flag.
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(True), ""))
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(True), "@"))
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOSCHARGEN)
        ' AppendFormat is given only the text and no arguments, so the update text is appended as
        ' produced.
        sbSql.AppendFormat(palettePositionChargeSqlUpdateCommandText(True))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        ' All parameters, including @Charge in the key, are bound by
        ' palettePositionChargeFillCommand; this overload adds none of its own.
        palettePositionChargeFillCommand(man, palPos, charge, cmd)

        Return cmd

    End Function

    ''' <summary>
    ''' Inserts a Charge print row into TABLE_PALETTENPOSCHARGEN_PRINT unconditionally; each call
    ''' adds a row.
    ''' </summary>
    Public Shared Function PalettePositionChargePrintSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge, druckJobId As Integer, druckJobIdSubID As Integer, verfallsdatum As DateTime) As IGenericCommand
        Dim sbSql As New Text.StringBuilder

        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCHARGEN_PRINT)
        sbSql.Append(String.Format(palettePositionChargePrintSqlInsertCommandTemplate(True), ""))
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargePrintSqlInsertCommandTemplate(True), "@"))
        sbSql.Append(")")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        ' The print job ids and verfallsdatum are passed to the print fill helper, which binds the
        ' parameters named in the template.
        palettePositionChargePrintFillCommand(man, palPos, charge, druckJobId, druckJobIdSubID, verfallsdatum, cmd)

        Return cmd

    End Function
    ''' <summary>
    ''' Inserts one row into abaDruckChargenwechsel from two Charge entries plus the palette's
    ''' Versandeinheit and Belegjahr; the table name is written directly instead of coming from a
    ''' constant.
    ''' </summary>
    Public Shared Function ChargenwechselPrintSaveCommand(ByVal man As Mandant, ByVal charge1 As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, ByVal charge2 As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, ByVal versandeinheit As String, ByVal belegjahr As Int16) As IGenericCommand
        Dim sbSql As New Text.StringBuilder

        sbSql.Append(" INSERT INTO abaDruckChargenwechsel ( ")
        sbSql.Append(String.Format(chargenwechselPrintSqlInsertCommandTemplate(), ""))
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(chargenwechselPrintSqlInsertCommandTemplate(), "@"))
        sbSql.Append(")")

        Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString(), True)

        ' Both Charge entries, the Versandeinheit and the year are bound by the fill helper;
        ' nothing is added here.
        chargenwechselPrintFillCommand(man, charge1, charge2, versandeinheit, belegjahr, command)

        Return command
    End Function

    ''' <summary>
    ''' Saves a Charge row for one count list line by deleting any matching row first and then
    ''' inserting, instead of using IF NOT EXISTS.
    ''' </summary>
    Public Shared Function PalettePositionChargeSaveCommandInventur(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge, ByVal zaehllisteID As Integer, ByVal position As Integer) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' The DELETE matches the full key of the row inserted below (Mandant, zaehllisteID,
        ' position, Versandeinheit, BelegJahr, StId, Charge), so saving the same line twice
        ' replaces the row instead of duplicating it.
        sbSql.AppendFormat("DELETE FROM {0}", TABLE_PALETTENPOSCHARGEN_IV)
        sbSql.Append(" WHERE Mandant = @Mandant AND zaehllisteID = @zaehllisteID AND position = @position")
        sbSql.Append(" AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Charge = @Charge;")
        ' Both statements share one command text separated by ";" and one set of parameters, so
        ' @zaehllisteID and @position are bound once for both.
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCHARGEN_IV)
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(True), ""))
        sbSql.Append(", zaehllisteID")
        sbSql.Append(", position")
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(True), "@"))
        sbSql.Append(", @zaehllisteID")
        sbSql.Append(", @position")
        sbSql.Append(")")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionChargeFillCommand(man, palPos, charge, cmd)
        ' zaehllisteID and position are bound after the Charge fill helper because they serve only
        ' this inventory variant.
        cmd.AppendInParameter("zaehllisteID", GetType(Integer), zaehllisteID)
        cmd.AppendInParameter("position", GetType(Integer), position)

        Return cmd
    End Function

    ''' <summary>
    ''' Adds a Charge row to TABLE_PALETTENPOSCHARGEN_TRACKING for a tracking event, with TrackingId
    ''' appended to both the column and value lists.
    ''' </summary>
    Public Shared Function PalettePositionChargeSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge, ByVal trackingEvent As TrackingEvent) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' Trackingevent wird nie aktualisiert und immer neu angelegt --> kein if exists.
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCHARGEN_TRACKING)
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(True), ""))
        sbSql.Append(", TrackingId")
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(True), "@"))
        sbSql.Append(", @TrackingId")
        sbSql.Append(")")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionChargeFillCommand(man, palPos, charge, cmd)
        ' TrackingId comes from the event, as in the position tracking overload.
        cmd.AppendInParameter("TrackingId", GetType(Integer), trackingEvent.TrackingId)

        Return cmd

    End Function

    ''' <summary>
    ''' Inserts a Charge row linked to a document position; as with the position overload, the table
    ''' and the BelPosStId column depend on Erfassungsart.
    ''' </summary>
    Public Shared Function PalettePositionChargeSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge, ByVal belPos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, ByVal belPosStId As Integer) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        Dim cmd As IGenericCommand
        Dim tablename As String

        ' Einkauf goes to TABLE_PALETTENPOSCHARGEN_EK and every other Erfassungsart goes to
        ' TABLE_PALETTENPOSCHARGEN_VK.
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Einkauf Then
            tablename = TABLE_PALETTENPOSCHARGEN_EK
        Else
            tablename = TABLE_PALETTENPOSCHARGEN_VK
        End If

        ' mit 'if not exists' -- Abfrage kann die Bestandsübersicht nicht gefüllt werden.
        sbSql.AppendFormat(" INSERT INTO {0} ( ", tablename)
        ' Here the Charge template gets False, unlike the base, inventory and tracking variants;
        ' each call inserts a new row.
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), ""))
        sbSql.Append(", BelId")
        sbSql.Append(", BelPosID")
        ' The BelPosStId column, value and parameter are all gated on the same Standard test and
        ' must stay in step.
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Standard Then
            sbSql.Append(", BelPosStId")
        End If
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), "@"))
        sbSql.Append(", @BelId")
        sbSql.Append(", @BelPosID")
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Standard Then
            sbSql.Append(", @BelPosStId")
        End If
        sbSql.Append(")")
        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)

        palettePositionChargeFillCommand(man, palPos, charge, cmd)
        cmd.AppendInParameter("BelID", GetType(Integer), belPos.BelegHandle)
        cmd.AppendInParameter("BelPosID", GetType(Integer), belPos.Handle)
        If belPos.Erfassungsart = Renlarex.OfficeLine.Wawi.BelegEngine.BelegPositionErfassungsart.Standard Then
            cmd.AppendInParameter("BelPosStID", GetType(Integer), belPosStId)
        End If

        Return cmd

    End Function

    ''' <summary>
    ''' Upserts a Charge row into TABLE_PALETTENPOSCHARGEN_KOM, keyed on the position key, Charge,
    ''' BelId and BelPosID.
    ''' </summary>
    Public Shared Function PalettePositionChargeSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge, ByVal komBeleg As KomBeleg) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' @BelPosID is a parameter here, whereas the position KOM overload writes the literal 0;
        ' it is bound to 0 below, so both address BelPosID 0.
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Charge = @Charge AND BelId = @BelID AND BelPosID = @BelPosID"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSCHARGEN_KOM, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCHARGEN_KOM)
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), ""))
        sbSql.Append(", BelId")
        sbSql.Append(", BelPosID")
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), "@"))
        sbSql.Append(", @BelId")
        sbSql.Append(", @BelPosID")
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOSCHARGEN_KOM)
        ' Built with the same False flag as the insert template of this method.
        sbSql.AppendFormat(palettePositionChargeSqlUpdateCommandText(False))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionChargeFillCommand(man, palPos, charge, cmd)
        cmd.AppendInParameter("BelID", GetType(Integer), komBeleg.BelID)
        ' Bound to 0, so every row this method writes or finds has BelPosID 0.
        cmd.AppendInParameter("BelPosID", GetType(Integer), 0)

        Return cmd

    End Function

    ''' <summary>
    ''' Upserts a Charge row into TABLE_PALETTENPOSCHARGEN_LAGER per stock posting, keyed on the
    ''' position key, Charge and BuchungsId.
    ''' </summary>
    Public Shared Function PalettePositionChargeSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge, ByVal lagerbuchung As Renlarex.OfficeLine.Wawi.LagerEngine.LagerplatzBuchung) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        ' BuchungsId is in the key, so the same Charge booked by two postings gives two rows.
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Charge = @Charge AND BuchungsId = @BuchungsId"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSCHARGEN_LAGER, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCHARGEN_LAGER)
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), ""))
        sbSql.Append(", BuchungsId")
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), "@"))
        sbSql.Append(", @BuchungsId")
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOSCHARGEN_LAGER)
        sbSql.AppendFormat(palettePositionChargeSqlUpdateCommandText(False))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionChargeFillCommand(man, palPos, charge, cmd)
        cmd.AppendInParameter("BuchungsId", GetType(Integer), lagerbuchung.BuchungsHandle)

        Return cmd

    End Function

    ''' <summary>
    ''' Upserts a Charge row into TABLE_PALETTENPOSCHARGEN_PPS per Rueckmeldung, keyed on the
    ''' position key, Charge and RueckmeldungID.
    ''' </summary>
    Public Shared Function PalettePositionChargeSaveCommand(ByVal man As Mandant, ByVal palPos As PalettePosition, ByVal charge As Charge, ByVal rueckmeldung As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As IGenericCommand

        Dim sbSql As New Text.StringBuilder
        Dim sqlWhere As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Charge = @Charge AND RueckmeldungID = @RueckmeldungID"
        sbSql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSCHARGEN_PPS, sqlWhere)
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSCHARGEN_PPS)
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), ""))
        sbSql.Append(", RueckmeldungID")
        sbSql.Append(") VALUES (")
        sbSql.Append(String.Format(palettePositionChargeSqlInsertCommandTemplate(False), "@"))
        sbSql.Append(", @RueckmeldungID")
        sbSql.Append(")")
        sbSql.Append(" END ")
        sbSql.Append(" ELSE ")
        sbSql.Append(" BEGIN ")
        sbSql.AppendFormat(" UPDATE {0} SET  ", TABLE_PALETTENPOSCHARGEN_PPS)
        sbSql.AppendFormat(palettePositionChargeSqlUpdateCommandText(False))
        sbSql.AppendFormat(" WHERE {0}", sqlWhere)
        sbSql.Append(" END ")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        palettePositionChargeFillCommand(man, palPos, charge, cmd)
        cmd.AppendInParameter("RueckmeldungID", GetType(Integer), rueckmeldung.RueckmeldungsHandle)

        Return cmd
    End Function

    ''' <summary>
    ''' Builds one DELETE that removes TABLE_PALETTENPOS rows of a palette whose StID is not among
    ''' the given positions, leaving the rows the upsert commands just wrote.
    ''' </summary>
    Public Shared Function PalettePositionDeleteNotExistingCommand(ByVal man As Mandant, ByVal palettePositionen As PalettePositionenCollection) As IGenericCommand

        ' Alle verbliebenen Positionen aus der Palette löschen
        ' Die Positionen werden mit dem Command "PalettePositionSaveCommand" gespeichert (Merge DB-Command)

        Dim sbSql As New Text.StringBuilder
        Dim sbStIDs As New Text.StringBuilder
        ' These defaults are used only when the collection is empty.
        Dim palettenNr As String = "0"
        Dim belegjahr As Int16 = 0

        sbSql.AppendFormat("DELETE FROM {0} WHERE", TABLE_PALETTENPOS)
        sbSql.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")

        ' Each loop pass overwrites palettenNr and belegjahr, so the last position's values are
        ' bound; the command relies on all positions sharing one Versandeinheit and Belegjahr.
        For Each palPos As PalettePosition In palettePositionen
            palettenNr = palPos.Versandeinheit
            belegjahr = palPos.Belegjahr
            If sbStIDs.Length > 0 Then
                sbStIDs.Append(", ")
            End If
            ' StIDs are written directly into the SQL text as a comma list: positions with StID 4,
            ' 9 and 12 give "AND StID NOT IN (4, 9, 12)".
            sbStIDs.Append(palPos.StID)
        Next

        ' With an empty collection no StID filter is added, so every row matching Mandant,
        ' Versandeinheit "0" and BelegJahr 0 is deleted.
        If sbStIDs.Length > 0 Then
            sbSql.AppendFormat(" AND StID NOT IN ({0})", sbStIDs.ToString)
        End If

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sbSql.ToString, True)
        ' Only these three parameters are bound, because the StIDs are already part of the text.
        cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
        cmd.AppendInParameter("Versandeinheit", GetType(Long), palettenNr)
        cmd.AppendInParameter("Belegjahr", GetType(Short), belegjahr)

        Return cmd

    End Function

#End Region


End Class
