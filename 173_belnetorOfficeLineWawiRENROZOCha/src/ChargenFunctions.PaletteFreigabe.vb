' Handles sample-label print jobs for a charge and the release state of a pallet, keyed by
' shipping unit and document year. ProbenEtikett fills in printer, report, label count and preview
' from its arguments, the article table and mandant properties, then inserts a print job and
' stores the returned job id. The three pallet methods change special releases, blocking reasons
' and the overall release status. PaletteFreigeben calls PaletteSperrgrundAendern and
' PaletteSonderfreigabeAendern, and PaletteSperrgrundAendern calls PaletteSonderfreigabeAendern;
' each nested call passes useOwnTrans False and validateLicense False, so it runs inside the
' caller's transaction without a second license check. Each pallet method needs either a shipping
' unit or a guid that is mapped to the key, and reports changed records through countUpdated.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.abaConst
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Shared
Partial Public Class ChargenFunctions

	''' <summary>
	'''     Legt einen Etikettendruck für eine Charge an.
	'''     Wenn drucker / bericht/ anzahlEtiketten nothing oder 0 sind, werden die Werte aus dem Artikelstamm geholt.
	''' </summary>
	Public Shared Function ProbenEtikett( _
	 ByVal man As Mandant, _
	 ByVal artikel As String, _
	 ByVal auspraegungId As Integer, _
	 ByVal charge As String, _
	 ByVal drucker As String, _
	 ByVal bericht As String, _
	 ByVal anzahlEtiketten As Int16, _
	 ByVal preview As Boolean, _
	 ByVal previewManuellGesetzt As Boolean, _
	 ByVal errors As ApplicationStateInfo) As ChargeDruck

		' The local copies start from the arguments and are overwritten below only where an
		' argument is empty or not positive. The arguments themselves stay untouched, so the later
		' checks can still tell whether the caller supplied a value.
		Dim _drucker As String = drucker
		Dim _bericht As String = bericht
		Dim _anzahl As Int16 = anzahlEtiketten
		Dim _preview As Boolean
		' When the caller has not set preview explicitly, the preview argument is ignored and
		' _preview comes from the mandant property below.
		If previewManuellGesetzt Then
			_preview = preview
		End If

		TraceLog().Information(String.Format(My.Resources.TraceLogChargenDruckSaveStart, artikel, charge))

		' First fallback is the mandant property setting; the article table lookup further down
		' may still replace it.
		If String.IsNullOrEmpty(drucker) Then
			_drucker = ConversionHelper.ToString(man.PropertyManager.GetValue(250203801, ""))
		End If

		If String.IsNullOrEmpty(bericht) Then
			_bericht = ConversionHelper.ToString(man.PropertyManager.GetValue(250203802, ""))
		End If
		If anzahlEtiketten <= 0 Then
			_anzahl = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203803, 0))
		End If
		If Not previewManuellGesetzt Then
			_preview = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203800, 0))
		End If

		' The article number goes through SqlStrings.ToSqlString before it is placed in the
		' filter, while the mandant id is inserted as a number.
		Dim strWhere As String = String.Format(" Mandant = {0} AND Artikelnummer = {1}", _
		 man.Id, _
		 SqlStrings.ToSqlString(artikel))

		' Second fallback, applied after the property: a non-empty article column wins over the
		' property. Example: with an empty printer argument, property 'P1' and article column
		' 'P2', the result is 'P2'; an empty article column keeps 'P1'.
		If String.IsNullOrEmpty(drucker) Then
			Dim strDrucker As String = _
			 ConversionHelper.ToString( _
			  CType(man.MainDevice, GenericDevice).Lookup.GetValue("USER_ProbenetikettDrucker", _
			   "ELBELORArtikel", strWhere, ""))
			If strDrucker <> "" Then _drucker = strDrucker
		End If

		If String.IsNullOrEmpty(bericht) Then
			Dim strBericht As String = _
			 ConversionHelper.ToString( _
			  CType(man.MainDevice, GenericDevice).Lookup.GetValue("USER_ProbenetikettBericht", _
			   "ELBELORArtikel", strWhere, ""))
			If strBericht <> "" Then _bericht = strBericht
		End If

		' The count column is read as a string and converted only when it is non-empty, so an
		' article without a count keeps the property value.
		If anzahlEtiketten <= 0 Then
			Dim strAnzahl As String = _
			  ConversionHelper.ToString( _
			   CType(man.MainDevice, GenericDevice).Lookup.GetValue("USER_ProbenetikettAnzahl", _
				"ELBELORArtikel", strWhere, ""))
			If strAnzahl <> "" Then _anzahl = ConversionHelper.ToInt16(strAnzahl)
		End If

		Dim result As New ChargeDruck(man, artikel, auspraegungId, charge, _
		 _drucker, _bericht, _anzahl, _preview)

		TraceLog().Information(String.Format(My.Resources.TraceLogChargenDruckDetails, result.Artikelnummer, result.Charge, _drucker, _bericht, _anzahl))

		' Without a report no print job is written, and a count below one also returns the object
		' without a job; in both cases no job id is set.
		If Not String.IsNullOrEmpty(_bericht) Then
			If _anzahl < 1 Then
				Return result
			End If
			Try
				' If the insert returns several rows, each row overwrites the job id, so the last
				' row's DruckJobID is kept.
				Using Reader As IGenericReader = _
				 RVBBasicSql.ChargenSerienNrDruckInsertCommand( _
				 man, result, result.Charge, result.Kennzeichen).ExecuteReader
					While Reader.Read
						result.setDruckJobID(Reader.GetInt32("DruckJobID"))
					End While
				End Using

				TraceLog().Information(String.Format(My.Resources.TraceLogChargenDruckSaveEnde, result.Artikelnummer, result.Charge))
			Catch ex As Exception
				BasicFunctions.LogError(ex, errors)
				Return Nothing
			End Try
		End If
		Return result

	End Function

	Public Shared Sub PaletteSonderfreigabeAendern(ByVal man As Mandant,
				ByVal aktiv As Boolean,
				ByVal sonderfreigabe As Integer,
				ByVal sonderfreigabeBezeichnung As String,
				ByVal istChargenFreigabe As Boolean,
				ByVal validateLicense As Boolean,
				ByVal errors As ApplicationStateInfo,
				ByVal versandeinheit As String,
				ByVal belegjahr As Int16,
				Optional ByVal guid As String = "",
				Optional ByVal useOwnTrans As Boolean = True,
				Optional ByRef countUpdated As Integer = 0)

		Dim transStarted As Boolean
		Dim cuser As String = man.Benutzer.Name

		Dim currentDate As Date = Date.Now
		Dim freigabeStatus As abaEnum.abaFREIGABE_STATUS
		Dim palettenSonderfreigabeExists As Boolean
		Dim reader As IGenericReader = Nothing

		' The pallet key comes either from versandeinheit or from guid; with both empty there is
		' nothing to resolve.
		If Info.IsNullOrEmpty(guid) And Info.IsNullOrEmpty(versandeinheit) Then
			Throw New ArgumentNullException("Versandeinheit")
		End If

		Try
			If errors Is Nothing Then errors = New ApplicationStateInfo

			' Nested calls from the other pallet methods pass validateLicense False, so the check
			' runs once per top-level call.
			If validateLicense = True Then
				If LizenzPruefungChargenFreigabe(man, eSECURITY_APPS.ChargenFreigaben _
					, BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.NLS_Err_PalListeSonderfreigabeAendern), errors) = False Then
					Return
				End If
			End If

			' License and permission failures return before any transaction is opened; the caller
			' learns the reason through errors.
			If HatBerechtigungPaletteSonderfreigabenAendern(man, aktiv, errors) = False Then
				Return
			End If

			Dim sonderfreigabeCount0 As Integer
			Dim sonderfreigabeCount1 As Integer
			' versandeinheit and belegjahr are filled from the guid here, and everything below
			' uses only this key.
			If Info.IsNullOrEmpty(versandeinheit) Then
				BasicFunctions.PaletteGUID2Key(man, guid, versandeinheit, belegjahr)
			End If

			' With useOwnTrans False the method joins the caller's open transaction and neither
			' commits nor rolls back.
			If useOwnTrans Then
				CType(man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
				transStarted = True
			End If

			' The counts taken before and after the change give countUpdated.
			sonderfreigabeCount0 = PalettenFreigabeDataProvider.PaletteCountSonderfreigaben(man, versandeinheit, belegjahr)
			If aktiv = True Then
				Dim sperrgrundCount As Integer = PalettenFreigabeDataProvider.PaletteCountSperrgruende(man, versandeinheit, belegjahr)
				' A special release cannot be activated while blocking reasons exist. This early
				' return leaves transStarted set, so Finally rolls the transaction back.
				If sperrgrundCount > 0 Then
					errors.AppendError(5106, BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.NLS_Err_PalSonderfreigabeAktiveSperrgruende))
					Return
				End If

				Dim palettenModified As Boolean = False
			End If

			' Deactivating a special release that does not exist runs no command, while activating
			' always runs the set command.
			palettenSonderfreigabeExists = PalettenFreigabeDataProvider.PalettenSonderfreigabeExists(man, versandeinheit, belegjahr, sonderfreigabe)
			If palettenSonderfreigabeExists Or aktiv = True Then
				Dim namedValues As List(Of IGenericCommand)
				namedValues = PalettenFreigabeDataProvider.PaletteSonderfreigabeSetzenCommand(man, versandeinheit, belegjahr, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, currentDate)
				namedValues.ForEach(Sub(n) n.ExecuteNonQuery())
			End If

			freigabeStatus = PalettenFreigabeDataProvider.GetPalettenFreigabeStatus(man, versandeinheit, belegjahr)

			If aktiv = True Then
				Dim update As Boolean = False
				' Pallets already in one of these two states are not released again.
				Dim skipStatusList As List(Of abaEnum.abaFREIGABE_STATUS) = New List(Of abaEnum.abaFREIGABE_STATUS) From {abaEnum.abaFREIGABE_STATUS.Fuer_Weiterverarbeitung_zugelassen, abaEnum.abaFREIGABE_STATUS.Freigegebener_Bestand}
				If skipStatusList.Contains(freigabeStatus) = False Then
					' For a charge release, a locked pallet stays locked; outside a charge
					' release, any status not in the skip list is released.
					If istChargenFreigabe = True Then
						If freigabeStatus <> abaEnum.abaFREIGABE_STATUS.Gesperrter_Bestand Then update = True
					Else
						update = True
					End If

					If update = True Then
						Dim namedValues As List(Of IGenericCommand)
						namedValues = PalettenFreigabeDataProvider.PaletteFreigebenCommand(man, versandeinheit, belegjahr, currentDate)
						namedValues.ForEach(Sub(n) n.ExecuteNonQuery())
					End If
				End If
			End If
			sonderfreigabeCount1 = PalettenFreigabeDataProvider.PaletteCountSonderfreigaben(man, versandeinheit, belegjahr)

			' Abs turns a removal into a positive count: 2 before and 1 after gives 1.
			countUpdated = System.Math.Abs(sonderfreigabeCount1 - sonderfreigabeCount0)

			If transStarted Then
				CType(man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
				transStarted = False
			End If
		Catch ex As Exception
			BasicFunctions.LogError(ex, errors)
			Throw
		Finally
			If transStarted Then
				CType(man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
				transStarted = False
			End If
		End Try
	End Sub

	''' <summary>
	''' Setzen oder löschen eines Sperrgrundes in Palettenfreigaben.
	''' In Palettenfreigaben die Sperrgründe setzen
	''' und ggf den Status ändern.
	''' </summary>
	Public Shared Sub PaletteSperrgrundAendern(ByVal man As Mandant,
				ByVal freigabe As Boolean,
				ByVal sperrgrund As Integer,
				ByVal sperrgrundBezeichnung As String,
				ByVal massnahme As String,
				ByVal kommentar As String,
				ByVal sendEmail As Boolean,
				ByVal istChargenFreigabe As Boolean,
				ByVal validateLicense As Boolean,
				ByVal errors As ApplicationStateInfo,
				ByVal versandeinheit As String,
				ByVal belegjahr As Int16,
				Optional ByVal guid As String = "",
				Optional ByVal useOwnTrans As Boolean = True,
				Optional ByRef countUpdated As Integer = 0)

		Dim transStarted As Boolean
		Dim cuser As String = man.Benutzer.Name
		Dim currentDate As Date = Date.Now
		Dim freigabeStatus As abaEnum.abaFREIGABE_STATUS
		Dim palettenSonderfreigabeExists As Boolean
		Dim reader As IGenericReader = Nothing

		If Info.IsNullOrEmpty(guid) And Info.IsNullOrEmpty(versandeinheit) Then
			Throw New ArgumentNullException("Versandeinheit")
		End If

		Try
			If errors Is Nothing Then errors = New ApplicationStateInfo

			If validateLicense = True Then
				If LizenzPruefungChargenFreigabe(man, eSECURITY_APPS.ChargenFreigaben _
					, BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.NLS_Err_PalListeSperrungAendern), errors) = False Then
					Return
				End If
			End If

			' The permission check is given the direction of the change, release or block.
			If HatBerechtigungPaletteSperrgrundAendern(man, freigabe, errors) = False Then
				Return
			End If

			Dim sperrgrundCount0 As Integer
			Dim sperrgrundCount1 As Integer
			Dim sonderfreigabeCount As Integer
			If Info.IsNullOrEmpty(versandeinheit) Then
				BasicFunctions.PaletteGUID2Key(man, guid, versandeinheit, belegjahr)
			End If

			If useOwnTrans Then
				CType(man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
				transStarted = True
			End If

			sperrgrundCount0 = PalettenFreigabeDataProvider.PaletteCountSperrgruende(man, versandeinheit, belegjahr)

			' Setting a blocking reason first deactivates each special release of the pallet. Each
			' one goes through a nested call that shares this transaction, and their change counts
			' are summed.
			If freigabe = False Then
				sonderfreigabeCount = 0

				reader = PalettenFreigabeDataProvider.getPalettenSonderfreigabenReader(man, versandeinheit, belegjahr)
				While reader.Read
					Dim sonderfreigabeCountSingle As Integer = 0
					PaletteSonderfreigabeAendern(man, False, reader.GetInt32("Sonderfreigabe"), "", istChargenFreigabe, False, errors, versandeinheit, belegjahr, "", False, sonderfreigabeCountSingle)
					sonderfreigabeCount += sonderfreigabeCountSingle
				End While
				Bfct.DisposeReader(reader)

				countUpdated += sonderfreigabeCount
			End If

			' This existence flag is reused for the blocking reason. Releasing a reason that does
			' not exist runs no command; setting one always runs it, with Not freigabe as the
			' active flag.
			palettenSonderfreigabeExists = PalettenFreigabeDataProvider.PalettenSperrgrundExists(man, versandeinheit, belegjahr, sperrgrund)
			If palettenSonderfreigabeExists Or freigabe = False Then
				Dim namedValues As List(Of IGenericCommand)
				namedValues = PalettenFreigabeDataProvider.PaletteSperrgrundSetzenCommand(man, versandeinheit, belegjahr, Not freigabe, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, currentDate)
				namedValues.ForEach(Sub(n) n.ExecuteNonQuery())
			End If

			freigabeStatus = PalettenFreigabeDataProvider.GetPalettenFreigabeStatus(man, versandeinheit, belegjahr)

			' After a release, once no blocking reason remains, the pallet status takes the
			' release status of the first article and charge read from the pallet. It is written
			' only when it differs from the current pallet status.
			If freigabe = True Then
				palettenSonderfreigabeExists = PalettenFreigabeDataProvider.PaletteCountSperrgruende(man, versandeinheit, belegjahr) > 0
				If palettenSonderfreigabeExists = False Then
					reader = PalettenFreigabeDataProvider.PaletteGetArtikelChargeSingleReader(man, versandeinheit, belegjahr)
					If reader.Read Then
						Dim freigabeStatusSingle As abaEnum.abaFREIGABE_STATUS
						freigabeStatusSingle = ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, reader.GetString("Artikelnummer") _
							, reader.GetInt32("AuspraegungID"), reader.GetString("Charge"))
						If freigabeStatusSingle <> freigabeStatus Then
							Dim namedValues As List(Of IGenericCommand)
							namedValues = PalettenFreigabeDataProvider.PaletteFreigabestatusSetzenCommand(man, versandeinheit, belegjahr, sperrgrund, currentDate, freigabeStatusSingle)
							namedValues.ForEach(Sub(n) n.ExecuteNonQuery())
						End If
					End If
					Bfct.DisposeReader(reader)
				End If
			Else
				Dim vorigesSperrgrund As Integer = 0
				vorigesSperrgrund = PalettenFreigabeDataProvider.GetPalettenSperrgrund(man, versandeinheit, belegjahr)

				' The lock command is skipped only when the pallet is already locked with this
				' same reason. Example: locked with reason 7 and new reason 7 runs no command; new
				' reason 8 runs it.
				If Not freigabeStatus = abaEnum.abaFREIGABE_STATUS.Gesperrter_Bestand _
					Or Not vorigesSperrgrund = sperrgrund Then

					Dim namedValues As List(Of IGenericCommand)
					namedValues = PalettenFreigabeDataProvider.PaletteSperrenCommand(man, versandeinheit, belegjahr, sperrgrund)
					namedValues.ForEach(Sub(n) n.ExecuteNonQuery())
				End If
			End If

			sperrgrundCount1 = PalettenFreigabeDataProvider.PaletteCountSperrgruende(man, versandeinheit, belegjahr)
			' The count is the deactivated special releases plus the net change in blocking
			' reasons. For example, 1 before and 0 after gives 1.
			countUpdated = sonderfreigabeCount + System.Math.Abs(sperrgrundCount1 - sperrgrundCount0)

			If transStarted Then
				CType(man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
				transStarted = False
			End If

		Catch ex As Exception
			BasicFunctions.LogError(ex, errors)
			Throw
		Finally
			' The reader is disposed again here so it is also released when an exception leaves a
			' loop early.
			Bfct.DisposeReader(reader)
			If transStarted Then
				CType(man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
				transStarted = False
			End If
		End Try
	End Sub

	''' <summary>
	''' Freigabe einer einzelnen Palette durchführen, unter Berücksichtigung ob noch Sperrgründe aktiv sind.
	''' Wenn Status einzelne Palette freigegeben ist, alle gesetzten Sonderfreigaben deaktivieren.
	''' </summary>
	''' <param name="countUpdated">Die Anzahl der geänderten Datensaetze zurückgeben.</param>
	Public Shared Sub PaletteFreigeben(ByVal man As Mandant,
				ByVal istChargenFreigabe As Boolean,
				ByVal validateLicense As Boolean,
				ByVal errors As ApplicationStateInfo,
			   Optional ByVal versandeinheit As String = "",
			   Optional ByVal belegjahr As Int16 = Nothing,
			   Optional ByVal guid As String = "",
			   Optional ByRef useOwnTrans As Boolean = True,
			   Optional ByRef countUpdated As Integer = 0)

		Dim transStarted As Boolean
		Dim reader As IGenericReader = Nothing
		Dim count As Integer
		Dim singleCount As Integer

		Dim cuser As String = man.Benutzer.Name
		Dim currentDate As Date = Date.Now
		Dim freigabeStatus As abaEnum.abaFREIGABE_STATUS
		Dim doUpdate As Boolean = False

		If Info.IsNullOrEmpty(guid) And Info.IsNullOrEmpty(versandeinheit) Then
			Throw New ArgumentNullException("Versandeinheit")
		End If

		Try
			If errors Is Nothing Then errors = New ApplicationStateInfo

			If validateLicense = True Then
				If LizenzPruefungChargenFreigabe(man, eSECURITY_APPS.ChargenFreigaben _
				  , BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, My.Resources.NLS_Err_PalListeFreigebenAllePaletten), errors) = False Then
					Return
				End If
			End If

			' belegjahr defaults to 0 and is replaced by the guid lookup whenever versandeinheit
			' is empty.
			If Info.IsNullOrEmpty(versandeinheit) Then
				BasicFunctions.PaletteGUID2Key(man, guid, versandeinheit, belegjahr)
			End If

			If useOwnTrans Then
				CType(man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
				transStarted = True
			End If

			' Outside a charge release, each blocking reason is released and then each special
			' release is deactivated, all in nested calls inside this transaction. countUpdated
			' adds to whatever value the caller passed in.
			If istChargenFreigabe = False Then
				count = 0
				reader = PalettenFreigabeDataProvider.getPalettenSperrgruendeReader(man, versandeinheit, belegjahr)
				While reader.Read
					singleCount = 0
					PaletteSperrgrundAendern(man, True, reader.GetInt32("Sperrgrund"), "", "", "", False, istChargenFreigabe, False, errors, versandeinheit, belegjahr, "", False, singleCount)
					count = count + singleCount
				End While
				Bfct.DisposeReader(reader)
				countUpdated += count

				count = 0
				reader = PalettenFreigabeDataProvider.getPalettenSonderfreigabenReader(man, versandeinheit, belegjahr)
				While reader.Read
					singleCount = 0
					PaletteSonderfreigabeAendern(man, False, reader.GetInt32("Sonderfreigabe"), "", istChargenFreigabe, False, errors, versandeinheit, belegjahr, "", False, singleCount)
					count = count + singleCount
				End While
				Bfct.DisposeReader(reader)
				countUpdated += count
			End If

			doUpdate = False

			freigabeStatus = PalettenFreigabeDataProvider.GetPalettenFreigabeStatus(man, versandeinheit, belegjahr)

			' Only the status Fuer_Weiterverarbeitung_zugelassen prevents a new release here,
			' unlike PaletteSonderfreigabeAendern, which also skips Freigegebener_Bestand. For a
			' charge release, remaining blocking reasons also prevent it.
			If freigabeStatus <> abaEnum.abaFREIGABE_STATUS.Fuer_Weiterverarbeitung_zugelassen Then
				If istChargenFreigabe = True Then
					If PalettenFreigabeDataProvider.PaletteCountSperrgruende(man, versandeinheit, belegjahr) = 0 Then
						doUpdate = True
					Else
						doUpdate = False
					End If
				Else
					doUpdate = True
				End If
			End If

			If doUpdate = True Then
				Dim namedValues As List(Of IGenericCommand)
				namedValues = PalettenFreigabeDataProvider.PaletteFreigebenCommand(man, versandeinheit, belegjahr, currentDate)
				namedValues.ForEach(Sub(n) n.ExecuteNonQuery())
				' The release itself counts as one change only while countUpdated is still 0. For
				' example, 3 removed reasons leave countUpdated at 3.
				If countUpdated = 0 Then countUpdated += 1
			End If

			If transStarted = True Then
				CType(man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
				transStarted = False
			End If

		Catch ex As Exception
			BasicFunctions.LogError(ex, errors)
			Throw
		Finally
			Bfct.DisposeReader(reader)
			If transStarted Then
				CType(man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
				transStarted = False
			End If
		End Try
	End Sub

End Class
