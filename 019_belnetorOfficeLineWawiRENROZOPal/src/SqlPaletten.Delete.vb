' Builds SQL for two jobs: saving the load-carrier (Ladungstraeger) rows of a pallet, and deleting
' pallet data. Each PaletteLadungstraegerSaveCommand overload starts from the shared column and
' value lists from paletteLadungstraegerSqlInsertCommandFields and
' paletteLadungstraegerSqlInsertCommandValues. It adds one context key (tracking event, document,
' document position, picking document, stock booking or feedback) and then fills the shared
' parameters through paletteLadungstraegerFillCommand. The delete functions return plain SQL text
' rather than commands, and Erfassungsart 4100 selects the EK tables while any other value selects
' the VK tables. The private templates produce column lists with a {0} placeholder so one list can
' serve several prefixes.
Imports System.Text
Imports belnetor.OfficeLine.Integration.Paletten.SQLPaletten
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Partial Public Class SqlPaletten

#Region "Paletten Ladungsträger speichern"

	''' <summary>
	''' Plain insert with no existence check, so every call for the same tracking event adds another
	''' row to the tracking table, keyed by trackingEvent.TrackingId.
	''' </summary>
	Public Shared Function PaletteLadungstraegerSaveCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal trackingEvent As TrackingEvent) As IGenericCommand

		Dim sb0 As New StringBuilder

		sb0.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENLADUNGSTRAEGER_TRACKING)

		sb0.Append(paletteLadungstraegerSqlInsertCommandFields())
		sb0.Append(", TrackingId")
		sb0.Append(") VALUES (")

		sb0.Append(paletteLadungstraegerSqlInsertCommandValues())
		sb0.Append(", @TrackingId")
		sb0.Append(")")

		' The mandant's MainDevice is cast to GenericDevice to reach its GenericConnection, so
		' this fails at runtime for any device of another type; the same holds in every overload
		' below.
		Dim savecommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb0.ToString, True)

		' The shared pallet and load-carrier parameters are added here; the context-specific key
		' parameters are appended afterwards so the command ends up holding both sets.
		paletteLadungstraegerFillCommand(man, palette, ladungstraeger, savecommand)

		savecommand.AppendInParameter("TrackingId", GetType(Int32), trackingEvent.TrackingId)

		Return savecommand

	End Function

	''' <summary>
	''' Diese Funktion erzeugt einen parametrisierten Insert-Befehl zum Schreiben der Ladungsträger-Daten in die Datenbank bei einem Lagerbeleg.
	''' </summary>
	''' <param name="man">Der Mandant.</param>
	''' <param name="palette">Die zu speichernde Palette.</param>
	''' <param name="ladungstraeger">Der zu speichernde Ladungsträger.</param>
	Public Shared Function PaletteLadungstraegerSaveCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal belPos As BelegPosition, ByVal belPosStId As Int32) As IGenericCommand

		Dim sb0 As New StringBuilder
		Dim table As String

		' Only 4100 routes to the EK table; every other Erfassungsart, including 4000, writes to
		' the VK table.
		If belPos.Erfassungsart = 4100 Then
			table = TABLE_PALETTENLADUNGSTRAEGER_EK
		Else
			table = TABLE_PALETTENLADUNGSTRAEGER_VK
		End If

		sb0.AppendFormat(" INSERT INTO {0} ( ", table)

		sb0.Append(paletteLadungstraegerSqlInsertCommandFields())
		sb0.Append(", BelId")
		sb0.Append(", BelPosID")

		' BelPosStId is an extra key only for Erfassungsart 4000; the column, the placeholder
		' below and the parameter further down must all use the same condition, or the column and
		' value counts stop matching.
		If belPos.Erfassungsart = 4000 Then
			sb0.Append(", BelPosStId")
		End If

		sb0.Append(") VALUES (")
		sb0.Append(paletteLadungstraegerSqlInsertCommandValues())
		sb0.Append(", @BelId")
		sb0.Append(", @BelPosID")

		If belPos.Erfassungsart = 4000 Then
			sb0.Append(", @BelPosStId")
		End If

		sb0.Append(")")

		Dim savecommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb0.ToString, True)

		paletteLadungstraegerFillCommand(man, palette, ladungstraeger, savecommand)

		savecommand.AppendInParameter("BelID", GetType(Int32), belPos.BelegHandle)
		savecommand.AppendInParameter("BelPosID", GetType(Int32), belPos.Handle)

		' The belPosStId argument is ignored unless Erfassungsart is 4000, so for 4100 any value
		' passed here has no effect.
		If belPos.Erfassungsart = 4000 Then
			savecommand.AppendInParameter("BelPosStId", GetType(Int32), belPosStId)
		End If

		Return savecommand

	End Function

	''' <summary>
	''' Diese Funktion erzeugt einen parametrisierten Insert-Befehl zum Schreiben der Ladungsträger-Daten in die Datenbank bei einem Geschäftsfall.
	''' </summary>
	''' <param name="man">Der Mandant.</param>
	''' <param name="palette">Die zu speichernde Palette.</param>
	''' <param name="ladungstraeger">Der zu speichernde Ladungsträger.</param>
	Public Shared Function PaletteLadungstraegerSaveCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal beleg As Beleg) As IGenericCommand

		Dim sb0 As New StringBuilder
		Dim table As String

		' Same EK/VK choice as the position overload, taken from the document's own Erfassungsart.
		If beleg.Erfassungsart = 4100 Then
			table = TABLE_PALETTENLADUNGSTRAEGER_EK
		Else
			table = TABLE_PALETTENLADUNGSTRAEGER_VK
		End If

		sb0.AppendFormat(" INSERT INTO {0} ( ", table)

		sb0.Append(paletteLadungstraegerSqlInsertCommandFields())
		sb0.Append(", BelId")
		sb0.Append(", BelPosID")
		sb0.Append(") VALUES (")
		sb0.Append(paletteLadungstraegerSqlInsertCommandValues())
		sb0.Append(", @BelId")
		sb0.Append(", @BelPosID")
		sb0.Append(")")

		Dim savecommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb0.ToString, True)

		paletteLadungstraegerFillCommand(man, palette, ladungstraeger, savecommand)

		savecommand.AppendInParameter("BelID", GetType(Int32), beleg.Handle)
		' BelPosID is fixed at 0 to mark a row that belongs to the whole document rather than a
		' position; PalettenDelete for a Beleg removes pallet rows by this same BelPosID = 0
		' marker.
		savecommand.AppendInParameter("BelPosID", GetType(Int32), 0)

		Return savecommand

	End Function

	''' <summary>
	''' Upsert into the picking table: one batch checks for a row matching the key and either
	''' inserts it or updates it in place, so repeated saves for the same key do not create
	''' duplicates.
	''' </summary>
	Public Shared Function PaletteLadungstraegerSaveCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal komBeleg As KomBeleg) As IGenericCommand

		Dim sb0 As New StringBuilder

		' Used both for the existence check and for the UPDATE filter. Mandant, Versandeinheit,
		' BelegJahr, Typ and Ladungstraeger are not added in this method, so they must already be
		' on the command after paletteLadungstraegerFillCommand.
		Dim whereClause As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BelId = @BelID AND BelPosID = @BelPosID AND Typ = @Typ AND Ladungstraeger = @Ladungstraeger"

		' T-SQL IF NOT EXISTS ... BEGIN ... END ELSE BEGIN ... END; the whole string runs as one
		' batch, so both branches are built even though only one executes.
		sb0.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENLADUNGSTRAEGER_KOM, whereClause)

		sb0.Append(" BEGIN ")

		sb0.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENLADUNGSTRAEGER_KOM)

		sb0.Append(paletteLadungstraegerSqlInsertCommandFields())
		sb0.Append(", BelId")
		sb0.Append(", BelPosID")
		sb0.Append(") VALUES (")

		sb0.Append(paletteLadungstraegerSqlInsertCommandValues())
		sb0.Append(", @BelId")
		sb0.Append(", @BelPosID")
		sb0.Append(")")

		sb0.Append(" END ")
		sb0.Append(" ELSE ")
		sb0.Append(" BEGIN ")

		' paletteLadungstraegerSqlUpdateCommandText supplies the shared SET assignments; the key
		' columns are reassigned after it with the same values the WHERE clause matched.
		sb0.AppendFormat(" UPDATE {0} SET ", TABLE_PALETTENLADUNGSTRAEGER_KOM)

		sb0.Append(paletteLadungstraegerSqlUpdateCommandText)
		sb0.Append(", BelId = @BelId")
		sb0.Append(", BelPosID = @BelPosID")

		sb0.AppendFormat(" WHERE {0}", whereClause)

		sb0.Append(" END ")

		Dim savecommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb0.ToString, True)

		paletteLadungstraegerFillCommand(man, palette, ladungstraeger, savecommand)

		savecommand.AppendInParameter("BelID", GetType(Int32), komBeleg.BelID)
		' As with a Beleg, BelPosID 0 ties the row to the picking document as a whole, identified
		' by komBeleg.BelID.
		savecommand.AppendInParameter("BelPosID", GetType(Int32), 0)

		Return savecommand

	End Function

	''' <summary>
	''' Diese Funktion erzeugt einen parametrisierten Insert-Befehl zum Schreiben der Ladungsträger-Daten der Lagerbuchung in die Datenbank.
	''' </summary>
	''' <param name="man">Der Mandant.</param>
	''' <param name="palette">Die zu speichernde Palette.</param>
	''' <param name="ladungstraeger">Der zu speichernde Ladungsträger.</param>
	Public Shared Function PaletteLadungstraegerSaveCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal lagerbuchung As LagerplatzBuchung) As IGenericCommand

		Dim sb0 As New StringBuilder

		' Rows are keyed by the booking id instead of a document, so one stock booking keeps a
		' single row per Typ and Ladungstraeger combination.
		Dim whereClause As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND BuchungsId = @BuchungsId AND Typ = @Typ AND Ladungstraeger = @Ladungstraeger"

		sb0.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENLADUNGSTRAEGER_LAGER, whereClause)

		sb0.Append(" BEGIN ")

		sb0.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENLADUNGSTRAEGER_LAGER)

		sb0.Append(paletteLadungstraegerSqlInsertCommandFields())
		sb0.Append(", BuchungsId")
		sb0.Append(") VALUES (")

		sb0.Append(paletteLadungstraegerSqlInsertCommandValues())
		sb0.Append(", @BuchungsId")
		sb0.Append(")")

		sb0.Append(" END ")
		sb0.Append(" ELSE ")
		sb0.Append(" BEGIN ")

		sb0.AppendFormat(" UPDATE {0} SET ", TABLE_PALETTENLADUNGSTRAEGER_LAGER)

		sb0.Append(paletteLadungstraegerSqlUpdateCommandText)
		sb0.Append(", BuchungsId = @BuchungsId")

		sb0.AppendFormat(" WHERE {0}", whereClause)

		sb0.Append(" END ")

		Dim savecommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb0.ToString, True)

		paletteLadungstraegerFillCommand(man, palette, ladungstraeger, savecommand)

		' Only BuchungsId is added here; the remaining WHERE parameters come from the shared fill
		' step, as in the picking overload.
		savecommand.AppendInParameter("BuchungsId", GetType(Int32), lagerbuchung.BuchungsHandle)

		Return savecommand

	End Function

	''' <summary>
	''' Same insert-or-update pattern as the stock-booking overload, but keyed by the feedback
	''' handle and written to the PPS table.
	''' </summary>
	Public Shared Function PaletteLadungstraegerSaveCommand(ByVal man As Mandant, ByVal palette As Palette, ByVal ladungstraeger As Ladungstraeger, ByVal rueckmeldung As Rueckmeldung) As IGenericCommand

		Dim sb0 As New StringBuilder

		' A feedback's load carrier is identified by RueckmeldungID together with Typ and
		' Ladungstraeger inside the mandant and shipping unit.
		Dim whereClause As String = "Mandant = @Mandant AND Versandeinheit = @Versandeinheit AND BelegJahr = @BelegJahr AND RueckmeldungID = @RueckmeldungID AND Typ = @Typ AND Ladungstraeger = @Ladungstraeger"

		sb0.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", TABLE_PALETTENLADUNGSTRAEGER_PPS, whereClause)

		sb0.Append(" BEGIN ")

		sb0.AppendFormat(" INSERT INTO {0} ( ", TABLE_PALETTENLADUNGSTRAEGER_PPS)

		sb0.Append(paletteLadungstraegerSqlInsertCommandFields())
		sb0.Append(", RueckmeldungID")
		sb0.Append(") VALUES (")

		sb0.Append(paletteLadungstraegerSqlInsertCommandValues())
		sb0.Append(", @RueckmeldungID")
		sb0.Append(")")

		sb0.Append(" END ")
		sb0.Append(" ELSE ")
		sb0.Append(" BEGIN ")

		sb0.AppendFormat(" UPDATE {0} SET ", TABLE_PALETTENLADUNGSTRAEGER_PPS)

		sb0.Append(paletteLadungstraegerSqlUpdateCommandText)
		sb0.Append(", RueckmeldungID = @RueckmeldungID")

		sb0.AppendFormat(" WHERE {0}", whereClause)

		sb0.Append(" END ")

		Dim savecommand As IGenericCommand = DirectCast(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb0.ToString, True)

		paletteLadungstraegerFillCommand(man, palette, ladungstraeger, savecommand)

		savecommand.AppendInParameter("RueckmeldungID", GetType(Int32), rueckmeldung.RueckmeldungsHandle)

		Return savecommand

	End Function

#End Region

#Region "Chargenwechsel Etikett speichern"

	''' <summary>
	''' Returns SQL text that clears the print rows of the current connection only, so other
	''' connections' pending batch-change labels stay untouched.
	''' </summary>
	Public Shared Function ChargenwechseletikettDelete(ByVal man As Mandant) As String

		Dim sb0 As New StringBuilder
		' The connection id is formatted straight into the text, so the result is a complete
		' statement needing no parameters.
		sb0.AppendFormat("DELETE FROM abaDruckChargenwechsel WHERE ConnID = {0}", man.MultiUserServiceMain.ConnectionId)

		Return sb0.ToString
	End Function

#End Region

#Region "Palette Löschen"

	''' <summary>
	''' Deletes only the document-level pallet rows (BelPosID = 0), the ones the Beleg save overload
	''' writes; rows of individual positions are left in place.
	''' </summary>
	Public Shared Function PalettenDelete(ByVal man As Mandant, ByVal beleg As Beleg) As String

		Dim sb0 As New StringBuilder

		Dim table As String
		If beleg.Erfassungsart = 4100 Then
			table = TABLE_PALETTEN_EK
		Else
			table = TABLE_PALETTEN_VK
		End If

		sb0.AppendFormat("DELETE FROM {0}", table)
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = 0", man.Id, beleg.Handle)
		Return sb0.ToString

	End Function

	''' <summary>
	''' Returns one batch of four DELETE statements for a position's pallets. Each suffix
	''' (PosChargen, PosSerienNr, Pos) is appended to the chosen pallet table name, and the pallet
	''' table itself is deleted last.
	''' </summary>
	Public Shared Function PalettenDelete(ByVal man As Mandant, ByVal belegPosition As BelegPosition, ByVal belPosStId As Int32) As String

		Dim sb0 As New StringBuilder

		Dim tablePalette As String
		If belegPosition.Erfassungsart = 4100 Then
			tablePalette = TABLE_PALETTEN_EK
		Else
			tablePalette = TABLE_PALETTEN_VK
		End If

		'Chargen
		sb0.AppendFormat(" DELETE FROM {0}PosChargen", tablePalette)
		' Every statement begins with a space, so the concatenated statements stay separated
		' without semicolons.
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegPosition.BelegHandle, belegPosition.Handle)
		' The BelPosStId filter applies only for Erfassungsart 4000 with a non-negative id.
		' Example: 4000 with belPosStId 3 adds "AND BelPosStId = 3"; 4000 with -1, or 4100 with
		' any value, deletes all rows of the position.
		If belegPosition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If
		'Seriennummern
		sb0.AppendFormat(" DELETE FROM {0}PosSerienNr", tablePalette)
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegPosition.BelegHandle, belegPosition.Handle)
		If belegPosition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If
		'Positionen
		sb0.AppendFormat(" DELETE FROM {0}Pos", tablePalette)
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegPosition.BelegHandle, belegPosition.Handle)
		If belegPosition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If
		'Paletten
		sb0.AppendFormat(" DELETE FROM {0}", tablePalette)
		' The pallet rows themselves go last, after their batch, serial number and position rows
		' have already been removed in this batch.
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegPosition.BelegHandle, belegPosition.Handle)
		If belegPosition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If

		Return sb0.ToString

	End Function

	''' <summary>
	''' Clears all pallet data of a feedback in five statements: batches, serial numbers, positions,
	''' pallets and finally the load-carrier rows saved by the Rueckmeldung overload above.
	''' </summary>
	Public Shared Function PalettenDelete(ByVal man As Mandant, ByVal rm As Rueckmeldung) As String

		Dim sb0 As New StringBuilder

		sb0.AppendFormat("DELETE FROM {0}", TABLE_PALETTENPOSCHARGEN_PPS)
		' The trailing space in each WHERE part keeps the next "DELETE FROM" from running into the
		' RueckmeldungId value.
		sb0.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungId = {1} ", man.Id, rm.RueckmeldungsHandle)

		sb0.AppendFormat("DELETE FROM {0}", TABLE_PALETTENPOSSERIENNR_PPS)
		sb0.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungId = {1} ", man.Id, rm.RueckmeldungsHandle)

		sb0.AppendFormat("DELETE FROM {0}", TABLE_PALETTENPOS_PPS)
		sb0.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungId = {1} ", man.Id, rm.RueckmeldungsHandle)

		sb0.AppendFormat("DELETE FROM {0}", TABLE_PALETTEN_PPS)
		sb0.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungId = {1} ", man.Id, rm.RueckmeldungsHandle)

		sb0.AppendFormat("DELETE FROM {0}", TABLE_PALETTENLADUNGSTRAEGER_PPS)
		sb0.AppendFormat(" WHERE Mandant = {0} AND RueckmeldungId = {1} ", man.Id, rm.RueckmeldungsHandle)

		Return sb0.ToString

	End Function

