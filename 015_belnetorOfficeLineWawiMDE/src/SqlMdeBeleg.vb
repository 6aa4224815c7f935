' Builds the SQL text and parameterised commands that read, save and delete scanner document
' headers, together with their properties, positions and position references. The save mode picks
' one of three header tables, and every statement targets that table. Most statements share one
' key clause: client, machine, session and document id, plus the change number in archive mode.
' Saving is a single insert-or-update batch. Its column list, value list and SET list come from
' two template builders, and one fill routine supplies the matching parameters. All members are
' Shared and keep no state, so each call builds its text afresh from its arguments.
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Erweiterungen.Chargen
Imports Renlarex.OfficeLine.Shared
Imports System.Text

Public Class SqlMdeBeleg
	'********************************************************************************************

	Friend Shared Function GetTableName(ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
		' Only the standard and archive modes are tested by name, so the history mode and any
		' other value fall through to abaMdeHistorieBelege.
		If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD Then Return "abaMdeBelege"
		If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then Return "abaMdeArchivBelege"
		Return "abaMdeHistorieBelege"
	End Function

	'********************************************************************************************

	Public Shared Function GetClause(ByVal man As Mandant, ByVal machineId As String,
	                                 ByVal sessionId As Integer, ByVal mdeBelId As Long,
	                                 ByVal saveMode As MdeEnum.MDE_SAVE_MODE,
	                                 ByVal aenderungsNummer As Integer) As StringBuilder
		' The key values are written into the text as literals, not as parameters, so callers can
		' paste the result into any WHERE. MachineID is the only string and is passed through
		' SqlStrings.ToSqlString. Example with client 1, session 5 and id 42: " (Mandant=1) AND
		' (MachineID=…) AND (SessionID=5) AND (MdeBelID=42)".
		Dim clause As New StringBuilder
		clause.AppendFormat(" (Mandant={0})", man.Id)
		clause.AppendFormat(" AND (MachineID={0})", SqlStrings.ToSqlString(machineId))
		clause.AppendFormat(" AND (SessionID={0})", sessionId)
		clause.AppendFormat(" AND (MdeBelID={0})", mdeBelId)

		' Only the archive table holds several rows per document, one per change, so only there
		' does the change number narrow the key to one row. In the other modes aenderungsNummer is
		' ignored.
		If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
			clause.AppendFormat(" AND (AenderungsNr={0})", aenderungsNummer)
		End If

		Return clause
	End Function

	Public Shared Function GetClause(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                 ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
		' Takes all key parts from the document itself, so the result matches whatever row that
		' document was saved to in the given mode.
		Return GetClause(man, mdeBeleg.MachineID, mdeBeleg.SessionId, mdeBeleg.MdeBelID, saveMode,
		                 mdeBeleg.AenderungsNummer)
	End Function


	'********************************************************************************************

	Public Shared Function UpdateSollBelegFarbeCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                                   ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
		Dim clause As StringBuilder
		Dim qry As New StringBuilder

		' Only the two colour columns change. The key goes in as literals from GetClause, and the
		' colour values go in as the @FarbeID and @FarbeIDHex parameters added below.
		clause = GetClause(man, mdeBeleg, saveMode)
		qry.AppendFormat("UPDATE {0} SET FarbeID = @FarbeID, FarbeIDHex = @FarbeIDHex WHERE {1}", GetTableName(saveMode), clause.ToString)

		Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString, True)

		command.AppendInParameter("FarbeID", GetType(Integer), mdeBeleg.FarbeID)
		command.AppendInParameter("FarbeIDHex", GetType(String), mdeBeleg.FarbeIDHex)

		Return command
	End Function

	'********************************************************************************************

	Public Shared Function DeleteMdeBelegCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                             ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
		' Passing True makes the batch also remove positions, position references and position
		' properties before the header properties and the header row, so the returned command
		' wipes the whole document in one call.
		Dim qry As StringBuilder = DeleteMdeBelegQry(man, mdeBeleg, saveMode, True)
		Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString, True)

		Return command
	End Function

	'********************************************************************************************

	Public Shared Function DeleteMdeBelegkopfCommand(ByVal man As Mandant, ByVal machineId As String,
	                                                 ByVal sessionId As Integer, ByVal mdeBelId As Long,
	                                                 ByVal saveMode As MdeEnum.MDE_SAVE_MODE,
	                                                 ByVal aenderungsNummer As Integer) As IGenericCommand
		' Needs only the raw key, not a loaded document, and deletes just the header row.
		' Properties, positions and references of that document are left in place.
		Dim qry As StringBuilder = DeleteMdeBelegkopfQry(man, machineId, sessionId, mdeBelId, saveMode,
		                                                 aenderungsNummer)
		Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString, True)

		Return command
	End Function

	'********************************************************************************************

	Public Shared Function DeleteMdeBelegEigenschaftenCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                                          ByVal saveMode As MdeEnum.MDE_SAVE_MODE) _
		As IGenericCommand
		' Removes only the header properties, using the properties table's own clause builder. The
		' header row and the positions stay.
		Dim qry As StringBuilder = DeleteMdeBelegEigenschaftenQry(man, mdeBeleg, saveMode)
		Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString, True)

		Return command
	End Function

	'********************************************************************************************

	Public Shared Function DeleteMdePositionenCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                                  ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
		' Removes positions, their references and their properties, but keeps the header row and
		' the header properties.
		Dim qry As StringBuilder = DeleteMdeBelegPositionenQry(man, mdeBeleg, saveMode)
		Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString, True)

		Return command
	End Function

	'********************************************************************************************

	Private Shared Function DeleteMdeBelegQry(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                          ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal mitPositionen As Boolean) _
		As StringBuilder
		Dim qry As New StringBuilder
		' The batch deletes dependent rows before the rows they belong to: positions first (when
		' asked), then header properties, and the header last. Each statement starts with a space,
		' so the concatenated DELETEs stay separated.
		Dim clause As StringBuilder = GetClause(man, mdeBeleg, saveMode)

		'Belegpositionen löschen
		If mitPositionen = True Then
			' This replaces the empty builder created above, so the header deletes are appended
			' after the position deletes. With mitPositionen False, only the header properties and
			' the header are deleted.
			qry = DeleteMdeBelegPositionenQry(man, mdeBeleg, saveMode)
		End If

		'Eigenschaften kompletter Beleg löschen
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegEigenschaften.getTableName(saveMode),
		                 SqlMdeBelegEigenschaften.getClauseAll(man, mdeBeleg, saveMode).ToString)

		'Belegkopf löschen
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", GetTableName(saveMode), clause.ToString)

		Return qry
	End Function

	'********************************************************************************************

	Private Shared Function DeleteMdeBelegkopfQry(ByVal man As Mandant, ByVal machineId As String,
	                                              ByVal sessionId As Integer, ByVal mdeBelId As Long,
	                                              ByVal saveMode As MdeEnum.MDE_SAVE_MODE,
	                                              ByVal aenderungsNummer As Integer) As StringBuilder
		Dim qry As New StringBuilder
		' Built from the loose key parts, so in archive mode it hits exactly the row with the
		' given change number.
		Dim clause As StringBuilder = GetClause(man, machineId, sessionId, mdeBelId, saveMode, aenderungsNummer)

		'Belegkopf löschen
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", GetTableName(saveMode), clause.ToString)

		Return qry
	End Function

	'********************************************************************************************

	Private Shared Function DeleteMdeBelegEigenschaftenQry(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                                       ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
		Dim qry As New StringBuilder

		' The key for header properties comes from SqlMdeBelegEigenschaften.getClauseAll, not from
		' GetClause, so that table's key columns are decided there.
		Dim clause As StringBuilder = SqlMdeBelegEigenschaften.getClauseAll(man, mdeBeleg, saveMode)

		'Eigenschaften kompletter Beleg löschen
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegEigenschaften.getTableName(saveMode), clause.ToString())

		Return qry
	End Function

	'********************************************************************************************

	Private Shared Function DeleteMdeBelegPositionenQry(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                                    ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As StringBuilder
		Dim qry As New StringBuilder
		' The five reference tables are cleared with the header key, so every reference row of
		' every position of this document goes in one statement per table. This happens before the
		' positions themselves are deleted.
		Dim clause As StringBuilder = GetClause(man, mdeBeleg, saveMode)

		'Belegreferenzen löschen
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegPositionReferenzPalColli.getTableName(saveMode),
		                 clause.ToString)
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegPositionReferenzPal.getTableName(saveMode),
		                 clause.ToString)
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegPositionReferenzSn.getTableName(saveMode),
		                 clause.ToString)
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegPositionReferenzCh.getTableName(saveMode),
		                 clause.ToString)
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegPositionReferenz.getTableName(saveMode),
		                 clause.ToString)

		'Eigenschaften aller Belegpositionen löschen
		For Each bpo As MdeBelegPosition In mdeBeleg.MdePositionenAll
			' Position properties are keyed per position, so each position in MdePositionenAll
			' adds its own DELETE. An empty collection adds none, and only positions present in
			' that collection are reached by this step.
			qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegPositionEigenschaften.getTableName(saveMode),
			                 SqlMdeBelegPositionEigenschaften.getClauseAll(man, bpo, saveMode).ToString)
		Next

		'Belegpositionen löschen
		qry.AppendFormat(" DELETE FROM {0} WHERE {1}", SqlMdeBelegPosition.getTableName(saveMode), clause.ToString)

		' The returned builder may be extended by DeleteMdeBelegQry, which appends the header
		' deletes to it.
		Return qry
	End Function

	'********************************************************************************************

	Public Shared Function SaveCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                   ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
		Dim qry As New StringBuilder
		Dim clause As StringBuilder

		' The same key clause serves both the existence test and the UPDATE's WHERE, so both
		' branches address the same single row.
		clause = GetClause(man, mdeBeleg, saveMode)

		' A single batch checks for the row and then either inserts or updates it. The caller
		' therefore never has to know whether the document was saved before in this mode.
		qry.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", GetTableName(saveMode), clause.ToString)
		qry.Append(" BEGIN ")

		' Insert
		qry.AppendFormat(" INSERT INTO {0} ( ", GetTableName(saveMode))
		' The insert template holds "{0}" before each column name. Formatting it once with an
		' empty string gives the column list, and once with "@" gives the parameter list, e.g. "
		' {0}Mandant, {0}MachineID" becomes " Mandant, MachineID" and " @Mandant, @MachineID".
		' Both lists come from the same builder, so their order always matches.
		qry.Append(String.Format(MdeBelegInsertTemplate(mdeBeleg, saveMode), String.Empty))
		qry.Append(") VALUES (")
		qry.Append(String.Format(MdeBelegInsertTemplate(mdeBeleg, saveMode), "@"))
		qry.Append(")")
		qry.Append(" END ")
		qry.Append(" ELSE ")
		qry.Append(" BEGIN ")

		' UPDATE 
		qry.AppendFormat(" UPDATE {0} SET ", GetTableName(saveMode))
		' The update also rewrites the key columns, with the same values the WHERE matched, so the
		' row keeps its key.
		qry.Append(MdeBelegUpdateTemplate(mdeBeleg, saveMode))
		qry.AppendFormat(" WHERE {0}", clause.ToString)

		qry.Append(" END ")

		Dim command As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString, True)

		' One parameter set serves both branches. Every @name in the insert and update templates
		' must therefore be filled there under the same name and mode conditions.
		MdeBelegFillCommand(man, mdeBeleg, saveMode, command)

		Return command
	End Function

	'********************************************************************************************

	Private Shared Function MdeBelegInsertTemplate(ByVal mdeBeleg As MdeBeleg,
	                                               ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
		' Column order here fixes the order of both the column and the value list of the INSERT. A
		' new column must be added here, in MdeBelegUpdateTemplate and in MdeBelegFillCommand
		' together.
		Dim template As New StringBuilder

		template.Append(" {0}Mandant")
		template.Append(", {0}MachineID")
		template.Append(", {0}SessionID")
		template.Append(", {0}MdeBelID")
		template.Append(", {0}Belegjahr")
		template.Append(", {0}MdeBelegKennzeichen")
		template.Append(", {0}MdeBelegart")
		template.Append(", {0}BelegKennzeichen")
		template.Append(", {0}Belegart")
		template.Append(", {0}VorgangID")
		template.Append(", {0}LagerJobID")
		template.Append(", {0}Empfaenger")
		template.Append(", {0}EmpfaengerILN")
		template.Append(", {0}Belegdatum")
		template.Append(", {0}MdeErfasser")
		template.Append(", {0}Bearbeiter")
		template.Append(", {0}Kostenstelle")
		template.Append(", {0}Kostentraeger")
		template.Append(", {0}Status")
		template.Append(", {0}StatusBearbeiter")
		template.Append(", {0}StatusDatum")
		template.Append(", {0}Bestellnummer")
		template.Append(", {0}BelegnummerELBELOR")
		template.Append(", {0}ReferenzTyp")
		template.Append(", {0}Referenznummer")
		template.Append(", {0}ReferenzBelID")
		template.Append(", {0}ReferenzA0Empfaenger")
		template.Append(", {0}ReferenzA1AdressNr")
		template.Append(", {0}A1Anrede")
		template.Append(", {0}A1Name1")
		template.Append(", {0}A1Name2")
		template.Append(", {0}A1Zusatz")
		template.Append(", {0}A1Strasse")
		template.Append(", {0}A1PLZ")
		template.Append(", {0}A1Ort")
		template.Append(", {0}A1Land")
		template.Append(", {0}Versandart")
		template.Append(", {0}Lieferbedingung")
		template.Append(", {0}ReferenzMdeBelID")
		template.Append(", {0}ReferenzSessionID")
		template.Append(", {0}ReferenzMachineID")
		template.Append(", {0}BelIdELBELOR")
		template.Append(", {0}IstSollbeleg")
		template.Append(", {0}IstVerarbeitet")
		template.Append(", {0}IstBearbeitet")
		template.Append(", {0}Transporteinheit")
		template.Append(", {0}TransporteinheitSchliessen")
		template.Append(", {0}Liefertermin")
		template.Append(", {0}FaBelID")
		template.Append(", {0}Projektnummer")
		template.Append(", {0}ProjektMatchcode")
		template.Append(", {0}Endtermin")
		template.Append(", {0}FarbeID")
		template.Append(", {0}FarbeIDHex")
		template.Append(", {0}Memo")
		template.Append(", {0}MdeFehler")
		template.Append(", {0}MdeWarnungen")
		template.Append(", {0}InBearbeitung")
		template.Append(", {0}DefaultZiellagerplatzID")
		template.Append(", {0}LagerplatzID")

		template.Append(", {0}Matchcode")
		template.Append(", {0}ZielbelegDrucken")
		template.Append(", {0}ScanModus")
		template.Append(", {0}IstAutoFreigabe")
		template.Append(", {0}IstSammelbeleg")
		template.Append(", {0}AnzahlGesamtElemente")
		template.Append(", {0}Standort")

		' Mirrors the archive condition in GetClause and MdeBelegFillCommand. Without
		' AenderungsNr, archive rows could not be told apart by change.
		If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
			template.Append(", {0}AenderungsNr")
		End If

		' User-defined fields become extra columns named exactly as the field, so a matching
		' column must exist in the target table. Each also gets a parameter of the same name in
		' MdeBelegFillCommand.
		For Each udf In mdeBeleg.UserProperties
			template.Append(", {0}")
			template.Append(udf.Name)
		Next

		Return template.ToString
	End Function

	'********************************************************************************************

	Private Shared Function MdeBelegUpdateTemplate(ByVal mdeBeleg As MdeBeleg,
	                                               ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As String
		' Holds the same columns as the insert template, written as "column = @column". Any name
		' added here needs a parameter in MdeBelegFillCommand, or the batch fails for an
		' undeclared variable.
		Dim template As New StringBuilder

		template.Append(" Mandant = @Mandant")
		template.Append(", MachineID = @MachineID")
		template.Append(", SessionID = @SessionID")
		template.Append(", MdeBelID = @MdeBelID")
		template.Append(", Belegjahr = @Belegjahr")
		template.Append(", MdeBelegKennzeichen = @MdeBelegKennzeichen")
		template.Append(", MdeBelegart = @MdeBelegart")
		template.Append(", BelegKennzeichen = @BelegKennzeichen")
		template.Append(", Belegart = @Belegart")
		template.Append(", VorgangID = @VorgangID")
		template.Append(", LagerJobID = @LagerJobID")
		template.Append(", Empfaenger = @Empfaenger")
		template.Append(", EmpfaengerILN = @EmpfaengerILN")
		template.Append(", Belegdatum = @Belegdatum")
		template.Append(", MdeErfasser = @MdeErfasser")
		template.Append(", Bearbeiter = @Bearbeiter")
		template.Append(", Kostenstelle = @Kostenstelle")
		template.Append(", Kostentraeger = @Kostentraeger")
		template.Append(", Status = @Status")
		template.Append(", StatusBearbeiter = @StatusBearbeiter")
		template.Append(", StatusDatum = @StatusDatum")
		template.Append(", Bestellnummer = @Bestellnummer")
		template.Append(", BelegnummerELBELOR = @BelegnummerELBELOR")
		template.Append(", ReferenzTyp = @ReferenzTyp")
		template.Append(", Referenznummer = @Referenznummer")
		template.Append(", ReferenzBelID = @ReferenzBelID")
		template.Append(", ReferenzA0Empfaenger = @ReferenzA0Empfaenger")
		template.Append(", ReferenzA1AdressNr = @ReferenzA1AdressNr")
		template.Append(", A1Anrede = @A1Anrede")
		template.Append(", A1Name1 = @A1Name1")
		template.Append(", A1Name2 = @A1Name2")
		template.Append(", A1Zusatz = @A1Zusatz")
		template.Append(", A1Strasse = @A1Strasse")
		template.Append(", A1PLZ = @A1PLZ")
		template.Append(", A1Ort = @A1Ort")
		template.Append(", A1Land = @A1Land")
		template.Append(", Versandart = @Versandart")
		template.Append(", Lieferbedingung = @Lieferbedingung")
		template.Append(", ReferenzMdeBelID = @ReferenzMdeBelID")
		template.Append(", ReferenzSessionID = @ReferenzSessionID")
		template.Append(", ReferenzMachineID = @ReferenzMachineID")
		template.Append(", BelIdELBELOR = @BelIdELBELOR")
		template.Append(", IstSollbeleg = @IstSollbeleg")
		template.Append(", IstVerarbeitet = @IstVerarbeitet")
		template.Append(", IstBearbeitet = @IstBearbeitet")
		template.Append(", Transporteinheit = @Transporteinheit")
		template.Append(", TransporteinheitSchliessen = @TransporteinheitSchliessen")
		template.Append(", Liefertermin = @Liefertermin")
		template.Append(", FaBelID = @FaBelID")
		template.Append(", Projektnummer = @Projektnummer")
		template.Append(", ProjektMatchcode = @ProjektMatchcode")
		template.Append(", Endtermin = @Endtermin")
		template.Append(", FarbeID = @FarbeID")
		template.Append(", FarbeIDHex = @FarbeIDHex")
		template.Append(", Memo = @Memo")
		template.Append(", MdeFehler = @MdeFehler")
		template.Append(", MdeWarnungen = @MdeWarnungen")
		template.Append(", InBearbeitung = @InBearbeitung")
		template.Append(", DefaultZiellagerplatzID = @DefaultZiellagerplatzID")
		template.Append(", LagerplatzID = @LagerplatzID")

		template.Append(", Matchcode = @Matchcode")
		template.Append(", ZielbelegDrucken = @ZielbelegDrucken")
		template.Append(", ScanModus = @ScanModus")
		template.Append(", AnzahlGesamtElemente = @AnzahlGesamtElemente")
		template.Append(", IstAutoFreigabe = @IstAutoFreigabe")
		template.Append(", IstSammelbeleg = @IstSammelbeleg")
		template.Append(", Standort = @Standort")

		' Must follow the same mode test as the insert template and the parameter fill, so that
		' all three agree on whether AenderungsNr is present.
		If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
			template.Append(", AenderungsNr = @AenderungsNr")
		End If

		' Example: a field named Farbe2 adds ", Farbe2 = @Farbe2".
		For Each udf In mdeBeleg.UserProperties
			template.AppendFormat(", {0} = @{0}", udf.Name)
		Next

		Return template.ToString
	End Function

	'********************************************************************************************

	Private Shared Sub MdeBelegFillCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                       ByVal saveMode As MdeEnum.MDE_SAVE_MODE,
	                                       ByVal command As IGenericCommand)
		' Fills every parameter the two save templates name. SQL Server matches parameter names
		' without regard to case, so names such as SessionId here meet @SessionID in the text.
		command.AppendInParameter("Mandant", GetType(Int16), man.Id)
		command.AppendInParameter("MachineID", GetType(String), mdeBeleg.MachineID)
		command.AppendInParameter("SessionId", GetType(Integer), mdeBeleg.SessionId)
		command.AppendInParameter("MdeBelID", GetType(Int64), mdeBeleg.MdeBelID)
		command.AppendInParameter("Belegjahr", GetType(Short), mdeBeleg.Belegjahr)
		command.AppendInParameter("MdeBelegKennzeichen", GetType(String), mdeBeleg.MdeBelegKennzeichen)
		command.AppendInParameter("MdeBelegart", GetType(String), mdeBeleg.MdeBelegArt)
		command.AppendInParameter("BelegKennzeichen", GetType(String), mdeBeleg.BelegKennzeichen)
		command.AppendInParameter("Belegart", GetType(String), mdeBeleg.Belegart)
		command.AppendInParameter("VorgangID", GetType(Integer), mdeBeleg.VorgangID)
		command.AppendInParameter("LagerjobID", GetType(Integer), mdeBeleg.LagerJobID)
		command.AppendInParameter("Empfaenger", GetType(String), mdeBeleg.Empfaenger)
		command.AppendInParameter("EmpfaengerILN", GetType(String), mdeBeleg.EmpfaengerILN)

		' Dates that DateTimeHelper.IsValidDateTime rejects are stored as NULL rather than as the
		' raw value. The same rule is applied to Statusdatum, Liefertermin and Endtermin.
		If DateTimeHelper.IsValidDateTime(mdeBeleg.Belegdatum) Then
			command.AppendInParameter("Belegdatum", GetType(Date), mdeBeleg.Belegdatum)
		Else
			command.AppendInParameter("Belegdatum", GetType(Date), DBNull.Value)
		End If

		command.AppendInParameter("MdeErfasser", GetType(String), mdeBeleg.MdeErfasser)
		command.AppendInParameter("Bearbeiter", GetType(String), mdeBeleg.Bearbeiter)
		command.AppendInParameter("Kostenstelle", GetType(String), mdeBeleg.Kostenstelle)
		command.AppendInParameter("Kostentraeger", GetType(String), mdeBeleg.Kostentraeger)
		' The status is stored as a smallint, so lStatus is narrowed with CShort. A value beyond
		' the Short range raises an overflow before any SQL runs.
		command.AppendInParameter("Status", GetType(Short), CShort(mdeBeleg.lStatus))
		command.AppendInParameter("StatusBearbeiter", GetType(String), mdeBeleg.Statusbearbeiter)

		If DateTimeHelper.IsValidDateTime(mdeBeleg.Statusdatum) Then
			command.AppendInParameter("Statusdatum", GetType(Date), mdeBeleg.Statusdatum)
		Else
			command.AppendInParameter("Statusdatum", GetType(Date), DBNull.Value)
		End If

		command.AppendInParameter("Bestellnummer", GetType(String), mdeBeleg.Bestellnummer)
		command.AppendInParameter("BelegnummerELBELOR", GetType(String), mdeBeleg.BelegnummerELBELOR)
		command.AppendInParameter("ReferenzTyp", GetType(String), mdeBeleg.ReferenzTyp)
		command.AppendInParameter("Referenznummer", GetType(String), mdeBeleg.Referenznummer)
		command.AppendInParameter("ReferenzBelID", GetType(Integer), mdeBeleg.ReferenzBelId)
		command.AppendInParameter("ReferenzA0Empfaenger", GetType(String), mdeBeleg.ReferenzA0Empfaenger)
		command.AppendInParameter("ReferenzA1AdressNr", GetType(Integer), mdeBeleg.ReferenzA1AdressNr)
		command.AppendInParameter("A1Anrede", GetType(String), mdeBeleg.A1Anrede)
		command.AppendInParameter("A1Name1", GetType(String), mdeBeleg.A1Name1)
		command.AppendInParameter("A1Name2", GetType(String), mdeBeleg.A1Name2)
		command.AppendInParameter("A1Zusatz", GetType(String), mdeBeleg.A1Zusatz)
		command.AppendInParameter("A1Strasse", GetType(String), mdeBeleg.A1Strasse)
		command.AppendInParameter("A1PLZ", GetType(String), mdeBeleg.A1PLZ)
		command.AppendInParameter("A1Ort", GetType(String), mdeBeleg.A1Ort)
		command.AppendInParameter("A1Land", GetType(String), mdeBeleg.A1Land)
		command.AppendInParameter("Versandart", GetType(String), mdeBeleg.Versandart)
		command.AppendInParameter("Lieferbedingung", GetType(String), mdeBeleg.Lieferbedingung)
		command.AppendInParameter("BelIdELBELOR", GetType(Integer), mdeBeleg.BelIdELBELOR)
		' These flags are stored as Short. If the properties are Boolean, VB's CShort turns True
		' into -1 and False into 0, and -1 is the value that the Sollbeleg queries in this class
		' test IstSollbeleg against.
		command.AppendInParameter("IstSollBeleg", GetType(Short), CShort(mdeBeleg.IstSollBeleg))
		command.AppendInParameter("IstVerarbeitet", GetType(Short), CShort(mdeBeleg.IstVerarbeitet))
		command.AppendInParameter("IstBearbeitet", GetType(Short), CShort(mdeBeleg.IstBearbeitet))
		command.AppendInParameter("Transporteinheit", GetType(String), mdeBeleg.TransportEinheit)
		command.AppendInParameter("TransporteinheitSchliessen", GetType(Short),
		                          CShort(mdeBeleg.TransporteinheitSchliessen))

		If DateTimeHelper.IsValidDateTime(mdeBeleg.Liefertermin) Then
			command.AppendInParameter("Liefertermin", GetType(Date), mdeBeleg.Liefertermin)
		Else
			command.AppendInParameter("Liefertermin", GetType(Date), DBNull.Value)
		End If

		command.AppendInParameter("FaBelID", GetType(Integer), mdeBeleg.FaBelID)
		command.AppendInParameter("Projektnummer", GetType(String), mdeBeleg.Projektnummer)
		command.AppendInParameter("ProjektMatchcode", GetType(String), mdeBeleg.ProjektMatchcode)

		If DateTimeHelper.IsValidDateTime(mdeBeleg.Endtermin) Then
			command.AppendInParameter("Endtermin", GetType(Date), mdeBeleg.Endtermin)
		Else
			command.AppendInParameter("Endtermin", GetType(Date), DBNull.Value)
		End If

		command.AppendInParameter("FarbeID", GetType(Integer), mdeBeleg.FarbeID)
		command.AppendInParameter("FarbeIDHex", GetType(String), mdeBeleg.FarbeIDHex)
		command.AppendInParameter("Memo", GetType(String), mdeBeleg.Memo)
		' Errors and warnings are stored as one text each, obtained by passing CRLF to Fehler and
		' Warnungen.
		command.AppendInParameter("MdeFehler", GetType(String), mdeBeleg.Fehler(vbCrLf))
		command.AppendInParameter("MdeWarnungen", GetType(String), mdeBeleg.Warnungen(vbCrLf))
		command.AppendInParameter("InBearbeitung", GetType(String), mdeBeleg.InBearbeitung)
		command.AppendInParameter("DefaultZiellagerplatzID", GetType(Integer), mdeBeleg.DefaultZiellagerplatzID)
		command.AppendInParameter("LagerplatzID", GetType(Integer), mdeBeleg.LagerplatzID)

		command.AppendInParameter("Matchcode", GetType(String), mdeBeleg.Matchcode)
		command.AppendInParameter("ZielbelegDrucken", GetType(Short), mdeBeleg.ZielbelegDrucken)
		command.AppendInParameter("ScanModus", GetType(Short), CShort(mdeBeleg.ScanModus))

		' Added only in archive mode, which keeps it in step with the templates that then contain
		' @AenderungsNr.
		If saveMode = MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_ARCHIVE Then
			command.AppendInParameter("AenderungsNr", GetType(Integer), mdeBeleg.AenderungsNummer)
		End If

		command.AppendInParameter("IstAutoFreigabe", GetType(Int16), CShort(mdeBeleg.AutoFreigabe))
		command.AppendInParameter("IstSammelbeleg", GetType(Short), CShort(mdeBeleg.IstSammelbeleg))

		command.AppendInParameter("ReferenzMachineID", GetType(String), mdeBeleg.ReferenzMachineID)
		command.AppendInParameter("ReferenzSessionId", GetType(Integer), mdeBeleg.ReferenzSessionId)
		command.AppendInParameter("ReferenzMdeBelID", GetType(Int64), mdeBeleg.ReferenzMdeBelID)
		command.AppendInParameter("AnzahlGesamtElemente", GetType(Integer), mdeBeleg.AnzahlGesamtElemente)

		command.AppendInParameter("Standort", GetType(String), mdeBeleg.Standort)
		command.AppendInParameter("RowGuid", GetType(String), mdeBeleg.RowGuid)

		' User-defined field values are typed by the field's Typ. A DBNull or Nothing value
		' becomes a NULL parameter, and any other value is converted with ConversionHelper to the
		' column's type.
		For Each udf In mdeBeleg.UserProperties
			Select Case udf.Typ
				Case UserDefinedFieldType.Selection, UserDefinedFieldType.NumberSelection
					' Selection fields of both kinds are stored as Short. A value outside the
					' Short range fails in ConversionHelper.ToInt16 while the command is built.
					If udf.Value Is DBNull.Value Or udf.Value Is Nothing Then
						command.AppendInParameter(udf.Name, GetType(Short), DBNull.Value)
					Else
						command.AppendInParameter(udf.Name, GetType(Short), ConversionHelper.ToInt16(udf.Value))
					End If

				Case UserDefinedFieldType.IntegerNumber
					If udf.Value Is DBNull.Value Or udf.Value Is Nothing Then
						command.AppendInParameter(udf.Name, GetType(Short), DBNull.Value)
					Else
						command.AppendInParameter(udf.Name, GetType(Integer), ConversionHelper.ToInt32(udf.Value))
					End If

				Case UserDefinedFieldType.DecimalNumber
					If udf.Value Is DBNull.Value Or udf.Value Is Nothing Then
						command.AppendInParameter(udf.Name, GetType(Decimal), DBNull.Value)
					Else
						command.AppendInParameter(udf.Name, GetType(Decimal), ConversionHelper.ToDecimal(udf.Value))
					End If

				Case UserDefinedFieldType.Date
					' Date fields test the value with DateTimeHelper.IsValidDate instead of
					' checking for null, so any value that test rejects is stored as NULL.
					If (DateTimeHelper.IsValidDate(udf.Value) = False) Then
						command.AppendInParameter(udf.Name, GetType(Date), DBNull.Value)
					Else
						command.AppendInParameter(udf.Name, GetType(Date), ConversionHelper.ToDateTime(udf.Value))
					End If

				Case UserDefinedFieldType.String
					If udf.Value Is DBNull.Value Or udf.Value Is Nothing Then
						command.AppendInParameter(udf.Name, GetType(String), DBNull.Value)
					Else
						command.AppendInParameter(udf.Name, GetType(String), ConversionHelper.ToString(udf.Value))
					End If
			End Select
		Next
	End Sub

	'********************************************************************************************

	Public Shared Function MdeBelegSelect(ByVal man As Mandant, ByVal machineId As String,
	                                      ByVal sessionId As Integer, ByVal mdeBelId As Long,
	                                      ByVal saveMode As MdeEnum.MDE_SAVE_MODE,
	                                      ByVal aenderungsNummer As Integer) As String
		Dim qry As New StringBuilder
		' Returns plain text, not a command, with the key as literals. In archive mode it selects
		' the one change row given by aenderungsNummer.
		Dim clause As StringBuilder = GetClause(man, machineId, sessionId, mdeBelId, saveMode, aenderungsNummer)

		' READUNCOMMITTED reads without waiting for locks, so the row may reflect a save still in
		' progress in another transaction.
		qry.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED) WHERE {1}", GetTableName(saveMode),
		                 clause.ToString)

		Return qry.ToString
	End Function

	'********************************************************************************************

	Public Shared Function MdeBelegeSelectCommand(ByVal man As Mandant, ByVal clause As String,
	                                              ByVal orderBy As String,
	                                              ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
		' Both clause and orderBy are inserted verbatim. A null or empty value drops its part,
		' e.g. clause "" and orderBy "MdeBelID" in standard mode give "SELECT abaMdeBelege.* FROM
		' abaMdeBelege WITH (READUNCOMMITTED) ORDER BY MdeBelID".
		Dim tableName As String = GetTableName(saveMode)
		Dim qry As New StringBuilder

		qry.AppendFormat("SELECT {0}.* FROM {0} WITH (READUNCOMMITTED)", tableName)

		If String.IsNullOrEmpty(clause) = False Then
			qry.AppendFormat(" WHERE {0}", clause)
		End If

		If String.IsNullOrEmpty(orderBy) = False Then
			qry.AppendFormat(" ORDER BY {0}", orderBy)
		End If

		Dim selectCmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString)

		Return selectCmd
	End Function

	'********************************************************************************************

	Public Shared Function MdeSollbelegKeySelectCommand(ByVal man As Mandant, ByVal mdeBeleg As MdeBeleg,
	                                                    ByVal saveMode As MdeEnum.MDE_SAVE_MODE) As IGenericCommand
		' Looks up the target document that the given document points to. The key uses parameters,
		' unlike GetClause, and IstSollbeleg = -1 restricts the match to target documents.
		Dim clause As New StringBuilder

		clause.Append("(Mandant = @Mandant)")
		clause.Append(" AND (MachineID = @MachineID)")
		clause.Append(" AND (SessionID = @SessionID)")
		clause.Append(" AND (MdeBelID = @MdeBelID)")
		clause.Append(" AND (IstSollbeleg = -1)")

		Dim qry As New StringBuilder
		' Only the four key columns are read. An empty result means the referenced document is
		' absent from this table or is not flagged as a target document.
		qry.AppendFormat("SELECT Mandant, MachineID, SessionID, MdeBelID FROM {0} WITH (ReadUncommitted) WHERE {1}",
		                 GetTableName(saveMode), clause.ToString)

		Dim selectCmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(qry.ToString, True)

		selectCmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
		' The parameters come from the given document's Referenz* properties, not from its own
		' key.
		selectCmd.AppendInParameter("MachineID", GetType(String), mdeBeleg.ReferenzMachineID)
		selectCmd.AppendInParameter("SessionID", GetType(Integer), mdeBeleg.ReferenzSessionId)
		selectCmd.AppendInParameter("MdeBelID", GetType(Int64), mdeBeleg.ReferenzMdeBelID)

		Return selectCmd
	End Function

	'********************************************************************************************

	Public Shared Function MdeSollbelegeClause(ByVal man As Mandant, ByVal referenzBelId As Integer,
	                                           ByVal referenzTyp As String, ByVal sammelbeleg As Boolean,
	                                           ByVal statusAll As Boolean, ByVal mdeBeleg As MdeBeleg,
	                                           ByVal mdeBelegArt As String, ByVal filterClause As String) As String
		' Builds a WHERE text over abaMdeBelege for target documents that match a reference. The
		' table name is fixed in the text and does not follow any save mode.
		Try
			Dim clause As New StringBuilder
			' Every branch below qualifies its columns with abaMdeBelege, because the EXISTS
			' subqueries refer back to the outer header row.
			clause.Append("(abaMdeBelege.Mandant = @Mandant)")
			clause.AppendFormat("  AND ({0}.IstSollbeleg = -1)", "abaMdeBelege")

			' Unless all states are wanted, only open target documents qualify: none marked as in
			' editing (NULL or empty), none edited and none processed.
			If (statusAll = False) Then
				clause.AppendFormat("  AND (({0}.InBearbeitung IS NULL) OR ({0}.InBearbeitung = ''))", "abaMdeBelege")
				clause.AppendFormat("  AND ({0}.IstBearbeitet = 0)", "abaMdeBelege")
				clause.AppendFormat("  AND ({0}.IstVerarbeitet = 0)", "abaMdeBelege")
			End If

			' The document type is compared as a quoted literal against MdeBelegkennzeichen, not
			' as a parameter.
			If (String.IsNullOrEmpty(mdeBelegArt) = False) Then
				clause.AppendFormat(" AND ({0}.MdeBelegkennzeichen = {1})", "abaMdeBelege", SqlStrings.ToSqlString(mdeBelegArt))
			End If

			' Len returns 0 for Nothing, so a null filter adds nothing. Any other filter text is
			' wrapped in parentheses and ANDed as is.
			If (Len(filterClause) > 0) Then
				clause.AppendFormat(" AND ({0})", filterClause)
			End If

			Dim referenzQry As New StringBuilder
			Dim referenzPrimRefQry As New StringBuilder
			Dim referenzPosRefQry As New StringBuilder

			' With no reference type, only target documents without a type (NULL or empty) and
			' with exactly this reference id match.
			If (String.IsNullOrEmpty(referenzTyp)) Then
				referenzQry.Append("(ISNULL(abaMdeBelege.ReferenzTyp, '') = '') AND (abaMdeBelege.ReferenzBelID = @ReferenzBelID)")
			Else
				Select Case referenzTyp
					' For type FA, the reference id may be any FA document in the same structure
					' as the given one, from its id upwards.
					Case "FA"
						' Sollbelege auf Belege entsprechend des Fertigungsauftragsjahres
						referenzQry.Append("((abaMdeBelege.ReferenzTyp = @ReferenzTyp) ")
						referenzQry.Append(" AND (abaMdeBelege.ReferenzBelID IN ")
						referenzQry.Append(" (")

						' In collective mode, -1 is added to the accepted ids, so target documents
						' stored with ReferenzBelID -1 also match.
						If (sammelbeleg) Then
							referenzQry.Append(" SELECT -1 AS BelID")
							referenzQry.Append(" UNION ")
						End If

						referenzQry.Append(" SELECT fb.BelID")
						referenzQry.Append(vbTab & "FROM ELBELORPpsFaBelege fb  WITH(ReadUncommitted)")
						referenzQry.Append(vbTab & "WHERE fb.Mandant = @Mandant")
						' Example: if document 100 has StrukturID 7 and documents 99, 100, 101 and
						' 102 share it, the set is 100, 101 and 102, plus -1 in collective mode.
						' If document 100 is not found, the subquery yields NULL and the set is
						' empty, apart from the -1.
						referenzQry.Append(vbTab & "AND fb.StrukturID = (SELECT fbSub.StrukturID FROM ELBELORPpsFaBelege fbSub  WITH(ReadUncommitted) WHERE fbSub.Mandant = @Mandant AND fbSub.BelID = @ReferenzBelID)")
						referenzQry.Append(vbTab & "AND fb.BelID >= @ReferenzBelID")
						referenzQry.Append(" )")
						referenzQry.Append("))")

					Case Else
						' Sammelbeleg auf Positionsebene suchen.
						If (sammelbeleg = True) Then
							' Any other type needs the same type and the same reference id. In
							' collective mode a header stored with ReferenzBelID -1 also matches,
							' and the position check added below then narrows the match.
							referenzQry.Append("((abaMdeBelege.ReferenzTyp = @ReferenzTyp) AND ((abaMdeBelege.ReferenzBelID = @ReferenzBelID) OR (abaMdeBelege.ReferenzBelID = -1)))")
						Else
							referenzQry.Append("((abaMdeBelege.ReferenzTyp = @ReferenzTyp) AND (abaMdeBelege.ReferenzBelID = @ReferenzBelID))")
						End If
				End Select
			End If

			' Without a scanner document, the check asks for at least one position reference row
			' of the target document that points at the given reference. This subquery is used
			' only in collective mode.
			If mdeBeleg Is Nothing Then
				referenzPrimRefQry.Append(" EXISTS(")
				referenzPrimRefQry.Append(" SELECT 1 FROM abaMdeBelegePositionenReferenz")
				referenzPrimRefQry.Append(" WHERE (abaMdeBelegePositionenReferenz.Mandant = abaMdeBelege.Mandant) AND (abaMdeBelegePositionenReferenz.MachineID = abaMdeBelege.MachineID)")
				referenzPrimRefQry.Append(" AND (abaMdeBelegePositionenReferenz.SessionID = abaMdeBelege.SessionID) AND (abaMdeBelegePositionenReferenz.MdeBelID = abaMdeBelege.MdeBelID)")

				' With a type, a NULL type in the reference row counts as empty before it is
				' compared with @ReferenzTyp.
				If String.IsNullOrEmpty(referenzTyp) Then
					referenzPrimRefQry.Append(" AND (abaMdeBelegePositionenReferenz.ReferenzBelID = @ReferenzBelID)")
				Else
					referenzPrimRefQry.Append(" AND ((ISNULL(abaMdeBelegePositionenReferenz.ReferenzTyp, '') = @ReferenzTyp) AND (abaMdeBelegePositionenReferenz.ReferenzBelID = @ReferenzBelID))")
				End If

				referenzPrimRefQry.Append(" )")
			Else
				' With a scanner document, a target document qualifies only if one of its
				' positions is named as SollbelegBelPosId by a position of the given document.
				referenzPosRefQry.Append(" EXISTS(")
				referenzPosRefQry.Append(" SELECT 1 FROM abaMdeBelegePositionen")
				referenzPosRefQry.Append(" WHERE (abaMdeBelegePositionen.Mandant = abaMdeBelege.Mandant) AND (abaMdeBelegePositionen.MachineID = abaMdeBelege.MachineID)")
				referenzPosRefQry.Append(" AND (abaMdeBelegePositionen.SessionID = abaMdeBelege.SessionID) AND (abaMdeBelegePositionen.MdeBelID = abaMdeBelege.MdeBelID)")
				referenzPosRefQry.Append(" AND (abaMdeBelegePositionen.MdeBelPosID IN (")
				referenzPosRefQry.Append("  SELECT mbp.SollbelegBelPosId FROM abaMdeBelegePositionen mbp")
				' The inner match uses Mandant, MachineID, SessionID and MdeBelID of the given document.
				referenzPosRefQry.Append("  WHERE mbp.Mandant = @Mandant")
				referenzPosRefQry.Append("  AND mbp.MachineID = @MachineID")
				referenzPosRefQry.Append("  AND mbp.SessionID = @SessionID")
				referenzPosRefQry.Append("  AND mbp.MdeBelID = @MdeBelID")
				referenzPosRefQry.Append("  ))")
				referenzPosRefQry.Append(" )")
			End If

			Dim sqlClause As New StringBuilder
			sqlClause.Append(clause.ToString)

			' Target documents stored with ReferenzBelID -1 carry no reference of their own on the
			' header, so in collective mode the position reference check keeps only those really
			' tied to this reference.
			If mdeBeleg Is Nothing Then
				If (sammelbeleg) Then
					sqlClause.AppendFormat(" AND (({0}) AND ({1}))", referenzQry.ToString, referenzPrimRefQry.ToString)
				Else
					sqlClause.AppendFormat(" AND ({0})", referenzQry.ToString)
				End If
			Else
				' When a scanner document is given, both the header reference test and the
				' position link test must hold, whatever the collective flag.
				sqlClause.AppendFormat(" AND ({0})", referenzQry.ToString)
				sqlClause.AppendFormat(" AND ({0})", referenzPosRefQry.ToString)
			End If

			' The command is built from the clause alone, not from a full statement, because only
			' its resulting SQL text is used.
			Dim selectCmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlClause.ToString, True)
			' Every @name in the text must have a parameter here. MachineID, SessionID and MdeBelID are
			' only needed, and only added, when a scanner document is given.
			selectCmd.AppendInParameter("Mandant", GetType(Short), man.Id)
			selectCmd.AppendInParameter("ReferenzTyp", GetType(String), referenzTyp)
			selectCmd.AppendInParameter("ReferenzBelID", GetType(Integer), referenzBelId)

			If mdeBeleg IsNot Nothing Then
				selectCmd.AppendInParameter("MachineID", GetType(String), mdeBeleg.MachineID)
				selectCmd.AppendInParameter("SessionID", GetType(Integer), mdeBeleg.SessionId)
				selectCmd.AppendInParameter("MdeBelID", GetType(Integer), mdeBeleg.MdeBelID)
			End If

			' Returns the command's DynamicSql, the text taken from the clause and its parameters,
			' for the caller to use in its own query.
			Return selectCmd.DynamicSql
		Catch ex As Exception
			Throw
		End Try
	End Function

	'********************************************************************************************

End Class
