' Processes a collected MDE document in online-picking mode. It checks how the document type is
' configured, then runs the pallet manager's before and after steps inside one database
' transaction. After that it creates new target MDE documents under the target type read in
' Initialize. Initialize must run before Execute, because getNewMdeBeleg initializes every target
' with that type. The targets collect in _mdeBelege, lose their positions whose quantity is not
' above zero, and are saved one by one; the transaction commits only when all saves succeed and no
' errors were recorded. The Finally block always writes a protocol entry and then updates the
' source status, unless an open target already existed.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.MDE
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools


''' <summary>
''' Works on the current source document MdeBeleg, the Errors collection and the connection of
''' Man.MainDevice, all reached through the base class.
''' </summary>
Public Class SammelbelegOnlineKomm
	Inherits MdeBuildBaseCore

#Region "Properties"

	''' <summary>
	''' Narrows the base pallet manager to the imported PalettenManager type; CType lets Nothing
	''' through, which Execute checks before use, and throws for an object of another type.
	''' </summary>
	Public ReadOnly Property PalettenManager As PalettenManager
		Get

			Return CType(MyBase.PalettenManager, PalettenManager)
		End Get
	End Property

	''' <summary>
	''' Target document type key taken from the MdeBelegart parameter of the source type's Command
	''' expression, with all spaces removed.
	''' </summary>
	Private _zielMdeBelegKennzeichen As String
	''' <summary>
	''' Written into the protocol as the OK booking count; Execute forces it to 0 whenever the run
	''' ends with errors.
	''' </summary>
	Private _anzahlbuchungenOK As Int32
	''' <summary>
	''' Written into the protocol as the faulty booking count.
	''' </summary>
	Private _anzahlBuchungenFehlerhaft As Int32
	''' <summary>
	''' Target documents in creation order; Execute saves them in this order and stops at the first
	''' failed save.
	''' </summary>
	Private _mdeBelege As New List(Of MdeBeleg)

#End Region

#Region "Initialize"
	''' <summary>
	''' Set when an open target for the same reference and type already exists; then no targets are
	''' created and UpdateMdeBelegStatus leaves all statuses as they are.
	''' </summary>
	Private _skipBeleg As Boolean = False

	''' <summary>
	''' Base Initialize runs first, then the Command column of abaMdeBelegarten is looked up for the
	''' source type key, quoted through SqlStrings.ToSqlString. The base result is returned
	''' unchanged, so the lookup also runs after a failed base initialization. Example: a parameter
	''' value " A B " gives the key "AB".
	''' </summary>
	Public Overrides Function Initialize(man As Mandant, belegjahr As Int16, mdeBeleg As MdeBeleg, errors As ApplicationStateInfo, autoVerarbeiten As Boolean) As Boolean

		Dim result As Boolean = MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

		Dim mdeBelegartExpression = ConversionHelper.ToString(
			CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten",
																				   String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))

		_zielMdeBelegKennzeichen = ConversionHelper.ToString(Expression.GetParameter(mdeBelegartExpression, "MdeBelegart")).Replace(" ", "")

		Return result
	End Function
#End Region

#Region "Execute"

	Public Overrides Sub Execute()
		' Final outcome handed to UpdateMdeBelegStatus; any exception that reaches the Catch sets
		' it to True.
		Dim hasErrors As Boolean = False
		' Placeholder written to the delivery address field of the protocol entry; nothing in this
		' class changes it.
		Dim kdlieferadresse As String = "<n.v.>"
		' Lets the Catch roll back only an open transaction; it is cleared after every commit or
		' rollback.
		Dim transactionStarted As Boolean = False

		Try

			' Both configuration checks run before the transaction starts, so a misconfigured type
			' fails through the Catch without any rollback, and the Finally still writes protocol
			' and status.
			If MdeBelegarten.MdeBelegartOnlineKommissionierungModus(Man, MdeBeleg.MdeBelegKennzeichen) = OnlineKommissionierungModus.KeineOnlineKommissionierung Then
				Throw New OfficeLineException(25020,
											  "MDE-Belegart muss mit Modus 'OnlineKommissionierung' konfiguriert sein.")
			End If

			If MdeBelegarten.MdeBelegartIstSammelbeleg(Man, MdeBeleg.MdeBelegKennzeichen) = False Then
				Throw New OfficeLineException(25020,
											  "MDE-Belegart muss als 'IstSammelbeleg' konfiguriert sein.")
			End If

			' The meter is sized by the source position count, although only a few updates follow.
			OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", MdeBeleg.MdePositionen.Count))
			MdeBelegVorbereiten()

			OnMeterUpdate(New TaskMeterUpdateEventArgs)


			' Transaktion starten!
			CType(Man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
			transactionStarted = True

			' Pallet steps run only when a manager exists. A failing step is turned into an
			' exception carrying the manager's error summary, so the Catch rolls everything back
			' and logs that text.
			If PalettenManager IsNot Nothing Then
				If Not PalettenManager.ExecuteBeforeOL() Then
					Throw New OfficeLineException(25020, PalettenManager.Errors.GetDescriptionSummary)
				Else
					OnMeterUpdate(New TaskMeterUpdateEventArgs())
				End If
				If Not PalettenManager.ExecuteAfterOL() Then
					Throw New OfficeLineException(25020, PalettenManager.Errors.GetDescriptionSummary)
				Else
					OnMeterUpdate(New TaskMeterUpdateEventArgs())
				End If
				' Runs only after both pallet steps have succeeded.
				PrintPalettenPrepare()
			End If

			' Errors are copied to the source document here and again in Finally, so the source
			' also holds them when the early Return below is taken.
			If Errors.Count > 0 Then Errors.CopyTo(CType(MdeBeleg.Errors, ApplicationStateInfo))

			OnMeterUpdate(New TaskMeterUpdateEventArgs)

			' Processing continues when there are no errors and, with auto-processing on, no
			' warnings. Otherwise it stops here.
			hasErrors = Not ((Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0)
			' Example: with AutoVerarbeiten True and one warning but no errors, hasErrors is True
			' and the run rolls back; with AutoVerarbeiten False the same warning does not stop
			' it. The Return still runs the Finally block.
			If hasErrors Then
				CType(Man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
				transactionStarted = False
				Return
			End If

			' Neue MDE Belege für einen Zielbeleg inizialisieren und Position hinzufügen
			initNewMdeBelege()

			' All saves share the open transaction, so a later failure also undoes the documents
			' saved before it.
			For Each mdeBel In _mdeBelege
				' Leere Positionen entfernen.
				remvoveEmptyPos(mdeBel)

				hasErrors = Not mdeBel.Save(MdeEnum.MDE_SAVE_MODE.Header_and_Positions, False)

				If hasErrors Then Exit For

			Next

			' Errors recorded elsewhere force a rollback even when every save returned success.
			If Not hasErrors Then hasErrors = Errors.NumberOfErrors > 0
			' Keeps the protocol from reporting OK bookings for a run that is rolled back.
			If hasErrors AndAlso _anzahlbuchungenOK > 0 Then _anzahlbuchungenOK = 0

			If Not hasErrors Then
				CType(Man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
			Else
				' wenn Fehler, dann zurückrollen
				CType(Man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
			End If
			transactionStarted = False

		Catch ex As Exception
			' A failure before BeginTransaction or after commit or rollback leaves the flag False,
			' so no second rollback is tried.
			If transactionStarted Then
				' bei Fehler wird auf jeden Fall zurückgerollt
				CType(Man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
			End If
			hasErrors = True

			' The exception text is stored under code 25020, so it appears in the summary written
			' to the protocol.
			Errors.AppendError(25020, ex.Message)

		Finally
			' Runs after a normal end, the early Return and an exception alike; if any step here
			' throws, the steps after it are skipped.
			If Errors.Count > 0 Then Errors.CopyTo(CType(MdeBeleg.Errors, ApplicationStateInfo))
			MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, _anzahlbuchungenOK, _anzahlBuchungenFehlerhaft, 0,
								 MdeBeleg.Belegdatum, 0, kdlieferadresse, Errors.GetDescriptionSummary)
			MdeProtokoll.Save()


			' Beleg-Status speichern
			UpdateMdeBelegStatus(Not hasErrors)

			' Removes the meter opened at the start, passing the same position count.
			OnMeterRemove(New TaskMeterInitEventArgs("", MdeBeleg.MdePositionen.Count))
		End Try

	End Sub

#End Region

	''' <summary>
	''' Die durchgesicherten Mengen im MdeBeleg auf den Quellbeleg zurückschreiben.
	''' Attribute wie IstVerarbeitet usw vom jeweiligen MdeBelPos kopieren.
	''' </summary>
	''' <param name="ok"></param>
	''' <remarks></remarks>
	Private Sub UpdateMdeBelegStatus(ok As Boolean)
		' A skipped source document keeps its current status on both positions and header.
		If _skipBeleg Then Return
		For Each pos In MdeBeleg.MdePositionen
			' Only article positions carry references whose status is written back.
			If pos.lPosType <> MdeEnum.aoMdePositionsTypen.ACP_POSITIONSTYPE_ARTIKEL Then Continue For
			For Each posRef In pos.MdePosReferenzen
				UpdatePosReferenzStatus(ok, posRef, 0, "", 0)
			Next
		Next
		' Order matters: first the position references, then the header status and the target
		' document update, and SaveBelegStatus persists last.
		UpdateBelegStatus(ok, 0, "")
		SollbelegUpdate()
		SaveBelegStatus()
	End Sub

#Region "ZielBeleg Methoden"

	''' <summary>
	''' A source with positions gets exactly one target linked to it. A source without positions
	''' first checks for an existing open target; finding one sets _skipBeleg. Otherwise it gets one
	''' target for each distinct reference pair found by the second query.
	''' </summary>
	Private Sub initNewMdeBelege()
		If MdeBeleg.MdePositionen.Count > 0 Then
			Dim mdeBel = getNewMdeBeleg()
			addSourceBelegToMdeBeleg(mdeBel)
			Return
		End If

		' Feststellen ob zu dem Belegkennzeichen und Sessiondaten schon ein BZB-Zielbeleg angelegt wurde,
		' wenn ja, nicht nochmal anlegen.
		Dim sqlStmtBuilder As New Text.StringBuilder
		' The table hints read uncommitted rows, so targets written by other open transactions
		' also count as existing.
		sqlStmtBuilder.Append("SELECT TOP 1 abaMdeBelege.MdeBelID")
		sqlStmtBuilder.Append(" FROM abaMdeBelege WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("  INNER JOIN abaMdeBelegePositionen WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("   ON abaMdeBelege.Mandant = abaMdeBelegePositionen.Mandant")
		sqlStmtBuilder.Append("   AND abaMdeBelege.MachineID = abaMdeBelegePositionen.MachineID")
		sqlStmtBuilder.Append("   AND abaMdeBelege.SessionID = abaMdeBelegePositionen.SessionID")
		sqlStmtBuilder.Append("   AND abaMdeBelege.MdeBelID = abaMdeBelegePositionen.MdeBelID")
		' A target counts as open when it is not a Sollbeleg and is neither processed nor edited.
		sqlStmtBuilder.Append(" WHERE abaMdeBelege.IstSollBeleg = 0")
		sqlStmtBuilder.Append("  AND abaMdeBelege.IstVerarbeitet = 0")
		sqlStmtBuilder.Append("  AND abaMdeBelege.IstBearbeitet = 0")
		sqlStmtBuilder.Append("  AND abaMdeBelege.Mandant = @Mandant")
		sqlStmtBuilder.Append("  AND abaMdeBelege.ReferenzMachineId = @MachineID")
		sqlStmtBuilder.Append("  AND abaMdeBelege.ReferenzSessionId = @SessionID")
		sqlStmtBuilder.Append("  AND abaMdeBelege.ReferenzMdeBelId = @MdeBelID")
		sqlStmtBuilder.Append("  AND abaMdeBelege.MdeBelegkennzeichen = @MdeBelegkennzeichen")

		Dim cmd As IGenericCommand = CType(Man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(
			sqlStmtBuilder.ToString(), True)
		cmd.AppendInParameter("Mandant", GetType(Int16), CType(Man, MandantBase).Id)
		cmd.AppendInParameter("MachineID", GetType(String), MdeBeleg.ReferenzMachineID)
		cmd.AppendInParameter("SessionID", GetType(Int32), MdeBeleg.ReferenzSessionId)
		cmd.AppendInParameter("MdeBelID", GetType(String), MdeBeleg.ReferenzMdeBelID)
		cmd.AppendInParameter("MdeBelegkennzeichen", GetType(String), MdeBeleg.MdeBelegKennzeichen)
		Using rd As IGenericReader = cmd.ExecuteReader
			' One matching row is enough; the reader is closed by Using before returning.
			If rd.HasRows Then
				_skipBeleg = True
				Return
			End If
		End Using

		' Collects reference ID and number pairs from the Sollbeleg positions addressed by the
		' source's reference IDs, in both the live and the history tables.
		sqlStmtBuilder = New Text.StringBuilder
		sqlStmtBuilder.Append("SELECT DISTINCT abaMdeBelegePositionenReferenz.ReferenzBelID, abaMdeBelegePositionenReferenz.Referenznummer")
		sqlStmtBuilder.Append(" FROM abaMdeBelege WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("  INNER JOIN abaMdeBelegePositionen WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("   ON abaMdeBelege.Mandant = abaMdeBelegePositionen.Mandant")
		sqlStmtBuilder.Append("   AND abaMdeBelege.MachineID = abaMdeBelegePositionen.MachineID")
		sqlStmtBuilder.Append("   AND abaMdeBelege.SessionID = abaMdeBelegePositionen.SessionID")
		sqlStmtBuilder.Append("   AND abaMdeBelege.MdeBelID = abaMdeBelegePositionen.MdeBelID")
		sqlStmtBuilder.Append("  INNER JOIN abaMdeBelegePositionenReferenz WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("   ON abaMdeBelegePositionen.Mandant = abaMdeBelegePositionenReferenz.Mandant")
		sqlStmtBuilder.Append("   AND abaMdeBelegePositionen.MachineID = abaMdeBelegePositionenReferenz.MachineID")
		sqlStmtBuilder.Append("   AND abaMdeBelegePositionen.SessionID = abaMdeBelegePositionenReferenz.SessionID")
		sqlStmtBuilder.Append("   AND abaMdeBelegePositionen.MdeBelID = abaMdeBelegePositionenReferenz.MdeBelID")
		sqlStmtBuilder.Append("   AND abaMdeBelegePositionen.MdeBelPosID = abaMdeBelegePositionenReferenz.MdeBelPosID")
		sqlStmtBuilder.Append(" WHERE abaMdeBelege.IstSollBeleg = -1")
		sqlStmtBuilder.Append("  AND abaMdeBelege.Mandant = @Mandant")
		sqlStmtBuilder.Append("  AND abaMdeBelege.MachineID = @MachineID")
		sqlStmtBuilder.Append("  AND abaMdeBelege.SessionID = @SessionID")
		sqlStmtBuilder.Append("  AND abaMdeBelege.MdeBelID = @MdeBelID")
		' Keeps only reference IDs for which a processed document with BelIDKHK not 0 already
		' exists for the same source reference.
		sqlStmtBuilder.Append("  AND EXISTS (SELECT 1 FROM abaMdeBelege b")
		sqlStmtBuilder.Append("              WHERE b.Mandant = @Mandant")
		sqlStmtBuilder.Append("   			   AND b.ReferenzMdeBelID = @MdeBelID")
		sqlStmtBuilder.Append("               AND b.ReferenzSessionID =  @SessionID")
		sqlStmtBuilder.Append(" 			   AND b.ReferenzMachineID =  @MachineID")
		sqlStmtBuilder.Append(" 			   AND b.IstSollbeleg = 0")
		sqlStmtBuilder.Append(" 			   AND b.IstVerarbeitet = -1")
		sqlStmtBuilder.Append(" 			   AND b.BelIDKHK <> 0")
		sqlStmtBuilder.Append(" 			   AND b.ReferenzBelID = abaMdeBelegePositionenReferenz.ReferenzBelID)")
		' UNION also removes pairs that appear in both the live and the history tables, so each
		' pair yields one target.
		sqlStmtBuilder.Append(" UNION")
		sqlStmtBuilder.Append(" SELECT DISTINCT abaMdeHistorieBelPosRef.ReferenzBelID, abaMdeHistorieBelPosRef.Referenznummer")
		sqlStmtBuilder.Append(" FROM abaMdeHistorieBelege WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("  INNER JOIN abaMdeHistorieBelPos WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("   ON abaMdeHistorieBelege.Mandant = abaMdeHistorieBelPos.Mandant")
		sqlStmtBuilder.Append("   AND abaMdeHistorieBelege.MachineID = abaMdeHistorieBelPos.MachineID")
		sqlStmtBuilder.Append("   AND abaMdeHistorieBelege.SessionID = abaMdeHistorieBelPos.SessionID")
		sqlStmtBuilder.Append("   AND abaMdeHistorieBelege.MdeBelID = abaMdeHistorieBelPos.MdeBelID")
		sqlStmtBuilder.Append("  INNER JOIN abaMdeHistorieBelPosRef WITH (ReadUnCommitted)")
		sqlStmtBuilder.Append("   ON abaMdeHistorieBelPos.Mandant = abaMdeHistorieBelPosRef.Mandant")
		sqlStmtBuilder.Append("   AND abaMdeHistorieBelPos.MachineID = abaMdeHistorieBelPosRef.MachineID")
		sqlStmtBuilder.Append("   AND abaMdeHistorieBelPos.SessionID = abaMdeHistorieBelPosRef.SessionID")
		sqlStmtBuilder.Append("   AND abaMdeHistorieBelPos.MdeBelID = abaMdeHistorieBelPosRef.MdeBelID")
		sqlStmtBuilder.Append("   AND abaMdeHistorieBelPos.MdeBelPosID = abaMdeHistorieBelPosRef.MdeBelPosID")
		sqlStmtBuilder.Append(" WHERE abaMdeHistorieBelege.IstSollBeleg = -1")
		sqlStmtBuilder.Append("  AND abaMdeHistorieBelege.Mandant = @Mandant")
		sqlStmtBuilder.Append("  AND abaMdeHistorieBelege.MachineID = @MachineID")
		sqlStmtBuilder.Append("  AND abaMdeHistorieBelege.SessionID = @SessionID")
		sqlStmtBuilder.Append("  AND abaMdeHistorieBelege.MdeBelID = @MdeBelID")
		sqlStmtBuilder.Append("  AND EXISTS (SELECT 1 FROM abaMdeHistorieBelege b")
		sqlStmtBuilder.Append("              WHERE b.Mandant = @Mandant")
		sqlStmtBuilder.Append("   			   AND b.ReferenzMdeBelID = @MdeBelID")
		sqlStmtBuilder.Append("               AND b.ReferenzSessionID =  @SessionID")
		sqlStmtBuilder.Append(" 			   AND b.ReferenzMachineID =  @MachineID")
		sqlStmtBuilder.Append(" 			   AND b.IstSollbeleg = 0")
		sqlStmtBuilder.Append(" 			   AND b.IstVerarbeitet = -1")
		sqlStmtBuilder.Append(" 			   AND b.BelIDKHK <> 0")
		sqlStmtBuilder.Append(" 			   AND b.ReferenzBelID = abaMdeHistorieBelPosRef.ReferenzBelID)")

		cmd = CType(Man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(
			sqlStmtBuilder.ToString(), True)
		cmd.AppendInParameter("Mandant", GetType(Int16), CType(Man, MandantBase).Id)
		cmd.AppendInParameter("MachineID", GetType(String), MdeBeleg.ReferenzMachineID)
		cmd.AppendInParameter("SessionID", GetType(Int32), MdeBeleg.ReferenzSessionId)
		cmd.AppendInParameter("MdeBelID", GetType(String), MdeBeleg.ReferenzMdeBelID)

		Using rd As IGenericReader = cmd.ExecuteReader
			Do While rd.Read
				Dim mdeBel = getNewMdeBeleg()
				' The date copied from the source is moved forward by two hours for each
				' per-reference target.
				mdeBel.Belegdatum = mdeBel.Belegdatum.AddHours(2)
				mdeBel.ReferenzBelId = rd.GetInt32("ReferenzBelID")
				mdeBel.Referenznummer = rd.GetString("Referenznummer")

				' Each per-reference target starts without a VorgangID, unlike the single target
				' made from a source with positions.
				mdeBel.VorgangID = 0
				addSourceBelegToMdeBeleg(mdeBel)
			Loop
		End Using

	End Sub

	''' <summary>
	''' Stores the source's three ID values as text properties, so each target can be traced back to
	''' its source document.
	''' </summary>
	Private Sub addSourceBelegToMdeBeleg(mdeBel As MdeBeleg)
		' Referenz auf Quellbeleg als Objekteigenschaft eintragen :
		Dim mdeProp = mdeBel.Eigenschaften.AddItem("SourceMdeBelID")
		mdeProp.Wert = MdeBeleg.MdeBelID.ToString

		mdeProp = mdeBel.Eigenschaften.AddItem("SourceMachineID")
		mdeProp.Wert = MdeBeleg.MachineID.ToString

		mdeProp = mdeBel.Eigenschaften.AddItem("SourceSessionID")
		mdeProp.Wert = MdeBeleg.SessionId.ToString

	End Sub

	''' <summary>
	''' Initialize runs before and after CopyValues, so the target type and year are applied again
	''' over the copied source values. The document is added to _mdeBelege before it is returned, so
	''' Execute saves every target created here.
	''' </summary>
	Private Function getNewMdeBeleg() As MdeBeleg
		Dim newMdeBel As New MdeBeleg

		newMdeBel.Initialize(Man, MdeBeleg.Belegjahr, _zielMdeBelegKennzeichen)

		newMdeBel.CopyValues(MdeBeleg, True, True)

		newMdeBel.Initialize(Man, MdeBeleg.Belegjahr, _zielMdeBelegKennzeichen)
		_mdeBelege.Add(newMdeBel)

		Return newMdeBel
	End Function

	''' <summary>
	''' Walks from the last index down to the first, so a removal that shortens the list cannot skip
	''' a position; positions with a quantity of zero or less are removed from MdePositionenAll.
	''' </summary>
	Private Sub remvoveEmptyPos(mdeBeleg As MdeBeleg)

		' Leere Positionen entfernen.
		For i = mdeBeleg.MdePositionen.Count - 1 To 0 Step -1
			Dim mdePos = mdeBeleg.MdePositionen(i)
			If mdePos.Menge > 0 Then Continue For
			mdeBeleg.MdePositionenAll.Remove(mdePos)
		Next

	End Sub

#End Region

End Class