#End Region

#Region "Palettenpositionen Löschen"

	''' <summary>
	''' Deletes only the position rows of a document position; batch, serial number and colli rows
	''' are cleared by their own functions below, using the same table choice and BelPosStId rule.
	''' </summary>
	Public Shared Function PalettenPositionenDelete(ByVal man As Mandant, ByVal belegposition As BelegPosition, ByVal belPosStId As Int32) As String

		Dim sb0 As New StringBuilder

		Dim table As String
		If belegposition.Erfassungsart = 4100 Then
			table = TABLE_PALETTENPOS_EK
		Else
			table = TABLE_PALETTENPOS_VK
		End If

		sb0.AppendFormat("DELETE FROM {0}", table)
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegposition.BelegHandle, belegposition.Handle)

		' Same rule as in PalettenDelete: a negative belPosStId, or any Erfassungsart other than
		' 4000, removes every row of the position.
		If belegposition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If

		Return sb0.ToString
	End Function

#End Region

#Region "Palettenpositionen Chargen Löschen"

	''' <summary>
	''' Batch-number counterpart of PalettenPositionenDelete, working on the PosChargen tables.
	''' </summary>
	Public Shared Function PalettenPositionenChargenDelete(ByVal man As Mandant, ByVal belegposition As BelegPosition, ByVal belPosStId As Int32) As String

		Dim sb0 As New StringBuilder

		Dim table As String
		If belegposition.Erfassungsart = 4100 Then
			table = TABLE_PALETTENPOSCHARGEN_EK
		Else
			table = TABLE_PALETTENPOSCHARGEN_VK
		End If

		sb0.AppendFormat("DELETE FROM {0}", table)
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegposition.BelegHandle, belegposition.Handle)

		If belegposition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If

		Return sb0.ToString

	End Function

#End Region

#Region "Palettenpositionen Seriennummer Löschen"

	''' <summary>
	''' Serial-number counterpart of PalettenPositionenDelete, with the identical key and BelPosStId
	''' filter.
	''' </summary>
	Public Shared Function PalettenPositionenSerienNrDelete(ByVal man As Mandant, ByVal belegposition As BelegPosition, ByVal belPosStId As Int32) As String

		Dim sb0 As New StringBuilder

		Dim table As String
		If belegposition.Erfassungsart = 4100 Then
			table = TABLE_PALETTENPOSSERIENNR_EK
		Else
			table = TABLE_PALETTENPOSSERIENNR_VK
		End If

		sb0.AppendFormat("DELETE FROM {0}", table)
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegposition.BelegHandle, belegposition.Handle)

		If belegposition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If

		Return sb0.ToString

	End Function

#End Region

#Region "Palettenpositionen Collis Löschen"

	''' <summary>
	''' Colli counterpart of PalettenPositionenDelete; PalettenDelete for a position does not touch
	''' the colli tables, so this must be called on its own when collis are to go.
	''' </summary>
	Public Shared Function PalettenPositionenColliDelete(ByVal man As Mandant, ByVal belegposition As BelegPosition, ByVal belPosStId As Int32) As String

		Dim sb0 As New StringBuilder

		Dim table As String
		If belegposition.Erfassungsart = 4100 Then
			table = TABLE_PALETTENPOSCOLLIS_EK
		Else
			table = TABLE_PALETTENPOSCOLLIS_VK
		End If

		sb0.AppendFormat("DELETE FROM {0}", table)
		sb0.AppendFormat(" WHERE Mandant = {0} AND BelId = {1} AND BelPosID = {2}", man.Id, belegposition.BelegHandle, belegposition.Handle)

		If belegposition.Erfassungsart = 4000 And belPosStId >= 0 Then
			sb0.AppendFormat(" AND BelPosStId = {0}", belPosStId)
		End If

		Return sb0.ToString

	End Function

#End Region

#Region "private Templates für sql Befehle"

	''' <summary>
	''' Extends the pallet template with the print-job columns, in a fixed order after the base
	''' columns; any value list built for it has to follow the same order.
	''' </summary>
	Private Shared Function palettePrintSqlInsertCommandTemplate(ByVal man As Mandant, ByVal palette As Palette, ByVal fullInfo As Boolean) As String

		Dim sb0 As New StringBuilder
		sb0.Append(paletteSqlInsertCommandTemplate(man, palette, fullInfo))

		' Each name keeps the {0} placeholder of the base template, so the whole string can be
		' formatted once with a single prefix.
		sb0.Append(", {0}DruckJobId")
		sb0.Append(", {0}ID")
		sb0.Append(", {0}BelID")
		sb0.Append(", {0}Erfassungsart")

		sb0.Append(", {0}Bericht")
		sb0.Append(", {0}Drucker")
		sb0.Append(", {0}AnzahlEtiketten")
		sb0.Append(", {0}DruckMitVorschau")

		sb0.Append(", {0}ConnID")
		sb0.Append(", {0}IstMischpalette")

		sb0.Append(", {0}VersandeinheitBarcode")
		sb0.Append(", {0}VersandeinheitBarcodeFormatiert")
		sb0.Append(", {0}NettogewichtBarcode")
		sb0.Append(", {0}NettogewichtBarcodeFormatiert")
		sb0.Append(", {0}BruttogewichtBarcode")
		sb0.Append(", {0}BruttogewichtBarcodeFormatiert")
		sb0.Append(", {0}HoeheBarcode")
		sb0.Append(", {0}HoeheBarcodeFormatiert")
		sb0.Append(", {0}LaengeBarcode")
		sb0.Append(", {0}LaengeBarcodeFormatiert")
		sb0.Append(", {0}BreiteBarcode")
		sb0.Append(", {0}BreiteBarcodeFormatiert")
		sb0.Append(", {0}HerstellungsdatumFormatiert")
		sb0.Append(", {0}HerstellungsdatumBarcode")
		sb0.Append(", {0}HerstellungsdatumBarcodeFormatiert")

		sb0.Append(", {0}AbsenderKopfzeile1")
		sb0.Append(", {0}AbsenderKopfzeile2")
		sb0.Append(", {0}EmpfaengerKopfzeile1")
		sb0.Append(", {0}EmpfaengerKopfzeile2")

		palettePrintSqlInsertCommandTemplate = sb0.ToString

	End Function

	Private Shared Function paletteSqlInsertCommandTemplate(ByVal man As Mandant, ByVal palette As Palette, ByVal fullInfo As Boolean) As String

		' InsertTemplate Palette
		Dim sbPalette As New StringBuilder

		' The trailing space after Mandant only affects spacing inside the generated list, not the
		' column name.
		sbPalette.Append("{0}Mandant ")
		sbPalette.Append(", {0}Versandeinheit")
		sbPalette.Append(", {0}Belegjahr")
		sbPalette.Append(", {0}PalID")

		sbPalette.Append(", {0}IstFreigegeben")
		sbPalette.Append(", {0}Sperrgrund")

		sbPalette.Append(", {0}Nettogewicht")
		sbPalette.Append(", {0}Bruttogewicht")
		sbPalette.Append(", {0}Taragewicht")
		sbPalette.Append(", {0}Hoehe")
		sbPalette.Append(", {0}Laenge")
		sbPalette.Append(", {0}Breite")

		sbPalette.Append(", {0}Volumen")
		sbPalette.Append(", {0}Lademeter")
		sbPalette.Append(", {0}Raumgewicht")
		sbPalette.Append(", {0}AnzahlLagen")
		sbPalette.Append(", {0}AnzahlIEKartonProLage")

		sbPalette.Append(", {0}IstNettogewichtManuell")
		sbPalette.Append(", {0}IstBruttogewichtManuell")
		sbPalette.Append(", {0}IstTaragewichtManuell")
		sbPalette.Append(", {0}IstHoeheManuell")
		sbPalette.Append(", {0}IstBreiteManuell")
		sbPalette.Append(", {0}IstLaengeManuell")
		sbPalette.Append(", {0}IstAnzahlLagenManuell")
		sbPalette.Append(", {0}IstAnzahlIEKartonProLageManuell")


		sbPalette.Append(", {0}VaterVersandeinheit")
		sbPalette.Append(", {0}VaterBelegjahr")

		sbPalette.Append(", {0}LagerplatzID")

		' User-defined fields follow the fixed base columns, so their position depends on
		' palette.UserProperties, and in full mode they come before RFID. A matching value list
		' must enumerate the same collection in the same order.
		For Each userdefinedfield As UserDefinedField In palette.UserProperties
			sbPalette.Append(", {0}")
			sbPalette.Append(userdefinedfield.Name)
		Next

		' With fullInfo False the template ends after the user-defined fields; True appends the
		' production, customer, supplier, document and formatted-id columns.
		If Not fullInfo Then
			paletteSqlInsertCommandTemplate = sbPalette.ToString
		Else

			sbPalette.Append(", {0}RFID")
			sbPalette.Append(", {0}Herstellungsdatum")
			sbPalette.Append(", {0}HergestelltVon")
			sbPalette.Append(", {0}HergestelltVonBenutzer")
			sbPalette.Append(", {0}Freigabedatum")
			sbPalette.Append(", {0}FreigegebenVon")
			sbPalette.Append(", {0}ProdAuftragNr")
			sbPalette.Append(", {0}PpsVkVerursacherBelPosID")
			sbPalette.Append(", {0}MaschinenNr")
			sbPalette.Append(", {0}SchichtID")
			sbPalette.Append(", {0}Schichtart")
			sbPalette.Append(", {0}Schichtnummer")
			sbPalette.Append(", {0}GedrucktDatum")
			sbPalette.Append(", {0}GescanntDatum")

			sbPalette.Append(", {0}Transporteinheit")
			sbPalette.Append(", {0}IstAnbruchPalette")
			sbPalette.Append(", {0}IstGeloescht")
			sbPalette.Append(", {0}IstInBestand")
			sbPalette.Append(", {0}LetzteInventurBelegID")
			sbPalette.Append(", {0}Langtext")
			sbPalette.Append(", {0}StatusBearbeiter")
			sbPalette.Append(", {0}StatusDatum")
			sbPalette.Append(", {0}Aktiv")
			sbPalette.Append(", {0}Bestellnummer")
			sbPalette.Append(", {0}PalettenEtikettenJob")

			sbPalette.Append(", {0}VorIdEk")
			sbPalette.Append(", {0}VorIdVk")

			sbPalette.Append(", {0}Kunde")
			sbPalette.Append(", {0}KundeMatchcode")
			sbPalette.Append(", {0}KundeName1")
			sbPalette.Append(", {0}KundeName2")
			sbPalette.Append(", {0}KundeAdressNr")
			sbPalette.Append(", {0}KundeAnrede")
			sbPalette.Append(", {0}KundeZusatz")
			sbPalette.Append(", {0}KundeStrasse")
			sbPalette.Append(", {0}KundeLand")
			sbPalette.Append(", {0}KundePLZ")
			sbPalette.Append(", {0}KundeOrt")
			sbPalette.Append(", {0}KundeILN")

			sbPalette.Append(", {0}Lieferant")
			sbPalette.Append(", {0}LieferantMatchcode")
			sbPalette.Append(", {0}LieferantName1")
			sbPalette.Append(", {0}LieferantName2")
			sbPalette.Append(", {0}LieferantAdressNr")
			sbPalette.Append(", {0}LieferantAnrede")
			sbPalette.Append(", {0}LieferantZusatz")
			sbPalette.Append(", {0}LieferantStrasse")
			sbPalette.Append(", {0}LieferantLand")
			sbPalette.Append(", {0}LieferantPLZ")
			sbPalette.Append(", {0}LieferantOrt")
			sbPalette.Append(", {0}LieferantILN")

			sbPalette.Append(", {0}BelIDEK")
			sbPalette.Append(", {0}BelegnummerEK")
			sbPalette.Append(", {0}BelIDVK")
			sbPalette.Append(", {0}BelegnummerVK")

			sbPalette.Append(", {0}ZielLagerplatzID")

			sbPalette.Append(", {0}IstScanVerarbeitet")
			sbPalette.Append(", {0}IstVerarbeitet2Fertigmeldung")
			sbPalette.Append(", {0}LfdNummerInFA")
			sbPalette.Append(", {0}BewegungsId")
			sbPalette.Append(", {0}VaterPosIndex")


			sbPalette.Append(", {0}VersandeinheitFormatiert")
			sbPalette.Append(", {0}VaterVersandeinheitFormatiert")
			sbPalette.Append(", {0}PalIDFormatiert")

			paletteSqlInsertCommandTemplate = sbPalette.ToString
		End If
	End Function

#End Region

End Class
