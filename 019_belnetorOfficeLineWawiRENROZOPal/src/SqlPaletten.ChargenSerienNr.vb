' Builds SQL commands that bring a pallet position's stored batches (Charge) and serial numbers in
' line with a PalettePosition, across sibling tables picked by context: base, print job, inventory
' count list, purchase or sales document, commissioning document, stock booking and production
' feedback. Each function builds the statement text in a StringBuilder, creates the command from
' the Mandant's main device connection, adds named parameters for its placeholders and returns the
' command without running it. Batch builders zero Menge for batches missing from
' palettePos.Chargen, save builders insert one serial row, mostly behind IF NOT EXISTS, and delete
' builders remove serial rows missing from palettePos.Seriennummern.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine

Partial Public Class SqlPaletten

#Region "Tabellen und Felder"

#End Region


    ''' <summary>
    ''' Base-table batch variant: the WHERE key is only the pallet position identity, Mandant,
    ''' Versandeinheit, BelegJahr and StID, so its rows are not tied to any document, booking or
    ''' job.
    ''' </summary>
    Public Shared Function PalettePositionChargenUpdateNotExistingCommand(man As Mandant, palettePos As PalettePosition) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim chargenBuilder As New StringBuilder

        ' Batches missing from palettePos.Chargen are set to quantity 0 rather than deleted,
        ' so their rows stay in the table. If Chargen is empty, no NOT IN filter is added and
        ' every batch row for this Mandant, Versandeinheit, BelegJahr and StID is zeroed.
        stringBuilder.AppendFormat("UPDATE {0} SET Menge = 0 WHERE", TABLE_PALETTENPOSCHARGEN)
        ' The WHERE keyword ends the previous fragment and each following fragment starts with a
        ' space, so the pieces join into valid SQL; keep these spaces if you edit the text.
        stringBuilder.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
        stringBuilder.Append(" AND StID = @StId ")

        ' The separator goes before every item except the first, so batches A, B and C become
        ' three literals joined by ", ", each made by SqlStrings.ToSqlString. The batch values are
        ' written into the SQL text, while the key values are passed as parameters.
        For Each charge In palettePos.Chargen
            If chargenBuilder.Length > 0 Then chargenBuilder.Append(", ")
            chargenBuilder.Append(SqlStrings.ToSqlString(charge.Charge))
        Next

        ' In T-SQL, NOT IN () with an empty list is a syntax error, so the filter is added only
        ' when at least one batch exists. Without it, the update reaches every batch row of the
        ' key.
        If palettePos.Chargen.Count > 0 Then
            stringBuilder.AppendFormat(" AND Charge NOT IN ({0})", chargenBuilder.ToString())
        End If

        ' The parameters are added after the command is created, and their names must match the @
        ' placeholders in the text above.
        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        ' Mandant and BelegJahr are bound as Int16, so their values must fit -32768 to 32767.
        ' Versandeinheit is bound as Long and StID as Int32.
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Long), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)

        Return command
    End Function

    ''' <summary>
    ''' In the print variant, rows are keyed only by Mandant, DruckJobId, its sub ID (column ID)
    ''' and StID, not by Versandeinheit or BelegJahr.
    ''' </summary>
    Public Shared Function PalettePositionChargenUpdateNotExistingCommand(man As Mandant, palettePos As PalettePosition, druckJobId As Integer, druckJobIdSubID As Integer) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim chargenBuilder As New StringBuilder

        ' The print table has no Versandeinheit or BelegJahr condition, so the same pallet
        ' position can have separate rows under different print jobs.
        stringBuilder.AppendFormat("UPDATE {0} SET Menge = 0 WHERE", TABLE_PALETTENPOSCHARGEN_PRINT)
        stringBuilder.Append(" Mandant = @Mandant AND DruckJobId = @DruckJobId AND ID = @ID AND StID = @StID")

        For Each charge In palettePos.Chargen
            If chargenBuilder.Length > 0 Then chargenBuilder.Append(", ")
            chargenBuilder.Append(SqlStrings.ToSqlString(charge.Charge))
        Next

        If palettePos.Chargen.Count > 0 Then
            stringBuilder.AppendFormat(" AND Charge NOT IN ({0})", chargenBuilder.ToString())
        End If

        ' The parameters here are added in a different order from the placeholders in the text.
        ' Only DruckJobId and ID come from the arguments; Mandant and StID come from the Mandant
        ' and the position.
        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("DruckJobId", GetType(Int32), druckJobId)
        command.AppendInParameter("ID", GetType(Int32), druckJobIdSubID)

        Return command
    End Function

    ''' <summary>
    ''' Inventory variant: same as the base variant, but narrowed by ZaehllisteID and Position. Only
    ''' one count-list position's batches are zeroed, and with an empty Chargen list every batch row
    ''' of that count-list position is set to 0.
    ''' </summary>
    Public Shared Function PalettePositionChargenUpdateNotExistingCommandInventur(man As Mandant, palettePos As PalettePosition, zaehllisteID As Integer, position As Integer) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim chargenBuilder As New StringBuilder

        stringBuilder.AppendFormat("UPDATE {0} SET Menge = 0 WHERE", TABLE_PALETTENPOSCHARGEN_IV)
        stringBuilder.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr ")
        ' ZaehllisteID and Position are not fields of PalettePosition, so they are bound from the
        ' zaehllisteID and position arguments further down.
        stringBuilder.Append(" AND StID = @StId AND ZaehllisteID = @ZaehllisteID AND Position = @Position")

        For Each charge In palettePos.Chargen
            If chargenBuilder.Length > 0 Then chargenBuilder.Append(", ")
            chargenBuilder.Append(SqlStrings.ToSqlString(charge.Charge))
        Next

        If palettePos.Chargen.Count > 0 Then
            stringBuilder.AppendFormat(" AND Charge NOT IN ({0})", chargenBuilder.ToString())
        End If

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Long), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("ZaehllisteID", GetType(Int32), zaehllisteID)
        command.AppendInParameter("Position", GetType(Int32), position)

        Return command
    End Function

    ''' <summary>
    ''' Document-position variant: the key adds the document (BelId) and its position (BelPosID) to
    ''' the pallet position identity.
    ''' </summary>
    Public Shared Function PalettePositionChargenUpdateNotExistingCommand(man As Mandant, palettePos As PalettePosition, belPos As BelegPosition, belPosStId As Integer) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim chargenBuilder As New StringBuilder

        Dim tableName As String
        ' Only Einkauf goes to the EK table. Every other Erfassungsart, Artikel included, goes to
        ' the VK table.
        If belPos.Erfassungsart = BelegPosition.Erfassungsarten.Einkauf Then
            tableName = TABLE_PALETTENPOSCHARGEN_EK
        Else
            tableName = TABLE_PALETTENPOSCHARGEN_VK
        End If

        stringBuilder.AppendFormat("UPDATE {0} SET Menge = 0 WHERE", tableName)
        stringBuilder.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr ")
        stringBuilder.Append(" AND StID = @StId AND BelId = @BelID AND BelPosID = @BelPosID ")

        ' Only Artikel positions are narrowed by BelPosStId; for every other Erfassungsart the
        ' belPosStId argument has no effect on the command.
        If belPos.Erfassungsart = BelegPosition.Erfassungsarten.Artikel Then
            stringBuilder.Append(" and BelPosStId = @BelPosStId")
        End If

        For Each charge In palettePos.Chargen
            If chargenBuilder.Length > 0 Then chargenBuilder.Append(", ")
            chargenBuilder.Append(SqlStrings.ToSqlString(charge.Charge))
        Next

        If palettePos.Chargen.Count > 0 Then
            stringBuilder.AppendFormat(" AND Charge NOT IN ({0})", chargenBuilder.ToString())
        End If

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Long), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        ' BelID is taken from belPos.BelegHandle and BelPosID from belPos.Handle.
        command.AppendInParameter("BelID", GetType(Int32), belPos.BelegHandle)
        command.AppendInParameter("BelPosID", GetType(Int32), belPos.Handle)
        ' This check mirrors the one that adds the BelPosStId condition, so placeholder and
        ' parameter stay paired. Changing one without the other leaves either a placeholder with
        ' no value or a parameter with no placeholder.
        If belPos.Erfassungsart = BelegPosition.Erfassungsarten.Artikel Then
            command.AppendInParameter("BelPosStId", GetType(Int32), belPosStId)
        End If

        Return command
    End Function

    ''' <summary>
    ''' Commissioning variant: the key holds the commissioning document's BelID, with BelPosID fixed
    ''' at 0 below, so it matches only rows stored at document level.
    ''' </summary>
    Public Shared Function PalettePositionChargenUpdateNotExistingCommand(man As Mandant, palettePos As PalettePosition, komBeleg As KomBeleg) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim chargenBuilder As New StringBuilder

        stringBuilder.AppendFormat("UPDATE {0} SET Menge = 0 WHERE", TABLE_PALETTENPOSCHARGEN_KOM)
        stringBuilder.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr ")
        stringBuilder.Append(" AND StID = @StId AND BelId = @BelID AND BelPosID = @BelPosID ")

        For Each charge In palettePos.Chargen
            If chargenBuilder.Length > 0 Then chargenBuilder.Append(", ")
            chargenBuilder.Append(SqlStrings.ToSqlString(charge.Charge))
        Next

        If palettePos.Chargen.Count > 0 Then
            stringBuilder.AppendFormat(" AND Charge NOT IN ({0})", chargenBuilder.ToString())
        End If

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Long), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("BelID", GetType(Int32), komBeleg.BelID)
        ' BelPosID is always 0 here, and the matching serial save below writes 0 too, so batch and
        ' serial rows of a commissioning document share this key.
        command.AppendInParameter("BelPosID", GetType(Int32), 0)

        Return command
    End Function

    ''' <summary>
    ''' Stock-booking variant: rows are narrowed to one booking, whose BuchungsId comes from
    ''' lagerbuchung.BuchungsHandle.
    ''' </summary>
    Public Shared Function PalettePositionChargenUpdateNotExistingCommand(man As Mandant, palettePos As PalettePosition, lagerbuchung As LagerplatzBuchung) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim chargenBuilder As New StringBuilder

        stringBuilder.AppendFormat("UPDATE {0} SET Menge = 0 WHERE", TABLE_PALETTENPOSCHARGEN_LAGER)
        stringBuilder.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr ")
        stringBuilder.Append(" AND StID = @StId AND BuchungsId = @BuchungsId ")

        For Each charge In palettePos.Chargen
            If chargenBuilder.Length > 0 Then chargenBuilder.Append(", ")
            chargenBuilder.Append(SqlStrings.ToSqlString(charge.Charge))
        Next

        If palettePos.Chargen.Count > 0 Then
            stringBuilder.AppendFormat(" AND Charge NOT IN ({0})", chargenBuilder.ToString())
        End If

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Long), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        ' BuchungsHandle is bound as Int32, like the other handle-based keys in this class.
        command.AppendInParameter("BuchungsId", GetType(Int32), lagerbuchung.BuchungsHandle)

        Return command
    End Function

    ''' <summary>
    ''' Production-feedback variant: rows are narrowed to one feedback record, whose RueckmeldungID
    ''' comes from rueckmeldung.RueckmeldungsHandle.
    ''' </summary>
    Public Shared Function PalettePositionChargenUpdateNotExistingCommand(man As Mandant, palettePos As PalettePosition, rueckmeldung As Rueckmeldung) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim chargenBuilder As New StringBuilder

        stringBuilder.AppendFormat("UPDATE {0} SET Menge = 0 WHERE", TABLE_PALETTENPOSCHARGEN_PPS)
        stringBuilder.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr ")
        stringBuilder.Append(" AND StID = @StId AND RueckmeldungID = @RueckmeldungID ")

        For Each charge In palettePos.Chargen
            If chargenBuilder.Length > 0 Then chargenBuilder.Append(", ")
            chargenBuilder.Append(SqlStrings.ToSqlString(charge.Charge))
        Next

        If palettePos.Chargen.Count > 0 Then
            stringBuilder.AppendFormat(" AND Charge NOT IN ({0})", chargenBuilder.ToString())
        End If

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Long), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("RueckmeldungID", GetType(Int32), rueckmeldung.RueckmeldungsHandle)

        Return command
    End Function

    ''' <summary>
    ''' Serial save for the base table: the insert runs only if no row with the same identity and
    ''' Seriennummer exists. Calling it twice with serial S1 leaves one row, and an existing row's
    ''' other columns are not updated.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommand(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim existsSql As String
        ' This key lists the columns that make a serial row unique in the base table; the inserted
        ' values must hold the same key for the check to stop duplicates.
        existsSql = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Seriennummer = @Seriennummer"

        ' The check and the insert are sent together as one T-SQL batch of IF NOT EXISTS, then
        ' BEGIN INSERT END.
        stringBuilder.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSSERIENNR, existsSql)
        stringBuilder.Append(" BEGIN ")
        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSSERIENNR)
        ' The column list and the value list come from two helpers, and they must match in count
        ' and order, or values land in the wrong columns or the insert fails.
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandFields())
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandValues())
        stringBuilder.Append(")")
        stringBuilder.Append(" END ")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)

        ' No parameter is added in this method itself, so the fill helper has to bind every
        ' placeholder used in the check and in the value list.
        palettePositionSerienNrFillCommand(man, palPos, serienNr, command)

        Return command
    End Function

    ''' <summary>
    ''' Print-job serial save: the duplicate check uses Mandant, StId, Seriennummer, DruckJobId and
    ''' ID, with no Versandeinheit or BelegJahr.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommand(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag, druckJobId As Integer, druckJobIdSubID As Integer) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim existsSql As String
        existsSql = "Mandant = @Mandant AND StId = @StId AND Seriennummer = @Seriennummer AND DruckJobId = @DruckJobId AND ID = @ID"

        stringBuilder.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSSERIENNR_PRINT, existsSql)
        stringBuilder.Append(" BEGIN ")
        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSSERIENNR_PRINT)
        ' One template is formatted twice, with an empty string for the column names and with "@"
        ' for the value list, so each column X shows up as X and as @X in the same place. The two
        ' lists cannot fall out of order.
        stringBuilder.Append(String.Format(palettePositionSerienNrPrintSqlInsertCommandTemplate(), ""))
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(String.Format(palettePositionSerienNrPrintSqlInsertCommandTemplate(), "@"))
        stringBuilder.Append(")")
        stringBuilder.Append(" END ")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)

        ' DruckJobId and the sub ID are handed to the print fill helper, as no parameter is added
        ' in this method itself.
        palettePositionSerienNrPrintFillCommand(man, palPos, serienNr, druckJobId, druckJobIdSubID, command)

        Return command
    End Function

    ''' <summary>
    ''' Inventory serial save: the duplicate check also holds zaehllisteID and position, so the same
    ''' serial can be stored once for each count-list position.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommandInventur(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag, zaehllisteID As Integer, position As Integer) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim existsSql As String
        existsSql = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Seriennummer = @Seriennummer AND zaehllisteID = @ZaehllisteID AND position = @position"

        stringBuilder.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSSERIENNR_IV, existsSql)

        stringBuilder.Append(" BEGIN ")
        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSSERIENNR_IV)
        stringBuilder.Append(palettePositionSerienNrInventurSqlInsertCommandFields())
        ' The two extra columns are added after the helper's columns in both lists, at matching
        ' positions, so the names and values stay aligned.
        stringBuilder.Append(", zaehllisteID")
        stringBuilder.Append(", position")
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(palettePositionSerienNrInventurSqlInsertCommandValues())
        stringBuilder.Append(", @zaehllisteID")
        stringBuilder.Append(", @position")
        stringBuilder.Append(")")
        stringBuilder.Append(" END ")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)

        palettePositionSerienNrInventurFillCommand(man, palPos, serienNr, command)

        ' These two parameters are added after the fill helper has run, and they bind the
        ' @zaehllisteID and @position placeholders used in both the check and the values.
        command.AppendInParameter("zaehllisteID", GetType(Int32), zaehllisteID)
        command.AppendInParameter("position", GetType(Int32), position)
        Return command
    End Function

    ''' <summary>
    ''' Tracking variant: no IF NOT EXISTS guard, so each run of the returned command inserts a new
    ''' row, even for a serial and TrackingId already stored.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommand(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag, trackingEvent As TrackingEvent) As IGenericCommand
        Dim stringBuilder As New StringBuilder

        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSSERIENNR_TRACKING)
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandFields())
        stringBuilder.Append(", TrackingId")
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandValues())
        stringBuilder.Append(", @TrackingId")
        stringBuilder.Append(")")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)

        palettePositionSerienNrFillCommand(man, palPos, serienNr, command)
        ' TrackingId is the only value this method binds itself; the rest come from the shared
        ' fill helper.
        command.AppendInParameter("TrackingId", GetType(Int32), trackingEvent.TrackingId)

        Return command
    End Function

    ''' <summary>
    ''' Document-position serial save: also inserted with no duplicate check, into the EK table for
    ''' Einkauf and the VK table for every other Erfassungsart.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommand(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag, belPos As BelegPosition, belPosStId As Integer) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim tableName As String
        If belPos.Erfassungsart = BelegPosition.Erfassungsarten.Einkauf Then
            tableName = TABLE_PALETTENPOSSERIENNR_EK
        Else
            tableName = TABLE_PALETTENPOSSERIENNR_VK
        End If

        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", tableName)
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandFields())
        stringBuilder.Append(", BelId")
        stringBuilder.Append(", BelPosID")
        ' The BelPosStId column, its value placeholder and its parameter are each added only for
        ' Artikel. All three checks must change together to keep the columns, values and
        ' parameters matched.
        If belPos.Erfassungsart = BelegPosition.Erfassungsarten.Artikel Then
            stringBuilder.Append(", BelPosStId")
        End If
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandValues())
        stringBuilder.Append(", @BelId")
        stringBuilder.Append(", @BelPosID")
        If belPos.Erfassungsart = BelegPosition.Erfassungsarten.Artikel Then
            stringBuilder.Append(", @BelPosStId")
        End If
        stringBuilder.Append(")")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)

        palettePositionSerienNrFillCommand(man, palPos, serienNr, command)
        ' BelID comes from belPos.BelegHandle and BelPosID from belPos.Handle, the same sources
        ' the batch update of this variant uses.
        command.AppendInParameter("BelID", GetType(Int32), belPos.BelegHandle)
        command.AppendInParameter("BelPosID", GetType(Int32), belPos.Handle)
        If belPos.Erfassungsart = BelegPosition.Erfassungsarten.Artikel Then
            command.AppendInParameter("BelPosStId", GetType(Int32), belPosStId)
        End If

        Return command
    End Function

    ''' <summary>
    ''' Commissioning serial save: the insert is guarded, and the check includes BelID and BelPosID
    ''' so duplicates are found per commissioning document.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommand(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag, komBeleg As KomBeleg) As IGenericCommand
        Dim stringBuilder As New StringBuilder

        Dim existsSql As String
        existsSql = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Seriennummer = @Seriennummer AND BelId = @BelID AND BelPosID = @BelPosID"

        stringBuilder.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSSERIENNR_KOM, existsSql)
        stringBuilder.Append(" BEGIN ")
        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSSERIENNR_KOM)
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandFields())
        stringBuilder.Append(", BelId")
        stringBuilder.Append(", BelPosID")
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandValues())
        stringBuilder.Append(", @BelId")
        stringBuilder.Append(", @BelPosID")
        stringBuilder.Append(")")
        stringBuilder.Append(" END ")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)

        palettePositionSerienNrFillCommand(man, palPos, serienNr, command)
        command.AppendInParameter("BelID", GetType(Int32), komBeleg.BelID)
        ' A fixed 0 is bound for BelPosID, so the check and the stored row both use position 0 for
        ' every serial of this document.
        command.AppendInParameter("BelPosID", GetType(Int32), 0)

        Return command
    End Function

    ''' <summary>
    ''' Stock-booking serial save: the check is narrowed by BuchungsId, so one serial can appear
    ''' once per booking of the same pallet position.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommand(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag, lagerbuchung As LagerplatzBuchung) As IGenericCommand
        Dim stringBuilder As New StringBuilder

        Dim existsSql As String
        existsSql = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Seriennummer = @Seriennummer AND BuchungsId = @BuchungsId"

        stringBuilder.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSSERIENNR_LAGER, existsSql)
        stringBuilder.Append(" BEGIN ")
        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSSERIENNR_LAGER)
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandFields())
        stringBuilder.Append(", BuchungsId")
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandValues())
        stringBuilder.Append(", @BuchungsId")
        stringBuilder.Append(")")
        stringBuilder.Append(" END ")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        palettePositionSerienNrFillCommand(man, palPos, serienNr, command)
        ' BuchungsId comes from lagerbuchung.BuchungsHandle and is used in both the existence
        ' check and the inserted row.
        command.AppendInParameter("BuchungsId", GetType(Int32), lagerbuchung.BuchungsHandle)

        Return command
    End Function

    ''' <summary>
    ''' Production-feedback serial save: the check is narrowed by RueckmeldungID, taken from
    ''' rueckmeldung.RueckmeldungsHandle further down.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrSaveCommand(man As Mandant, palPos As PalettePosition, serienNr As SeriennummernEintrag, rueckmeldung As Rueckmeldung) As IGenericCommand
        Dim stringBuilder As New StringBuilder

        Dim existsSql As String
        existsSql = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND StId = @StId AND Seriennummer = @Seriennummer AND RueckmeldungID = @RueckmeldungID"

        stringBuilder.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENPOSSERIENNR_PPS, existsSql)
        stringBuilder.Append(" BEGIN ")
        stringBuilder.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENPOSSERIENNR_PPS)
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandFields())
        stringBuilder.Append(", RueckmeldungID")
        stringBuilder.Append(")")
        stringBuilder.Append(" VALUES (")
        stringBuilder.Append(palettePositionSerienNrSqlInsertCommandValues())
        stringBuilder.Append(", @RueckmeldungID")
        stringBuilder.Append(")")
        stringBuilder.Append(" END ")

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        palettePositionSerienNrFillCommand(man, palPos, serienNr, command)
        ' The fill helper binds the shared placeholders, and this line adds the only parameter
        ' specific to this variant.
        command.AppendInParameter("RueckmeldungID", GetType(Int32), rueckmeldung.RueckmeldungsHandle)

        Return command
    End Function

    ''' <summary>
    ''' Serial numbers missing from palettePos.Seriennummern are deleted, unlike batches, which
    ''' are only zeroed. With an empty list, every serial row for this Mandant, Versandeinheit, BelegJahr
    ''' and StID is deleted. Example: with S1, S2 and S3 stored and a list holding only S1, S2
    ''' and S3 are removed.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim seriennummerBuilder As New StringBuilder

        stringBuilder.AppendFormat("DELETE FROM {0} WHERE", TABLE_PALETTENPOSSERIENNR)
        stringBuilder.Append(" Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr")
        stringBuilder.Append(" AND StID = @StId ")

        ' The serials are joined as literals by the same pattern as the batch lists, with ", "
        ' before every item except the first.
        For Each seriennummer In palettePos.Seriennummern
            If seriennummerBuilder.Length > 0 Then seriennummerBuilder.Append(", ")
            seriennummerBuilder.Append(SqlStrings.ToSqlString(seriennummer.Seriennummer))
        Next

        ' The filter is added only when the joined text is not empty, which avoids an invalid NOT
        ' IN (). An empty Seriennummern list therefore widens the delete to the whole key.
        If seriennummerBuilder.Length > 0 Then
            stringBuilder.AppendFormat(" AND Seriennummer NOT IN ({0})", seriennummerBuilder.ToString())
        End If

        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("Versandeinheit", GetType(Long), palettePos.Versandeinheit)
        command.AppendInParameter("Belegjahr", GetType(Int16), palettePos.Belegjahr)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)

        Return command
    End Function

    ''' <summary>
    ''' In the print variant, deletion is keyed only by Mandant, DruckJobId, its sub ID (column ID)
    ''' and StID.
    ''' </summary>
    Public Shared Function PalettePositionSerienNrDeleteNotExistingCommand(man As Mandant, palettePos As PalettePosition, druckJobId As Integer, druckJobIdSubID As Integer) As IGenericCommand
        Dim stringBuilder As New StringBuilder
        Dim seriennummerBuilder As New StringBuilder

        ' Only the print table is affected here; serial rows of the same pallet position in the
        ' base table are left alone.
        stringBuilder.AppendFormat("DELETE FROM {0} WHERE", TABLE_PALETTENPOSSERIENNR_PRINT)
        stringBuilder.Append(" Mandant = @Mandant AND DruckJobId = @DruckJobId AND ID = @ID AND StID = @StID")

        For Each seriennummer In palettePos.Seriennummern
            If seriennummerBuilder.Length > 0 Then seriennummerBuilder.Append(", ")
            seriennummerBuilder.Append(SqlStrings.ToSqlString(seriennummer.Seriennummer))
        Next

        If seriennummerBuilder.Length > 0 Then
            stringBuilder.AppendFormat(" AND Seriennummer NOT IN ({0})", seriennummerBuilder.ToString())
        End If

        ' Only DruckJobId and ID come from the arguments; Mandant and StID come from the Mandant
        ' and the position, as in the print batch update.
        Dim command = man.MainDevice.GenericConnection.CreateSqlStringCommand(stringBuilder.ToString(), True)
        command.AppendInParameter("Mandant", GetType(Int16), man.Id)
        command.AppendInParameter("StId", GetType(Int32), palettePos.StID)
        command.AppendInParameter("DruckJobId", GetType(Int32), druckJobId)
        command.AppendInParameter("ID", GetType(Int32), druckJobIdSubID)

        Return command
    End Function

End Class
