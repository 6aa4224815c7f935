' Turns a captured MDE document with pallets into one shipping document of capture kind Ek.
' Initialize runs first: it creates the cache of reference documents and swaps in the prepared MDE
' document. Execute then builds the document in memory. It writes one text position per referenced
' delivery document, places load-carrier article positions below it, counts one unit per pallet
' and registers each pallet with the pallet manager. Saving, the hooks and the commit or rollback
' share one database transaction, and the protocol entry and MDE status are written in every case.
' _abfBeleg and the _lieferBelege cache are the state these methods share.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration
Imports System.Text
Imports belnetor.OfficeLine.Integration.Tools
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.Settings.OfficeLine

Public Class MdeBuildVersandVk
	Inherits MdeBuildBase

#Region "Declarations"

	Private Const _modulname As String = "MdeBuildVersandVk"

	''' <summary>
	''' The shipping document being built. Because it is declared WithEvents, assigning a new
	''' instance (as InitAbfBeleg does) moves the handlers below onto that instance, and the meter
	''' and status events of the previous one stop arriving.
	''' </summary>
	Private WithEvents _abfBeleg As Beleg
	Private _belegArten As Renlarex.OfficeLine.Wawi.BelegBasic.Belegarten
	''' <summary>
	''' Read and written only through SemaphoreAbfZielbeleg, whose setter disposes the previous
	''' instance, so this class owns whatever semaphore is stored here.
	''' </summary>
	Private _semaphoreAbfZielbeleg As Semaphore
	''' <summary>
	''' Delivery documents loaded by GetLieferBelegPosition, keyed by their BelID as a string, so
	''' each one is loaded only once per run. GetVersandBelegPosition reads them back by the same
	''' key. Initialize creates the collection, and ExecuteVersand empties it before and after use.
	''' </summary>
	Private _lieferBelege As AbfBelege = Nothing

#End Region

#Region "Beleg-Events"


	''' <summary>
	''' These events republish the meter and status events of the current shipping document, so
	''' callers only need to subscribe to this builder.
	''' </summary>
	Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
	Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
	Public Event MeterRemove As EventHandler(Of EventArgs)
	Public Event StatusSet As EventHandler(Of TaskStatusSetEventArgs)
	Public Event StatusReset As EventHandler(Of EventArgs)

#Region "_abfBeleg-Events"

	'----- _abfBeleg: MeterInit --------------------------------------------------------

	Private Sub AbfBeleg_1_MeterInit(ByVal sender As Object, ByVal evArgs As TaskMeterInitEventArgs) Handles _abfBeleg.MeterInit

		' Passes on the document's own sender and arguments unchanged.
		RaiseEvent MeterInit(sender, evArgs)
	End Sub

	'----- _abfBeleg: MeterRemove ------------------------------------------------------

	Private Sub AbfBeleg_1_MeterRemove() Handles _abfBeleg.MeterRemove

		' Re-raised with this builder as the sender and fresh empty arguments, because the
		' document's event carries none.
		RaiseEvent MeterRemove(Me, New EventArgs)
	End Sub

	'----- _abfBeleg: MeterUpdate ------------------------------------------------------

	Private Sub AbfBeleg_1_MeterUpdate() Handles _abfBeleg.MeterUpdate

		' The document's update event carries no values, so subscribers always get a new, empty
		' TaskMeterUpdateEventArgs.
		RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
	End Sub

	'----- _abfBeleg: StatusInit -------------------------------------------------------

	Private Sub AbfBeleg_1_StatusInit(ByVal sender As Object, ByVal taskInit As TaskStatusSetEventArgs) Handles _abfBeleg.StatusSet

		' The document's StatusSet is published under the same name, with its sender and arguments
		' kept.
		RaiseEvent StatusSet(sender, taskInit)
	End Sub

	'----- _abfBeleg: StatusRemove -----------------------------------------------------

	Private Sub AbfBeleg_1_StatusRemove() Handles _abfBeleg.StatusReset

		' StatusReset is re-raised with this builder as the sender.
		RaiseEvent StatusReset(Me, New EventArgs)
	End Sub

#End Region

#End Region

#Region "Properties"

	Private Property SemaphoreAbfZielbeleg() As Semaphore
		Get
			Return _semaphoreAbfZielbeleg
		End Get
		Set(ByVal value As Semaphore)
			' The old semaphore is disposed before the new value is stored. Whoever assigns a
			' semaphore here hands its disposal over to this class.
			If (_semaphoreAbfZielbeleg IsNot Nothing) Then
				_semaphoreAbfZielbeleg.Dispose()
				_semaphoreAbfZielbeleg = Nothing
			End If
			_semaphoreAbfZielbeleg = value
		End Set
	End Property

	''' <summary>
	''' Exposes the same instance as _abfBeleg. Assigning it therefore also rewires the relayed
	''' events.
	''' </summary>
	Public Property Beleg As Beleg
		Get
			Return _abfBeleg
		End Get
		Set(ByVal value As Beleg)
			_abfBeleg = value
		End Set
	End Property

	''' <summary>
	''' Makes the base class's pallet manager reachable from outside, without changing it.
	''' </summary>
	Public Overloads ReadOnly Property PalettenManager As IPalettenManager
		Get
			Return MyBase.PalettenManager
		End Get
	End Property

#End Region

#Region "Methods"

	''' <summary>
	''' Prepares the builder for one MDE document and must run before Execute. It resets the
	''' reference-document cache and clears the MDE document's errors, then runs the base
	''' initialization. After that, MdeBeleg is replaced by the prepared document from the helper,
	''' so every later step works on that one. The result is True exactly when the pallet manager
	''' reports zero errors after its pallets are initialized.
	''' </summary>
	Public Overloads Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
		Dim hasError As Boolean = False
		' A new collection per call gives ExecuteVersand an object to clear, and stops delivery
		' documents from an earlier run being reused.
		_lieferBelege = New AbfBelege
		mdeBeleg.Errors.Clear()

		MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

		Me.MdeBeleg = MyBase.MdeBelegHelper.VorbereiteterMdeBeleg

		Me.MdeBelegHelper.InitializePaletten()
		If PalettenManager.Errors.Count > 0 Then
			' The reference check keeps an error collection from being copied into itself when the
			' pallet manager shares this builder's collection.
			If PalettenManager.Errors IsNot Me.Errors Then
				PalettenManager.Errors.CopyTo(Me.Errors)
			End If
		End If
		If PalettenManager.Errors.NumberOfErrors = 0 Then
			hasError = True
		End If

		Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", Me.MdeBeleg.Errors.ParentErrorPrefix, String.Concat(TypeName(Me), "::Initialize"), hasError, Errors.NumberOfErrors, Errors.NumberOfWarnings))

		Return hasError
	End Function

	''' <summary>
	''' Runs the whole build. It checks the configuration, runs the before-hook, builds the document
	''' outside any transaction, then opens a transaction for saving and the executing hook, and
	''' commits or rolls back. Every exit path, including the hook's early Return, goes through
	''' Finally. That block copies the errors, writes the protocol line and updates the MDE status
	''' using hasError.
	''' </summary>
	Public Overloads Overrides Sub Execute()

		Dim hasError As Boolean = False
		Dim lastPosition As String = "<n.v.>"
		' Tracks whether a transaction is open, so that the normal path and the Catch block each
		' roll back only a transaction that exists, and a committed one is never rolled back.
		Dim inTransaction As Boolean = False

		Try

			' Both checks throw, so a wrong MDE document type or a document type without pallet
			' support ends in the Catch block. That block records error 25020 and marks the run as
			' failed.
			If (MdeBelegarten.MdeBelegartIstVersandVK(Man, Me.MdeBeleg.MdeBelegKennzeichen) = False) Then
				Throw New OfficeLineException(String.Format("MDE-Belegart '{0}' ist nicht für VersandVK konfiguriert.", Me.MdeBeleg.MdeBelegKennzeichen))
			End If

			' The pallet check uses capture kind Ek, which matches the document InitAbfBeleg
			' creates.
			If (MdeBasicFunctions.BelegartMitPaletten(Man, Me.MdeBeleg.Belegkennzeichen, Erfassungsart.Ek) = False) Then
				Throw New OfficeLineException(String.Format("Belegart '{0}' ist nicht für Paletten konfiguriert.", Me.MdeBeleg.Belegkennzeichen))
			End If
			Me.MdeBelegVorbereiten()


			' Auf Lagerwirkung Keine schalten, da eine direkte Zubuchungen nicht erlaubt ist
			If (PalettenManager.BehaviorConfig.LagerWirkung <> 0) Then
				PalettenManager.BehaviorConfig.LagerWirkung = 0
			End If

			' The progress meter's total is the number of MDE positions, whatever their type.
			MyBase.OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", Me.MdeBeleg.MdePositionen.Count))

			'####################################################################################################
			' --> [Enterprise4.0-MDE.GARRITIX] <--
			If (hasError = False) Then
				' The before-hook gets a context holding this builder and its error collection. If
				' the hook sets Cancel, Return leaves the Try block, and Finally still logs the
				' run as failed and updates the MDE status.
				Dim garritixContext As GarritixContextMdeBuildEngine = New GarritixContextMdeBuildEngine(Me, Me.Errors)
				Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineBeforeExecute), garritixContext)
				If garritixContext.Cancel Then
					hasError = True
					Return
				End If
			End If
			'####################################################################################################

			Me.ExecuteVersand()
			' Lt.Befehlskonzept:
			' * VK- und EK-Belege anlegen/aktualisieren, keine internen Referenzen pflegen!

			Man.MainDevice.GenericConnection.BeginTransaction()
			' ExecuteVersand ran before this point, so an exception from building leaves
			' inTransaction False, and the Catch block then has nothing to roll back.
			inTransaction = True

			If (hasError = False) Then
				' A failed save only sets the flag. A positive handle is still recorded as an EK
				' result, and any exception from adding that result is ignored.
				If (SaveAbfBeleg() = False) Then hasError = True
				If (Beleg.Handle > 0) Then
					Dim result As MdeBelegResult = New MdeBelegResult(MdeEnum.MdeResultTypEnum.EK, Beleg.Handle.ToString)
					Try
						BelegResults.Add(result)
					Catch
					End Try
				End If
			End If

			'####################################################################################################
			' --> [Enterprise4.0-MDE.GARRITIX] <--
			If (hasError = False) Then
				' The executing hook runs inside the open transaction, so a Cancel here leads to
				' the rollback below and discards the saved document.
				Dim garritixContext As GarritixContextMdeBuildEngine = New GarritixContextMdeBuildEngine(Me, Me.Errors)
				Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineExecuting), garritixContext)
				If garritixContext.Cancel Then
					hasError = True
				End If
			End If
			'####################################################################################################

			If (hasError = False) Then hasError = Me.Errors.NumberOfErrors > 0

			' A commit happens only when the save, the hook and the error collection all came
			' through without errors. Warnings alone do not stop the commit.
			If (hasError = False) Then
				Debug.Print("Excecute: Beleg speichern ok")

				If (inTransaction = True) Then
					Man.MainDevice.GenericConnection.CommitTransaction()
					inTransaction = False
					Debug.Print("Excecute: CommitTransaction wurde ausgeführt")
				End If
			Else
				' The diagnostic output is wrapped so that a failure while building the summaries
				' cannot skip the rollback that follows.
				Try
					Debug.Print("Excecute: Beleg speichern fehlgeschlagen!")
					Debug.Print("  Beleg.Errors: " & Me.Beleg.Errors.GetDescriptionSummary())
					Debug.Print("  MdeBeleg.Errors: " & Me.MdeBeleg.Errors.GetDescriptionSummary())
					Debug.Print("  Me.Errors: " & Me.Errors.GetDescriptionSummary())
				Catch
				End Try

				If (inTransaction) Then
					Man.MainDevice.GenericConnection.RollbackTransaction()
					inTransaction = False
					Debug.Print("Excecute: RollbackTransaction wurde ausgeführt")
				End If
			End If

			If (hasError = False) Then
				Dim garritixContext As GarritixContextMdeBuildEngine = New GarritixContextMdeBuildEngine(Me, Me.Errors)
				' The after-execute hook runs only after the commit, outside the transaction.
				' An exception here is recorded as warning 25020 and does not mark the run
				' failed, because the document is already saved.
				Try
					Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildEngineAfterExecute), garritixContext)
				Catch ex As Exception
					Me.Errors.AppendWarning(25020, ex.Message)
				End Try
			End If

		Catch ex As Exception
			' Exceptions from any step end here. An open transaction is rolled back, and the
			' message is recorded as error 25020, the same code the after-hook uses for its
			' warnings.
			If (inTransaction = True) Then
				Man.MainDevice.GenericConnection.RollbackTransaction()
			End If
			hasError = True
			Me.Errors.AppendError(25020, ex.Message)
		Finally
			' Any collected errors or warnings are also copied onto the MDE document, so they stay
			' with the capture record.
			If (Me.Errors.Count > 0) Then Me.Errors.CopyTo(CType(Me.MdeBeleg.Errors, ApplicationStateInfo))

			' If the run failed before InitAbfBeleg created a document, an empty Ek document is
			' made here so the protocol line can still read its fields.
			If (_abfBeleg Is Nothing) Then _abfBeleg = New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(Man, Erfassungsart.Ek)
			Dim belegartbezeichnung As String = ""
			' Such an empty document may have no document type, in which case the type name stays
			' empty.
			If (_abfBeleg.Belegart IsNot Nothing) Then
				belegartbezeichnung = _abfBeleg.Belegart.Bezeichnung
			End If
			' On success the position count goes into the processed column and 0 into the
			' failed one; on failure it is the reverse. A document with 5 positions logs 5/0
			' or 0/5. The number logged is the formatted document number on success, otherwise
			' the ELBELOR number from the capture record.
			Me.MdeProtokoll.AddItem(Me.MdeBeleg, _abfBeleg.Wkz, _abfBeleg.Bruttobetrag, _abfBeleg.Nettobetrag,
							IIf(hasError = False, _abfBeleg.Positionen.Count, 0), IIf(hasError = False, 0, _abfBeleg.Positionen.Count),
							_abfBeleg.A0Konto, _abfBeleg.A0Matchcode, _abfBeleg.Belegjahr, _abfBeleg.Belegdatum, _abfBeleg.Handle, IIf(hasError = False, _abfBeleg.BelegnummerFormatiert, Me.MdeBeleg.BelegnummerELBELOR),
							_abfBeleg.Kennzeichen, belegartbezeichnung, Errors.GetDescriptionSummary)
			Me.MdeProtokoll.Save()

			' A success flag of True gives the MDE positions the new document's handle and number.
			' On failure they are reset to 0 and an empty number.
			Me.UpdateMdeBelegStatus(Not hasError)

			' The meter is removed even on failure, so callers never keep a progress bar open.
			Me.OnMeterRemove(New TaskMeterInitEventArgs("", Me.MdeBeleg.MdePositionen.Count))

			Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", Me.MdeBeleg.Errors.ParentErrorPrefix, String.Concat(TypeName(Me), "::Execute"), Not hasError, Errors.NumberOfErrors, Errors.NumberOfWarnings))
		End Try
	End Sub

	''' <summary>
	''' Builds the shipping document in memory in two passes over the MDE positions. Pallets
	''' referenced by article positions go to AddPalette. Pallets held by pallet-type positions go
	''' to AddLtPositionen. Renumbering and recalculating happen only after both passes. Exceptions
	''' are rethrown unchanged to Execute.
	''' </summary>
	Private Sub ExecuteVersand()
		Try
			' The cache starts empty, so delivery documents are loaded fresh from the database for
			' this run.
			_lieferBelege.Clear()

			' InitAbfBeleg reports problems as False instead of throwing, so its result is turned
			' into an exception here, which stops the build.
			If (Me.InitAbfBeleg() = False) Then Throw New OfficeLineException(My.Resources.ErrInitAbfBelegFailed)

			Dim mdePositionen As MdePositionen = Me.MdeBeleg.MdePositionen

			' Paletten aus MDE-Beleg holen (Ladungsträger und Artikel, KEINE Text-Positionen!)

			' pro Artikel-Position bei der 1. Palette LT-Text + Artikelposition einfügen
			For Each mdeBelPos As MdeBelegPosition In mdePositionen
				' Only article positions are read in this pass. Their pallet references create the
				' per-delivery text positions and the load-carrier articles beneath them.
				If (mdeBelPos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel) Then
					Continue For
				Else
					For Each mdePosRef As MdePositionReferenz In mdeBelPos.MdePosReferenzen
						For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
							Me.AddPalette(mdePosRefPal)
						Next
					Next
				End If
			Next


			' pro geprüfter LT-Nummer wird LT-Text eingefügt
			For Each mdeBelPos As MdeBelegPosition In mdePositionen.Where(Function(p) p.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypPalette)
				' Second pass: each pallet of a pallet-type position adds one unit to the position
				' for its load-carrier article, anywhere in the document.
				For Each mdePosRef As MdePositionReferenz In mdeBelPos.MdePosReferenzen
					For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
						Me.AddLtPositionen(mdePosRefPal.Palette)
					Next
				Next
			Next

			' Positions were inserted at computed indexes, so the numbers are made consecutive
			' before the totals are calculated.
			Me.Beleg.Renumber()
			Me.Beleg.Calculate(True)

		Catch ex As Exception
			Throw
		Finally
			' Runs even on failure, so loaded delivery documents do not outlive this run.
			If (_lieferBelege Is Nothing = False) Then _lieferBelege.Clear()
		End Try
	End Sub

	''' <summary>
	''' Creates and fills the header of the shipping document. The steps run in order: date, type,
	''' year check, recipient and currency, standard texts, process, editor, delivery date,
	''' reference number, recipient check, user fields, pallet container and SEPA mandate. It
	''' returns True only when every step succeeds. An early Exit Try or an exception leaves
	''' returnValue at its default of False, and exceptions are only logged.
	''' </summary>
	Private Function InitAbfBeleg() As Boolean
		Dim hasError As Boolean = False
		Dim returnValue As Boolean
		Dim refbelegPositionsCount As Integer
		Dim touched As Boolean
		Dim belegdatum As DateTime
		' This value is fixed, so the Ek branches below are the ones taken for every document
		' built here.
		Dim belegErfassungsart As Erfassungsart = 4100        ' EK

		Try
			' Pending errors stop the build before a new document replaces _abfBeleg.
			If (Me.MdeBeleg.istFehler = True) OrElse (Me.Errors.Count > 0) Then
				hasError = True
				returnValue = False
				Exit Try
			End If

			' Assigning a new Beleg to this WithEvents field moves the relayed events to it.
			_abfBeleg = New Renlarex.OfficeLine.Wawi.BelegEngine.Beleg(Man, belegErfassungsart)

			' Belegdatum
			If DateTimeHelper.IsValidDate(Me.MdeBeleg.Belegdatum) Then
				' The MDE date is used when it is valid, otherwise the application date. The time
				' of day is then dropped.
				belegdatum = Me.MdeBeleg.Belegdatum
			Else
				belegdatum = BasicFunctions.AppDate
			End If
			belegdatum = belegdatum.Date

			' Beleg initialisieren
			If String.IsNullOrEmpty(Me.MdeBeleg.Belegkennzeichen) Then
				Throw New OfficeLineException(My.Resources.errBelegKennzeichenFehlt)
			End If
			' The document type code is required, and the document is initialized with the
			' computed date and the MDE fiscal year.
			If (Beleg.Initialize(Me.MdeBeleg.Belegkennzeichen, belegdatum, Me.MdeBeleg.Belegjahr) = False) Then
				Throw New OfficeLineException(My.Resources.ErrInitAbfBelegFailed)
			End If

			' Prüfen, ob das Belegjahr zur Datumsangabe passt
			If ConversionHelper.ToInt16(Beleg.Periode / 1000) <> Beleg.Belegjahr Then
				' The check divides Periode by 1000 and compares the result with Belegjahr. A date
				' whose period falls in another fiscal year throws with both values in the
				' message.
				Throw New OfficeLineException(String.Format(My.Resources.errBelegdatumX0AusserhalbGeschaeftsjahrX1, Beleg.Belegdatum.ToShortDateString(), Beleg.Belegjahr))
			End If

			' Konto setzen
			If (Me.MdeBeleg.SetEmpfaenger(Me.MdeBeleg.Empfaenger) = False) Then
				' A failed SetEmpfaenger or SetKonto returns False without adding an error of its
				' own here.
				hasError = True
				returnValue = False
				Exit Try
			End If
			' Fremdwährung setzen
			If Beleg.SetKonto(Me.MdeBeleg.Empfaenger, False) = False Then
				hasError = True
				returnValue = False
				Exit Try
			End If
			' The exchange rate is taken for the document's currency and period after SetKonto, so
			' it uses the currency the account brought in.
			Beleg.Fremdwaehrungskurs = Man.WaehrungsManager.GetWaehrung(Beleg.Wkz).GetRate(Man.Id, Beleg.Periode,
																							Renlarex.OfficeLine.Engine.WaehrungskursTyp.Euro)

			' Standardtexte/Rabatte/Zuschläge vorbelegen
			Beleg.ReadStandardTexte(True)
			' Standard texts, obligatory tiered discounts and surcharges are read after the
			' account and currency are set.
			Beleg.ReadObligatorischeStaffelrabatte()
			Beleg.ReadObligatorischeZuschlaege()

			' ABF-Vorgang zuweisen
			If Me.MdeBeleg.VorgangID > 0 And Beleg.VorgangsHandle <> Me.MdeBeleg.VorgangID Then
				' The process handle is set only when the MDE document has one above 0 that
				' differs from the current one. A main process that still has handle 0 receives it
				' too.
				Beleg.SetVorgangsHandle(Me.MdeBeleg.VorgangID)
				If (Beleg.Hauptvorgang IsNot Nothing) AndAlso
				   (Beleg.Hauptvorgang.Handle = 0) Then Beleg.Hauptvorgang.Handle = Me.MdeBeleg.VorgangID
			End If
			' Vorgangsmatchcode
			If (Me.MdeBeleg.VorgangID > 0) Then
				If belegErfassungsart = Erfassungsart.Ek Then
					' With the capture kind fixed to Ek, the process matchcode is read from the
					' purchase side.
					Beleg.HauptvorgangsMatchcode = VorgangHelper.GetEKVorgangsMatchcode(Man, Me.MdeBeleg.VorgangID)
				Else
					Beleg.HauptvorgangsMatchcode = VorgangHelper.GetVKVorgangsMatchcode(Man, Me.MdeBeleg.VorgangID)
				End If
			End If

			Dim property_BelegdatumAusAbf_VersandVk As Short = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200427)) ' Belegdatum aus dem ABF- in den VK-/EK-Versandbeleg übernehmen; 0 = NEIN, anderer Wert = JA
			Dim property_BelegdatumAusAbf_ElbelorVk As Short = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200428)) ' Belegdatum aus dem ABF- in den ELBELOR-/VK-Versandbeleg übernehmen; 0 = NEIN, anderer Wert = JA
			Dim belegdatum_UseAbf As Boolean = False
			If belegErfassungsart = Erfassungsart.Ek Then
				' The MDE date is taken over only when the setting equals exactly 1 and the
				' document type has one of the flags for delivered or returned quantities or stock
				' booking.
				If (property_BelegdatumAusAbf_VersandVk = 1) And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.GleichgewichtsStatistikRetour Or Beleg.Belegart.Lagerbuchung = True) Then
					belegdatum_UseAbf = True
				End If
			ElseIf belegErfassungsart = Erfassungsart.Verkauf Then
				If (property_BelegdatumAusAbf_ElbelorVk = 1) And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.Lagerbuchung = True) Then
					belegdatum_UseAbf = True
				End If
			End If

			' User-Eigenschaft setzen
			Beleg.UserProperty("USER_MdeErfasser") = Me.MdeBeleg.MdeErfasser

			' Erfasser/Bearbeiter übergeben
			Dim property_BearbeiterAusAbf_VersandVk As Integer = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200455)) ' Bearbeiter aus dem ABF- in den VK-/EK-Versandbeleg übernehmen; 0 = NEIN, anderer Wert = JA
			' These editor settings are checked the same way: equal to 1 plus the same
			' document-type flags.
			Dim property_BearbeiterAusAbf_ElbelorVk As Integer = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200456)) ' Bearbeiter aus dem ABF- in den ELBELOR-/VK-Versandbeleg übernehmen; 0 = NEIN, anderer Wert = JA
			Dim _uebergebeBearbeiter As Boolean = False
			If belegErfassungsart = Erfassungsart.Ek Then
				If (property_BearbeiterAusAbf_VersandVk = 1) And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.GleichgewichtsStatistikRetour Or Beleg.Belegart.Lagerbuchung = True) Then
					_uebergebeBearbeiter = True
				End If
			ElseIf belegErfassungsart = Erfassungsart.Verkauf Then
				If (property_BearbeiterAusAbf_ElbelorVk = 1) And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.Lagerbuchung = True) Then
					_uebergebeBearbeiter = True
				End If
			End If

			Dim bearbeiterText As String
			' Fallback order for the editor: the MDE capturer when taking over is enabled and a
			' name exists, then the editor of the referenced document, then the MDE editor, and
			' finally the name of the current user.
			If (_uebergebeBearbeiter = True) And Not Info.IsNullOrEmpty(Me.MdeBeleg.MdeErfasser) Then
				bearbeiterText = Me.MdeBeleg.MdeErfasser
			Else
				bearbeiterText = MdeBuildAbfBelege.GetOLBearbeiter(Man, Me.MdeBeleg.ReferenzBelId, belegErfassungsart)
				If Info.IsNullOrEmpty(bearbeiterText) Then
					If Not Info.IsNullOrEmpty(Me.MdeBeleg.Bearbeiter) Then
						bearbeiterText = Me.MdeBeleg.Bearbeiter
					Else
						bearbeiterText = Man.Benutzer.Name
					End If
				End If
			End If
			' The editor is written only when it changes, so an unchanged value does not set the
			' document's editor again.
			If (Beleg.Bearbeiter <> bearbeiterText) Then Beleg.Bearbeiter = bearbeiterText

			' Liefertermin ermitteln, falls der Lieferbeleg ein Verkaufsbeleg ist
			If (belegdatum_UseAbf = False) And (refbelegPositionsCount > 0) Then
				' Chooses the purchase or sales header table by the document's capture kind. The
				' query reads uncommitted rows.
				Dim verkaufBelegtyp As String = "KHKVKBelege"
				If (Beleg.Erfassungsart = 4100) Then
					verkaufBelegtyp = "KHKEKBelege"
				End If
				Dim whereClause As String = String.Format("Mandant = {0} AND BelID = {1}", Man.Id.ToString, refbelegPositionsCount)
				Beleg.Liefertermin = Man.MainDevice.GenericConnection.Lookup.GetDateTime("Liefertermin", String.Concat(verkaufBelegtyp, " WITH (ReadUnCommitted)"), whereClause)
			End If
			Dim belegdatum_Value As DateTime = Beleg.Liefertermin
			If (DateTimeHelper.IsValidDate(belegdatum_Value) = False) Then
				belegdatum_Value = Me.MdeBeleg.Belegdatum
			End If

			' Lieferdatum setzen
			If (belegdatum_UseAbf = True) And
			   (DateTimeHelper.IsValidDate(Me.MdeBeleg.Belegdatum) = True) Then
				' Final choice of delivery date: the MDE date when taking over is enabled and the
				' date is valid, otherwise the document's current delivery date.
				belegdatum_Value = Me.MdeBeleg.Belegdatum
			Else
				belegdatum_Value = Beleg.Liefertermin
			End If
			' The dates are compared as short date strings, so a difference only in the time of
			' day does not count as a change and does not set touched.
			If Beleg.Liefertermin.ToShortDateString() <> belegdatum_Value.ToShortDateString() Then
				Beleg.Liefertermin = belegdatum_Value
				touched = True
			End If

			' The delivery week is taken from the delivery date by DIN 1355 week numbering, after
			' the date has been settled.
			Beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(Beleg.Liefertermin).ToInt32

			' Liefertermin der Belegpositionen aktualisieren
			If (belegdatum_UseAbf = True) And (touched = True) Then
				' Position delivery dates are refreshed only if the MDE date was taken over,
				' actually changed the header, is valid and there are positions.
				If DateTimeHelper.IsValidDate(Beleg.Liefertermin) And Beleg.Positionen.Count > 0 Then
					MdeBuildAbfBelege.RefreshLiefertermin(Man, Beleg)
				End If
			End If

			' Valuta-Datum setzen
			MdeBuildAbfBelege.InitValutaDate(Beleg)
			' InternRef_GUID übernehmen
			If Beleg.Belegart.VKProjekt = 0 Then
				' Projekte gehen vor (s.u.); d.h. referenznummer nur setzen, wenn es kein Projekt ist
				If Not Info.IsNullOrEmpty(refbelegPositionsCount) And Info.IsNullOrEmpty(Beleg.HandleReferenzbeleg) Then
					' A reference document is set only for documents without a project (VKProjekt
					' 0) and only if the header has none yet.
					Beleg.HandleReferenzbeleg = refbelegPositionsCount
				End If
				' Beleg-Referenznummer setzen, falls dies der gegangene Referenzbeleg ist
				If Beleg.HandleReferenzbeleg = Me.MdeBeleg.ReferenzBelId Then
					' A single document takes the MDE reference number directly. A collective
					' document takes the first non-empty reference number from its position
					' references. An existing number is never overwritten.
					If Not Me.MdeBeleg.IstSammelbeleg Then
						If Not Info.IsNullOrEmpty(Me.MdeBeleg.Referenznummer) And Info.IsNullOrEmpty(Beleg.Referenznummer) Then Beleg.Referenznummer = Me.MdeBeleg.Referenznummer
					Else
						' Referenznummer aus Positionen holen
						For Each mdeBelPos As MdeBelegPosition In Me.MdeBeleg.MdePositionen
							For Each mdePosRef As MdePositionReferenz In mdeBelPos.MdePosReferenzen
								If Not Info.IsNullOrEmpty(mdePosRef.Referenznummer) And Info.IsNullOrEmpty(Beleg.Referenznummer) Then
									Beleg.Referenznummer = mdePosRef.Referenznummer
									Exit For
								End If
							Next
							' The inner Exit For only leaves the references of one position. This
							' check then stops the outer loop once a number is set.
							If Not Info.IsNullOrEmpty(Beleg.Referenznummer) Then
								Exit For
							End If
						Next
					End If
				End If
			End If

			' Prüfen, ob die Belegempfänger übereinstimmen
			If Not hasError Then
				' The comparison ignores case by converting both values to upper case. A different
				' recipient is accepted only when the MDE recipient equals the configured setting.
				' Otherwise error 5532 is raised and hasError is set.
				If Beleg.A0Konto.ToUpperInvariant() <> Me.MdeBeleg.Empfaenger.ToUpperInvariant() Then
					If belegErfassungsart = Erfassungsart.Ek Then
						' hole KundenNr aus weiterem Empfänger 2
						If Me.MdeBeleg.Empfaenger.ToUpperInvariant() = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200445)).ToUpperInvariant() Then
							' Geht in Ordnung, OL ermittelt später den Abholkunden aus dem Referenzbeleg, wenn gesetzt!
						Else
							hasError = True
							Errors.AppendError(5532, "Referenzbeleg und MDE-Beleg haben abweichende Empfänger!")
						End If
					ElseIf belegErfassungsart = Erfassungsart.Verkauf Then
						' On the sales side a different setting value is the only accepted
						' deviating recipient.
						If Me.MdeBeleg.Empfaenger.ToUpperInvariant() = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200446)).ToUpperInvariant() Then
						Else
							hasError = True
							Errors.AppendError(5532, "Referenzbeleg und MDE-Beleg haben abweichende Empfänger!")
						End If
					End If
				End If

			End If

			' Benutzerfelder aus dem MDE-Beleg übernehmen
			If Not hasError Then
				Try
					' The purchase delivery note number comes from the MDE field
					' USER_Referenznummer. If the field is missing or cannot be read, the
					' exception is swallowed and the note stays unset.
					If (Beleg.Erfassungsart = 4100) Then Beleg.EKLieferschein = ConversionHelper.ToString(Me.MdeBeleg.UserProperties("USER_Referenznummer").Value)
				Catch ex As Exception
				End Try
				' Each MDE user field is copied to the first document field of the same name. A
				' value that cannot be assigned is skipped, and the copy goes on with the next
				' field.
				For Each mdeFeld As UserDefinedField In Me.MdeBeleg.UserProperties
					For Each belegFeld As UserDefinedField In Beleg.UserProperties
						If belegFeld.Name = mdeFeld.Name Then
							Try
								belegFeld.Value = mdeFeld.Value
							Catch ex As Exception
							End Try
							Exit For
						End If
					Next
				Next
			End If

			' Paletten-Initialisierung
			' WICHTIG: Die Zuordnung muss vor dem Aktualisieren der Belegpositionen erfolgen (siehe ABF-Preisfindung)!
			If MitPaletten Then
				' The container's values are copied from the MDE document before Init binds the
				' container to the document.
				Dim ldstContainer As ILadungstraegerContainer = PalettenIntegrationFactory.GetLadungstraegerContainer(Beleg)
				If Me.MdeBeleg.LadungstraegerContainer IsNot Nothing Then
					ldstContainer.CopyValues(Man, Me.MdeBeleg.LadungstraegerContainer)
				End If
				ldstContainer.Init(Beleg)
			End If

			' SepaMandat muss aktualisiert nach OnSet_Konto, OnSet_Nettobetrag und
			' nach Ladungsträger/Palette (ILadungstraegerContainer)
			Beleg.RefreshSepaMandat(True, False)

			' The document's errors are copied only when the MDE document does not share this
			' builder's error collection.
			If (Me.MdeBeleg.Errors Is Me.Errors) = False Then Beleg.Errors.CopyTo(Me.Errors)

			' The recipient check above is the only step that sets hasError without leaving early,
			' so a mismatch is what makes this False.
			returnValue = Not hasError

		Catch ex As Exception
			' The exception is only logged into the builder's errors. returnValue keeps its
			' default False, so ExecuteVersand throws its own error.
			LogError(ex, Me.Errors)
		Finally
		End Try
		Return returnValue
	End Function

	''' <summary>
	''' Saves the built document within Execute's open transaction. It returns True only when the
	''' save, the signature, the rollback-state check and AfterOLSave all succeed. Exceptions are
	''' rethrown to Execute, which rolls back.
	''' </summary>
	Private Function SaveAbfBeleg() As Boolean
		Dim hasError As Boolean = False
		Dim returnValue As Boolean = False

		Try
			Debug.Print(String.Format("ABF-Beleg mit {0} Positionen speichern:", Beleg.Positionen.Count))

			If MitPaletten Then
				Dim ldstContainer As ILadungstraegerContainer = PalettenIntegrationFactory.GetLadungstraegerContainer(Beleg)
				' beim Anlegen des EK-Adressbelegs aus einer EK-Bestellung (Referenzbeleg) werden die Texte übernommen,
				' d.h. die Info über verschiedene LT wird verdoppelt
			End If

			MyBase.BeforeOLSave() ' Work-around für eVor-Schnittstelle enfernen, wenn umgestellt wurde (Repository belnetorPostProcess.BeforeOLSave() )

			' Paletten-Initialisierung
			' WICHTIG: Die Zuordnung muss vor dem Aktualisieren der Belegpositionen erfolgen (siehe ABF-Preisfindung)!
			If (PalettenManager Is Nothing = False) Then
				' The pallet manager is handed to the document before Save, so the save can
				' process the pallets registered during the build.
				PalettenIntegrationFactory.SetPalettenManager(PalettenManager, Beleg)
			End If

			' Speichern
			If (hasError = False) Then
				' für MdeBuildpostProcess_BeforeEvent, belnetorMdeBuildPostProcessVersandVk.BeforeSave:
				Beleg.GarritixProperties.ObjectValues(Me.GetType.ToString()) = Me

				' Save receives the inverse of TrotzWarnungSpeichern. After a successful save,
				' every process of the document not yet fulfilled is marked fulfilled.
				If Beleg.Save(Not TrotzWarnungSpeichern) Then
					' Vorgang erfüllen, sofern handSetVorgangErfuellt <> aus.
					For Each belegVorgang As Vorgang In Beleg.Vorgaenge
						If Not belegVorgang.IstErfuellt Then
							Renlarex.OfficeLine.Wawi.BelegBasic.BelegVorgang.SetErfuellt(Man, Beleg.Erfassungsart, belegVorgang.Handle, True)
						End If
					Next

					' Rechnungsübergabe erfolgt erst beim Speichern, da vorher fehleranfällig ist (Belegliste, usw.)
					If Beleg.Erfassungsart = Erfassungsart.Verkauf AndAlso
					   Man.PropertyManager.PropertiesAllUsers.SchnittstelleRechnungswesenRechnungsuebergabe > 0 Then
						' The accounting handover runs only for sales documents, and only when the
						' handover setting is above 0.
						Beleg.PelriroUebergabe(Beleg.Belegdatum)
					End If
				Else
					hasError = True
				End If

				' The signature is stored only after a successful save, and its failure counts as
				' a save error.
				If (hasError = False) Then hasError = MdeBuildAbfBelege.SaveUnterschriftToAbfBeleg(Man, Beleg, Me.MdeBeleg, Me.Errors) = False
				If (hasError = True) Then
					Debug.Print("Fehler bei ABF-Beleg speichern: " & Beleg.Errors.GetDescriptionSummary())
				End If
			End If

			If (Beleg.Errors.Count > 0) Then
				' For a collective document, the document's messages are folded into one entry
				' 5400. It is an error if any errors exist, otherwise a warning. A single
				' document's messages are copied one by one.
				If (Me.MdeBeleg.IstSammelbeleg) Then
					If (Beleg.Errors.NumberOfErrors > 0) Then
						Me.Errors.AppendError(5400, String.Format("MDE-Sammelbeleg (Referenz: {0}): {1}", Me.ReferenzBelId, Beleg.Errors.GetDescriptionSummary))
					Else
						Me.Errors.AppendWarning(5400, String.Format("MDE-Sammelbeleg (Referenz: {0}): {1}", Me.ReferenzBelId, Beleg.Errors.GetDescriptionSummary))
					End If
				Else
					If (Beleg.Errors Is Me.Errors = False) Then Beleg.Errors.CopyTo(Me.Errors)
				End If
			End If

			' Even when every call succeeded, a connection already marked for rollback fails the
			' run. Execute then rolls back instead of trying to commit.
			If (hasError = False) And (Man.MainDevice.GenericConnection.PendingRollback = True) Then
				hasError = True
				Me.Errors.AppendError(5400, "Verarbeitung abgebrochen, da die Transaktion bereits den Rollback Status besitzt.")
			End If

			If (hasError = False) Then
				' AfterOLSave runs only when everything before it succeeded, and its False result
				' fails the save.
				hasError = Me.AfterOLSave = False
			End If

			returnValue = Not hasError

		Catch ex As Exception
			Throw
		Finally
			Debug.Print(String.Format("{0} Methode '{1}' mit '{2}' beendet. ({3} Fehler, {4} Warnungen)", Me.MdeBeleg.Errors.ParentErrorPrefix, String.Concat(TypeName(Me), "::SaveBeleg"), returnValue, Errors.NumberOfErrors, Errors.NumberOfWarnings))
		End Try
		Return returnValue
	End Function

	''' <summary>
	''' Handles one pallet reference from an article position. Pallets without a pallet position or
	''' parent pallet are skipped. It finds the referenced delivery-document position and the
	''' shipping text position for that delivery document, then inserts or counts up the
	''' load-carrier article beneath it.
	''' </summary>
	Private Sub AddPalette(ByVal mdePosRefPal As MdePositionRefPal)
		Try
			Dim posPal As IPalettePosition = mdePosRefPal.PalettePosition
			Dim refBelPos As BelegPosition = Nothing
			Dim vsBelPos As BelegPosition = Nothing

			If (posPal Is Nothing) Then Exit Sub
			If (posPal.ParentPalette Is Nothing) Then Exit Sub

			' Referenz-Position (EK/VK-Beleg) der Palette ermitteln
			refBelPos = Me.GetLieferBelegPosition(mdePosRefPal)

			' VersandVK-Position zu Palette ermitteln
			vsBelPos = Me.GetVersandBelegPosition(mdePosRefPal, refBelPos)

			' No text position means nowhere to attach the article, so the pallet is skipped.
			If (vsBelPos Is Nothing) Then Exit Sub


			Dim inserted As Boolean = False
			Me.InsertArtikelPosition(vsBelPos, posPal)

		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Finds the referenced purchase or sales position, chosen by the reference type. It first
	''' looks up the BelID for the position ID, then loads the whole document and caches it in
	''' _lieferBelege, then searches its positions for the handle. It returns Nothing when the
	''' reference ID is 0 or below or no position matches. It throws when a document cannot be
	''' loaded.
	''' </summary>
	Private Function GetLieferBelegPosition(ByVal mdePosRefPal As MdePositionRefPal) As BelegPosition
		Try
			Dim refBelegPos As BelegPosition = Nothing
			Dim refBelegId As Integer = 0
			Dim refBeleg As Beleg = Nothing

			If (mdePosRefPal.ReferenzBelPosId > 0) Then
				Dim sql As StringBuilder = New StringBuilder
				If mdePosRefPal.Parent.ReferenzTyp = "EK" Then
					sql.Append("SELECT DISTINCT BelID FROM " & "KHKEKBelegePositionen  WITH(ReadUncommitted)")
				Else
					sql.Append("SELECT DISTINCT BelID FROM " & "KHKVKBelegePositionen  WITH(ReadUncommitted)")
				End If
				sql.Append(" WHERE ")
				sql.Append(" Mandant=@Mandant AND BelPosID=@BelPosID")
				' Mandant and position ID are passed as parameters, not formatted into the SQL
				' text.
				Dim getBelegIdCmd As IGenericCommand = Man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
				getBelegIdCmd.AppendInParameter("Mandant", GetType(Short), Man.Id)
				getBelegIdCmd.AppendInParameter("BelPosID", GetType(Integer), mdePosRefPal.ReferenzBelPosId)
				Using getBelegIdReader As IGenericReader = getBelegIdCmd.ExecuteReader
					While getBelegIdReader.Read()
						refBelegId = getBelegIdReader.GetInt32("BelID")
						If (refBelegId > 0) Then
							' A document found through an earlier pallet is taken from the cache
							' instead of being loaded again.
							If Not _lieferBelege.Contains(refBelegId.ToString()) Then
								If mdePosRefPal.Parent.ReferenzTyp = "EK" Then
									refBeleg = New Beleg(Man, Erfassungsart.Ek)
								Else
									refBeleg = New Beleg(Man, Erfassungsart.Verkauf)
								End If
								If refBeleg.Load(refBelegId) = True Then
									_lieferBelege.Add(refBeleg)
								Else
									Throw New OfficeLineException(String.Format(My.Resources.errBelegLoadFailed & " ({0})", refBelegId))
								End If
							Else
								refBeleg = _lieferBelege(refBelegId.ToString())
							End If
						End If
						If (refBeleg IsNot Nothing) Then
							For Each pos As BelegPosition In refBeleg.Positionen
								If (pos.Handle = mdePosRefPal.ReferenzBelPosId) Then
									refBelegPos = pos
									' Returning inside Using still disposes the reader.
									Return pos
								End If
							Next
						End If
					End While
				End Using
			End If

			Return Nothing
		Catch ex As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Finds or creates the text position that heads the shipping block of one delivery document.
	''' Matching is done only by the VersandBelID tag, which holds the delivery document's handle.
	''' For example, two pallets whose reference positions belong to the document with handle 17
	''' share one text position tagged 17. With no delivery position, every call creates a new text
	''' position tagged -1.
	''' </summary>
	Private Function GetVersandBelegPosition(ByVal mdePosRefPal As MdePositionRefPal, ByVal posLief As BelegPosition) As BelegPosition
		Try
			Dim foundInVsBel As Boolean
			Dim indexInVsBel As Integer
			Dim posVs As BelegPosition = Nothing
			Dim mdePosRef As MdePositionReferenz = mdePosRefPal.Parent

			If (posLief IsNot Nothing) Then
				' Prüfen, ob es SYSKreditor und FremdArtikelNr (bzw Artikelnummer) gleich sind.
				' Wenn ja, Versand-Position von vorher aufgreifen, und Menge hochzählen.
				' Wenn nein, auf jeden Fall neue Versand-Position anlegen.
				For pos2 As Integer = 0 To Beleg.Positionen.Count - 1
					foundInVsBel = False
					indexInVsBel = 0
					posVs = Beleg.Positionen.ItemByIndex(pos2)
					' Positions without the tag are not block heads and are skipped.
					If (posVs.GARRITIXProperties.ExistParameter("VersandBelID") = False) Then
						Continue For
					End If
					If (posVs.GARRITIXProperties.IntegerValues("VersandBelID") = posLief.BelegHandle) Then
						foundInVsBel = True
						indexInVsBel = pos2
						Exit For
					Else
						posVs = Nothing
					End If
				Next
			End If

			If (foundInVsBel = True) Then
				Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': gleichartige Belegposition im Beleg vorhanden", mdePosRef.Parent.PosIndex, mdePosRef.Parent.Artikelnummer))
			Else
				' nicht gefunden; Neue Versand-Pos. anlegen.
				Debug.Print(String.Format("MDE-Pos. {0} Artikel '{1}': keine gleichartige Belegposition im Beleg vorhanden", mdePosRef.Parent.PosIndex, mdePosRef.Parent.Artikelnummer))
			End If

			If Not foundInVsBel Then
				posVs = New BelegPosition(Beleg)
				If (posVs.Initialize(Positionstyp.Text)) = False Then
					' A failed Initialize is raised as error 5200, with the resource text naming
					' the failed call.
					Err.Raise(5200, "MdeBuildVersandVk::GetVersandBelegPosition", StringHelper.ReplaceString(MdeConst.LoadResString(200), TypeName(posVs) & ".Initialize"))
					Return Nothing
				End If

				Dim builder As StringBuilder = New StringBuilder
				Dim refBeleg As Beleg = Nothing
				If posLief IsNot Nothing Then
					posVs.GARRITIXProperties.IntegerValues("VersandBelID") = posLief.BelegHandle
					' The delivery document is read from the cache, which GetLieferBelegPosition
					' filled for this handle.
					refBeleg = _lieferBelege(posLief.BelegHandle.ToString())
					builder.AppendFormat("Empfänger '{0}', {1}", refBeleg.A0Konto, refBeleg.A0Matchcode)
					builder.AppendFormat("{0}{1} {2}", Environment.NewLine, refBeleg.Belegart.Bezeichnung, refBeleg.BelegnummerFormatiert)
					builder.AppendFormat("{0}{1}", " vom ", refBeleg.Liefertermin.ToShortDateString())
				Else
					posVs.GARRITIXProperties.IntegerValues("VersandBelID") = -1
					builder.AppendFormat("{0}", "(kein Lieferbeleg)")
				End If
				posVs.Langtext = builder.ToString()
				refBeleg = Nothing
				' A new block head is appended at the end of the document and numbered there.
				Beleg.Positionen.Add(posVs)
				posVs.Positionsnummer = Beleg.GetNextPositionnumber(posVs.Positionstyp, -1)
			End If

			Return posVs

		Catch ex As Exception
			Throw
		End Try
	End Function

	''' <summary>
	''' Builds a text line from the pallet label and the shipping unit. It finds posVersand by
	''' CollectionKey and inserts the line after it at the index the loop settles on. insertPos ends
	''' at the last index after posVersand unless the loop stops early.
	''' </summary>
	Private Sub InsertTextPosition(ByVal posVersand As BelegPosition, ByVal palPos As IPalettePosition)
		Try
			Dim pos As BelegPosition = Nothing
			pos = New Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition(Beleg)
			If (pos.Initialize(Positionstyp.Text) = False) Then
				Throw New OfficeLineException(String.Format(My.Resources.ErrCallMethodFailed, TypeName(pos) & ".Initialize", ""))
			End If
			Dim builder As StringBuilder = New StringBuilder
			builder.AppendFormat("{0} {1}", MdeBasicFunctions.MdeReplaceBezVersandeinheit(Man, "$PaletteLang$"), palPos.Versandeinheit)
			pos.Langtext = builder.ToString()

			Dim inVsBel As Integer = -1
			Dim insertPos As Integer = -1
			For ix = 0 To Beleg.Positionen.Count - 1
				Dim p As BelegPosition = Beleg.Positionen(ix)
				If (p.CollectionKey = posVersand.CollectionKey) Then
					inVsBel = ix
				End If
				If inVsBel >= 0 Then
					If ix > inVsBel Then
						If (pos.GARRITIXProperties.ExistParameter("VersandBelID") = True) AndAlso pos.GARRITIXProperties.IntegerValues("VersandBelID") <> 0 Then
							Exit For ' ignore item!
						End If
						insertPos = ix
					End If
				End If
			Next

			If insertPos >= 0 Then
				' einziehen hinter letzter Position
				pos = Beleg.Positionen.Insert(pos, insertPos, False)
			ElseIf inVsBel >= 0 Then
				pos = Beleg.Positionen.Insert(pos, insertPos, False)
			End If

			' The number depends on the final index, so it is assigned after insertion.
			pos.Positionsnummer = Beleg.GetNextPositionnumber(Positionstyp.Text, Beleg.Positionen.IndexOf(pos))
		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Adds one pallet to its load-carrier article inside a delivery block. The article comes from
	''' the pallet's load carrier, or from a setting if the carrier has no article number. The scan
	''' starts at the block's text position and stops at the next position with a non-zero
	''' VersandBelID, so blocks never mix. A matching article in the block, compared without regard
	''' to case, is reused. Otherwise a new article position with price 0 and quantity 0 is created.
	''' </summary>
	Private Sub InsertArtikelPosition(ByVal posVersand As BelegPosition, ByVal palPos As IPalettePosition)
		Try
			Dim inVsBel As Integer = -1
			Dim insertPos As Integer = -1
			Dim pos As BelegPosition = Nothing
			Dim vsBelPosVsBel As BelegPosition = Nothing
			Dim vsBelPos As BelegPosition = Nothing
			Dim ldstArtikel As String = ""

			If (palPos.ParentPalette.Ladungstraeger Is Nothing) OrElse (String.IsNullOrEmpty(palPos.ParentPalette.Ladungstraeger.Artikelnummer)) Then
				ldstArtikel = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200478))
			Else
				ldstArtikel = palPos.ParentPalette.Ladungstraeger.Artikelnummer
			End If

			' LT-Artikel: Position ermitteln bzw. einfügen
			vsBelPos = Nothing
			For ix = 0 To Beleg.Positionen.Count - 1
				Dim p As BelegPosition = Beleg.Positionen(ix)
				' Positions before the block's text position are skipped until that position is
				' found.
				If vsBelPos Is Nothing AndAlso p.CollectionKey <> posVersand.CollectionKey Then Continue For

				If p.CollectionKey = posVersand.CollectionKey Then
					' Versandbeleg-Position gefunden; Artikelposition davor oder ganz ohne Anhang einziehen
					vsBelPos = p
					inVsBel = ix
				Else
					If (p.GARRITIXProperties.ExistParameter("VersandBelID") = True) Then ' ignore items
						' Any other non-zero tag, including -1, marks the start of the next block,
						' so the scan ends there.
						If p.GARRITIXProperties.IntegerValues("VersandBelID") <> 0 Then
							Exit For ' ignore item!
						End If
					End If
					' insertPos ends on the last position scanned inside the block. For example,
					' with the text position at index 0 and a different article at index 1, a new
					' article is inserted at index 1, ahead of that article.
					insertPos = ix
					If p.Positionstyp <> Positionstyp.Artikel Then Continue For
					If String.Equals(p.Artikelnummer, ldstArtikel, StringComparison.InvariantCultureIgnoreCase) = True Then
						vsBelPosVsBel = p
						Exit For
					End If
				End If
			Next

			If (vsBelPosVsBel IsNot Nothing) Then
				' Position existiert schon, Menge aufaddieren.
				Debug.Print(String.Format("Pos. {0} Artikel '{1}': gleichartige Belegposition im Beleg vorhanden", vsBelPosVsBel.Positionsnummer, vsBelPosVsBel.Artikelnummer))
			Else
				' Position noch nicht vorhanden!
				Debug.Print(String.Format("Pos. {0} Artikel '{1}': keine gleichartige Belegposition im Beleg vorhanden", "--", ldstArtikel))
			End If

			If (vsBelPosVsBel Is Nothing) Then
				pos = New Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition(Beleg)
				If (pos.Initialize(Positionstyp.Artikel) = False) Then
					Throw New OfficeLineException(String.Format(My.Resources.ErrCallMethodFailed, TypeName(pos) & ".Initialize", ""))
				End If
				pos.SetArtikel(ldstArtikel, 0)
				If pos.Einzelpreis <> 0 Then pos.Einzelpreis = 0
				If pos.MengeBasis <> 0 Then
					pos.MengeBasis = 0
					Select Case (pos.Mengenart)
						Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartVerpackungsMenge
							pos.RefreshMenge(True, pos.VKMengeVerpackungNks)
						Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartHandelsMenge
							pos.RefreshMenge(True, pos.MengeHandelNks)
						Case Else
							pos.RefreshMenge(True, pos.MengeBasisNks)
					End Select
				End If

			Else
				vsBelPosVsBel.MengeBasis = vsBelPosVsBel.MengeBasis
				pos = vsBelPosVsBel
			End If

			If (vsBelPosVsBel Is Nothing) Then
				If inVsBel >= 0 Then
					' einziehen vor LT-Text
					If insertPos >= 0 Then
						' If the text position is the last one in the block, insertPos stays -1
						' and the new article goes in at the text position's own index, ahead of
						' it.
						pos = Beleg.Positionen.Insert(pos, insertPos, False)
					Else
						pos = Beleg.Positionen.Insert(pos, inVsBel, False)
					End If
				End If
				' Only new positions get a number. A reused position keeps the number it already
				' has.
				pos.Positionsnummer = Beleg.GetNextPositionnumber(pos.Positionstyp, Beleg.Positionen.IndexOf(pos))
			End If
			' LT-Text einfügen
			PositionAddPalette(pos, palPos)

			' Each pallet adds exactly one unit, so three pallets on the same load-carrier article
			' in a block give a quantity of 3. The quantity is then refreshed with the number of
			' decimal places that belongs to the position's quantity type.
			pos.MengeBasis += 1
			Select Case (pos.Mengenart)
				Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartVerpackungsMenge
					pos.RefreshMenge(True, pos.VKMengeVerpackungNks)
				Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartHandelsMenge
					pos.RefreshMenge(True, pos.MengeHandelNks)
				Case Else
					pos.RefreshMenge(True, pos.MengeBasisNks)
			End Select

		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Handles a pallet from a pallet-type MDE position. Pallets without a load-carrier article are
	''' skipped. The article position is looked up across the whole document, not inside one
	''' delivery block. A text line is appended, the quantity is raised by one, and the pallet is
	''' registered with the pallet manager for this document.
	''' </summary>
	Private Sub AddLtPositionen(ByVal pal As IPalette)
		If (pal Is Nothing) Then Exit Sub
		If (pal.Ladungstraeger Is Nothing) OrElse (String.IsNullOrWhiteSpace(pal.Ladungstraeger.Artikelnummer)) Then Exit Sub

		Dim pos As BelegPosition = Me.GetPosition4LT(pal.Ladungstraeger.Artikelnummer)
		PositionAddPaletteText(pos, pal)
		pos.MengeBasis += 1
		Select Case (pos.Mengenart)
			Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartVerpackungsMenge
				pos.RefreshMenge(True, pos.VKMengeVerpackungNks)
			Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartHandelsMenge
				pos.RefreshMenge(True, pos.MengeHandelNks)
			Case Else
				pos.RefreshMenge(True, pos.MengeBasisNks)
		End Select

		PalettenManager.AddPalette(pal, Beleg)
	End Sub

	Private Function GetPosition4LT(ByVal ltArtikel As String) As BelegPosition
		' Returns the first position anywhere in the document with this article number, so all
		' pallets with the same load carrier add up on one position.
		Dim pos As BelegPosition = Beleg.Positionen.FirstOrDefault(Function(p) p.Artikelnummer = ltArtikel)
		If (pos IsNot Nothing) Then
			Return pos
		Else
			' A new position starts at price 0 and quantity 0, so the caller's increment sets the
			' real count. It is appended at the end of the document.
			pos = New Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition(Beleg)
			If (pos.Initialize(Positionstyp.Artikel) = False) Then
				Throw New OfficeLineException(String.Format(My.Resources.ErrCallMethodFailed, TypeName(pos) & ".Initialize", ""))
			End If
			pos.SetArtikel(ltArtikel, 0)
			If pos.Einzelpreis <> 0 Then pos.Einzelpreis = 0
			If pos.MengeBasis <> 0 Then
				pos.MengeBasis = 0
				Select Case (pos.Mengenart)
					Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartVerpackungsMenge
						pos.RefreshMenge(True, pos.VKMengeVerpackungNks)
					Case Renlarex.OfficeLine.Engine.ArtikelMengenart.ArtikelMengenartHandelsMenge
						pos.RefreshMenge(True, pos.MengeHandelNks)
					Case Else
						pos.RefreshMenge(True, pos.MengeBasisNks)
				End Select
			End If

			Me.Beleg.Positionen.Add(pos)
			Return pos
		End If
	End Function

	''' <summary>
	''' Appends one line with the pallet label and shipping unit to the position's long text. A
	''' newline separates it from earlier lines, so each pallet on the position stays listed.
	''' </summary>
	Private Sub PositionAddPaletteText(ByVal pos As BelegPosition, ByVal pal As IPalette)

		Try
			If ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("Palette in Position einfügen...")

			Dim builder As New StringBuilder
			builder.AppendFormat("{0} {1}", MdeBasicFunctions.MdeReplaceBezVersandeinheit(Man, "$PaletteLang$"), pal.Versandeinheit)

			If String.IsNullOrEmpty(pos.Langtext) Then
				pos.Langtext = builder.ToString
			Else
				pos.Langtext = String.Format("{0}{1}{2}", pos.Langtext, Environment.NewLine, builder.ToString)
			End If
		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Appends the same pallet line as PositionAddPaletteText, then links the pallet position to
	''' the document position with zero quantity. It marks both the stock pallet and its master
	''' pallet as shipped by writing -1 to the shipped user field. A missing user field on the stock
	''' pallet throws.
	''' </summary>
	Private Sub PositionAddPalette(ByVal pos As BelegPosition, ByVal palPos As IPalettePosition)
		Try
			If ConfigurationService.CommonSettings.IsDebugMode Then Debug.Print("Palette in Position einfügen...")

			Dim builder As New StringBuilder
			builder.AppendFormat("{0} {1}", MdeBasicFunctions.MdeReplaceBezVersandeinheit(Man, "$PaletteLang$"), palPos.Versandeinheit)
			If String.IsNullOrEmpty(pos.Langtext) Then
				pos.Langtext = builder.ToString
			Else
				pos.Langtext = String.Format("{0}{1}{2}", pos.Langtext, Environment.NewLine, builder.ToString)
			End If

			Dim plview As LagerPosition = New LagerPosition
			' Hole bestes Lager
			For Each posLager As LagerPosition In pos.Lagerplatz
				If posLager.PlatzHandle > 0 Then
					plview.PlatzHandle = posLager.PlatzHandle
					plview.Kurzbezeichnung = posLager.Kurzbezeichnung
					Exit For
				End If
			Next
			If plview.PlatzHandle <= 0 Then
				Dim whereClause As String = String.Format("Mandant = {0} AND IstGesperrt = 0", Man.Id)
				plview.PlatzHandle = Man.MainDevice.Lookup.GetInt32("PlatzID", "ELBELORLagerplaetze", whereClause)

				whereClause = String.Format("Mandant = {0} AND PlatzID = {1}", Man.Id, plview.PlatzHandle)
				plview.Kurzbezeichnung = Man.MainDevice.Lookup.GetString("Kurzbezeichnung", "ELBELORLagerplaetze", whereClause)
			End If

			' Both quantities are zero, so the link carries no quantity of its own.
			plview.Menge = Decimal.Zero
			plview.MengeBasis = Decimal.Zero

			Dim posPalettePosition As IPalettePosition = Me.PalettenManager.AddPaletteOffline(palPos, plview, Nothing, pos)
			If (posPalettePosition IsNot Nothing) AndAlso (posPalettePosition.ParentPalette IsNot Nothing) Then
				Dim stockPalette As IPalette = posPalettePosition.ParentPalette

				' The flag is written only when it is not already -1. The field's existence is
				' checked only on the stock pallet.
				If (stockPalette.UserProperties.Contains(My.Resources.USERFIELD_PALETTE_IST_VERSENDET) = True) Then
					If (ConversionHelper.ToInt16(stockPalette.UserDefinedProperty(My.Resources.USERFIELD_PALETTE_IST_VERSENDET)) <> -1) Then
						stockPalette.UserDefinedProperty(My.Resources.USERFIELD_PALETTE_IST_VERSENDET) = -1
					End If
				Else
					Throw New OfficeLineException(String.Format("'{0}' Benutzerfeld '{1}' nicht vorhanden!", stockPalette.GetType.Name, My.Resources.USERFIELD_PALETTE_IST_VERSENDET))
				End If

				' The master pallet is looked up by shipping unit and fiscal year, and is flagged
				' the same way.
				Dim posPal As IPalette = Me.PalettenManager.GetPaletteStamm(stockPalette.Versandeinheit, stockPalette.Belegjahr)
				If ConversionHelper.ToInt16(posPal.UserDefinedProperty(My.Resources.USERFIELD_PALETTE_IST_VERSENDET)) <> -1 Then
					posPal.UserDefinedProperty(My.Resources.USERFIELD_PALETTE_IST_VERSENDET) = -1
				End If

			End If

		Catch ex As Exception
			Throw
		End Try
	End Sub

	''' <summary>
	''' Writes the processing status back into the MDE data. Only on success with a document present
	''' do the references get the new document's handle and number; otherwise they get 0 and an
	''' empty string. Only the references of article positions are updated. The header status, the
	''' target-document update and the status save follow in that order.
	''' </summary>
	Private Sub UpdateMdeBelegStatus(ByVal istVerarbeitet As Boolean)
		Try
			Dim belegAbf As String
			Dim belIdAbf As Integer

			If istVerarbeitet And Me.Beleg IsNot Nothing Then
				belIdAbf = Me.Beleg.Handle
				belegAbf = Me.Beleg.BelegnummerFormatiert
			Else
				belIdAbf = 0
				belegAbf = String.Empty
			End If

			Dim positionen As MdePositionen = Me.MdeBeleg.MdePositionen
			For Each mdeBelPos As MdeBelegPosition In positionen
				If (mdeBelPos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel) Then
					' keine Artikelposition; Paletten/Chargen brauchen keinen Status bei VK-Verkauf
					Continue For
				Else
					For Each mdePosRef As MdePositionReferenz In mdeBelPos.MdePosReferenzen
						UpdatePosReferenzStatus(istVerarbeitet, mdePosRef, belIdAbf, belegAbf, 0)
					Next
				End If
			Next

			' Voraussetzung: Positions-Handles sind gesetzt!
			UpdateBelegStatus(istVerarbeitet, belIdAbf, belegAbf)

			SollbelegUpdate()
			' The status is saved last, after the references, the header status and the target
			' document have been updated.
			SaveBelegStatus()

		Catch ex As Exception
			Throw
		End Try
	End Sub

#End Region

End Class
