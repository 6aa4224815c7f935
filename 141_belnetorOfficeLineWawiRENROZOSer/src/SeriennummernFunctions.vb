' Creates, looks up and maintains serial numbers per article and variant, together with their
' release state and the pallets that reference them. The create, insert and generate methods all
' pass into CreateSeriennummernItemIntern. It gets a number from CreateSeriennummerNumerischeRegel
' or from the create GARRITIX, checks it, sets the release status and, when saving, stores it
' between the BeforeSave and AfterSave GARRITIX runs. CurrentSeriennummer and
' ArtikelSetSeriennummer find the latest stored number through CurrentSeriennummerIntern and
' either reuse it or create a new one. The release, lock and special-release methods check license
' and permissions first, then change the serial number and its pallets. They call one another with
' useOwnTrans False, so nested calls share the transaction on the mandant's GenericConnection, and
' errors collect in an ApplicationStateInfo that the caller passes in or that is created locally.
Option Strict Off
Imports System.Text
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Erweiterungen.Seriennummern
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.abaEnum
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports System.Linq

''' <summary>
''' The class holds no fields. State between calls lives only in the database and in whatever
''' transaction is open on man.MainDevice.GenericConnection, so callers that need several calls to
''' be atomic must open that transaction themselves and pass useOwnTrans False.
''' </summary>
Public Class SeriennummernFunctions

	Public Event MeterInit As EventHandler(Of MeterInitEventArgs)
	Public Event MeterUpdate As EventHandler(Of MeterUpdateEventArgs)
	Public Event MeterRemove As EventHandler(Of MeterRemoveEventArgs)
	Public Event StatusInit As EventHandler(Of StatusInitEventArgs)
	Public Event StatusRemove As EventHandler(Of StatusRemoveEventArgs)

#Region " Public Functions "

	''' <summary>
	''' Liefert die letzte Seriennummer zum Artikel. 
	''' </summary>
	Public Shared Function CurrentSeriennummer(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, Optional ByVal maschinennummer As String = "", Optional ByVal faID As Int32 = 0, Optional ByVal schichtID As Int32 = 0) As String
		' The public entry rejects an empty article with an exception. CurrentSeriennummerIntern
		' on its own would just return an empty string for it.
		If IsNullOrEmpty(artikel) Then
			Throw New ArgumentNullException("artikel")
		End If
		' Machine number, FA ID and shift ID only narrow the search when they are non-empty,
		' positive or non-zero. With the defaults, the latest number of the article variant is
		' returned, and an empty string when none is stored.
		Return CurrentSeriennummerIntern(man, artikel, auspraegungId, maschinennummer, faID, schichtID)
	End Function

	''' <summary>
	''' Resolves the latest number the same way as CurrentSeriennummer and then loads the full
	''' stored record for it. Nothing comes back both when no number is found and when the data
	''' provider finds no record for that number.
	''' </summary>
	Public Shared Function CurrentSeriennummernItem(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, Optional ByVal maschinennummer As String = "", Optional ByVal faID As Int32 = 0, Optional ByVal schichtID As Int32 = 0) As SeriennummernItem
		If IsNullOrEmpty(artikel) Then
			Throw New ArgumentNullException("artikel")
		End If
		Dim lSeriennummer As String = CurrentSeriennummerIntern(man, artikel, auspraegungId, maschinennummer, faID, schichtID)
		If Not IsNullOrEmpty(lSeriennummer) Then
			Dim result As SeriennummernItem
			' The provider returns the item type of the extension namespace. It is wrapped into
			' this namespace's SeriennummernItem through its copy constructor below, so callers
			' get the local type with the stored values.
			Dim baseItem As belnetor.OfficeLine.Erweiterungen.Seriennummern.SeriennummernItem = SeriennummernItemDataProvider.GetItem(man, artikel, auspraegungId, lSeriennummer, True)
			If baseItem Is Nothing Then
				result = Nothing
			Else
				result = New SeriennummernItem(baseItem)
			End If
			Return result
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Wenn die rückgegebene Instanz nicht Nothing ist, enthält sie die neue Seriennummer als Seriennummer.
	''' </summary>
	''' <returns>Rückgabewert = Nothing: Die Seriennummer wurde nicht angelegt.<br/></returns>
	Public Shared Function CreateSeriennummer(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem, ByVal noRecalc As Boolean, ByVal errors As ApplicationStateInfo, Optional ByVal etikettSpool As Boolean = True) As SeriennummernItem
		' This is the saving variant: saveSeriennummer True with the RVB5_Seriennummern app.
		' noRecalc is passed through, so True keeps the number already in the item instead of
		' running the numbering rule and the create GARRITIX.
		Return CreateSeriennummernItemIntern(man, True, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Seriennummern, seriennummernItem, noRecalc, errors)
	End Function

	Public Shared Function InsertSeriennummer(ByVal man As Mandant, seriennummernItem As SeriennummernItem, ByVal errors As ApplicationStateInfo) As Boolean
		' noRecalc is always True here, so the number in the item is taken as given and only the
		' length, duplicate and release steps plus the save run on it.
		Dim newSeriennummer As SeriennummernItem = CreateSeriennummernItemIntern(man, True, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Seriennummern, seriennummernItem, True, errors)

		If newSeriennummer Is Nothing Then
			Return False
		Else
			' The existence check reads the database again, so True means the number is stored
			' now. An already existing number that CreateSeriennummernItemIntern accepted through
			' the duplicate property or UseOldSeriennummer also yields True, although nothing new
			' was saved.
			Return (Belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SeriennummerExist(man, newSeriennummer.Artikelnummer, newSeriennummer.AuspraegungID, newSeriennummer.Seriennummer))
		End If

	End Function

	Public Shared Function InsertSeriennummer2(ByVal man As Mandant, ByVal securityApp As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS, seriennummernItem As SeriennummernItem, ByVal errors As ApplicationStateInfo) As Boolean
		' Works like InsertSeriennummer, except that the security app handed to
		' CreateSeriennummernItemIntern comes from the caller.
		Dim newSeriennummer As SeriennummernItem = CreateSeriennummernItemIntern(man, True, securityApp, seriennummernItem, True, errors)

		If newSeriennummer Is Nothing Then
			Return False
		Else
			Return (Belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SeriennummerExist(man, newSeriennummer.Artikelnummer, newSeriennummer.AuspraegungID, newSeriennummer.Seriennummer))
		End If

	End Function

	''' <returns>Rückgabewert = Nothing: Die Seriennummer wurde nicht angelegt.<br/></returns>
	Public Shared Function GenerateSeriennummer(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem, ByVal errors As ApplicationStateInfo) As SeriennummernItem
		' saveSeriennummer False and noRecalc False: the number is generated and checked and the
		' release status is initialised on the item. The BeforeSave GARRITIX, the save and the
		' AfterSave GARRITIX are all skipped, so nothing is written for the number.
		Return CreateSeriennummernItemIntern(man, False, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Seriennummern, seriennummernItem, False, errors)
	End Function

	''' <summary>
	''' Seriennummer generieren (ohne Speicherung).
	''' </summary>
	''' <param name="man">Mandant</param>
	''' <param name="seriennummernItem">Seriennummerrn-Objekt</param>
	''' <param name="lSecurityApp">SecurityApp, gegen die die Lizenz geprüft wird.</param>
	''' <param name="errors">Fehlermeldungen</param>
	''' <returns>Seriennummer (leer bei einem Fehler)</returns>
	Public Shared Function GenerateSeriennummer2(ByVal man As Mandant, ByVal lSecurityApp As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS, ByVal seriennummernItem As SeriennummernItem, ByVal errors As ApplicationStateInfo) As SeriennummernItem
		' Same generate-only path as GenerateSeriennummer, with the security app chosen by the
		' caller.
		Return CreateSeriennummernItemIntern(man, False, lSecurityApp, seriennummernItem, False, errors)
	End Function

	''' <summary>
	''' Die Funktion setzt die Seriennummer eines Artikels oder legt eine Neue an.
	''' Die Seriennummer wird im Artikel gespeichert
	''' </summary>
	''' <param name="man">Mandantenobjekt</param>
	''' <param name="seriennummernItem">Seriennummernobjekt</param>
	''' <param name="forceNewSeriennummer">True = Neue Seriennummer Item wird immer angelegt<br/>
	''' False = Die letzte Seriennummer wird benutzt</param>
	''' <param name="errors">Fehlermeldungen</param>
	''' <returns>Info.True = Seriennummer eingetragen<br/>
	''' Info.False = Fehler bei der Bearbeitung<br/>
	''' </returns>
	Public Shared Function ArtikelSetSeriennummer(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem, Optional ByVal forceNewSeriennummer As Boolean = False, Optional ByVal errors As ApplicationStateInfo = Nothing) As Boolean

		' True only when the caller passed no error collection. In that case exceptions propagate
		' out of the Catch below. Otherwise they become error 5105 in errors and the method
		' returns False.
		Dim lThrowException As Boolean = False

		If seriennummernItem Is Nothing Then
			Throw New ArgumentNullException("seriennummernItem")
		End If
		If IsNullOrEmpty(seriennummernItem.Artikelnummer) Then
			Throw New ArgumentException("Artikelnummer")
		End If

		Try
			' Articles whose serial-number flag is SN_NICHT_VER end here with True. The item is
			' left untouched and errors is not even created.
			If belnetor.OfficeLine.Integration.ArtikelHelperOL.ArtikelSeriennummernPflichtKennzeichen(man, seriennummernItem.Artikelnummer) = belnetor.OfficeLine.Integration.abaEnum.SERIENNUMMERN_ARTIKEL.SN_NICHT_VER Then
				Return True
			End If

			If errors Is Nothing Then
				errors = New ApplicationStateInfo()
				lThrowException = True
			End If

			' A valid creation date is needed because a newly created item below copies
			' ErstelltDatum from this one.
			If Not Renlarex.Core.Tools.DateTimeHelper.IsValidDate(seriennummernItem.ErstelltDatum) Then
				seriennummernItem.ErstelltDatum = Now
			End If

			' SchichtID 0 counts as "no shift". The current shift ID and shift number of the
			' mandant are filled in, and both are copied into a newly created item.
			If seriennummernItem.SchichtID = 0 Then
				seriennummernItem.SchichtID = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtID(man)
				seriennummernItem.Schichtnummer = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtNummer(man)
			End If

			' The search is narrowed by the machine number and FA ID read from the item's
			' user-defined properties. No shift ID is passed, so the shift does not narrow the
			' search.
			Dim lCurrentSeriennummer As String = CurrentSeriennummer(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, ConversionHelper.ToString(seriennummernItem.UserDefinedProperty("USER_MaschinenNr")), ConversionHelper.ToInt32(seriennummernItem.UserDefinedProperty("USER_FaBelID")))
			' When no number is stored for that combination there is nothing to reuse, so creation
			' is forced. For example, forceNewSeriennummer False with an empty lookup result still
			' creates a new number.
			If Not forceNewSeriennummer And IsNullOrEmpty(lCurrentSeriennummer) Then
				forceNewSeriennummer = True
			End If

			If forceNewSeriennummer Then
				' The new item starts with an empty number so that the numbering rule or GARRITIX
				' inside CreateSeriennummer supplies one. Only the listed fields are copied, and
				' Langtext is deliberately blank.
				Dim newSeriennummernItem As SeriennummernItem = New SeriennummernItem(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, "")
				With newSeriennummernItem
					.Langtext = ""
					.ErstelltDatum = seriennummernItem.ErstelltDatum
					.MaschinenNr = seriennummernItem.MaschinenNr
					.FaBelID = seriennummernItem.FaBelID
					.SchichtID = seriennummernItem.SchichtID
					.Schichtnummer = seriennummernItem.Schichtnummer
				End With
				newSeriennummernItem = CreateSeriennummer(man, newSeriennummernItem, False, errors)
				' A missing item or an empty number counts as failure. The error is appended first
				' and then thrown. The Catch below either rethrows it or, because errors already
				' holds an entry, only returns False without adding a second message.
				If newSeriennummernItem Is Nothing OrElse IsNullOrEmpty(newSeriennummernItem.Seriennummer) Then
					errors.AppendErrorWithSource(5105, String.Format(My.Resources.ErrSetSeriennummer_X0, ""),
					   System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "::" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
					Throw New OfficeLineException(5105, String.Format(My.Resources.ErrSetSeriennummer_X0, ""))
				End If
				' Only the number is copied back to the caller's item. The temporary item is
				' dropped, and the caller's other fields stay as they were.
				seriennummernItem.Seriennummer = newSeriennummernItem.Seriennummer
				newSeriennummernItem = Nothing
			Else
				' Reuse path: the caller's item takes the latest stored number for the same
				' article, variant, machine and FA ID.
				seriennummernItem.Seriennummer = lCurrentSeriennummer
			End If
			' The stored record is reloaded only for the check. The caller's item keeps the
			' Seriennummer assigned above. True means the stored record exists.
			Dim gespeichertesItem = SeriennummernItemDataProvider.GetItem(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, seriennummernItem.Seriennummer, True)
			Return gespeichertesItem IsNot Nothing AndAlso Not IsNullOrEmpty(gespeichertesItem.Seriennummer)
		Catch ex As Exception
			If lThrowException Then
				Throw
			Else
				' The generic 5105 message is added only when nothing more specific was collected.
				' An error already written by the creation path therefore stays the only entry.
				If errors.NumberOfErrors = 0 Then
					errors.AppendErrorWithSource(5105, String.Format(My.Resources.ErrSetSeriennummer_X0, ex.Message),
					   System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "::" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
				End If
				Return False
			End If
		End Try
	End Function

	Public Shared Sub SeriennummerFreigeben(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal validateLicense As Boolean, ByVal useOwnTrans As Boolean, ByVal mitPaletten As Boolean, ByRef countUpdated As Integer, ByRef errors As ApplicationStateInfo)
		' Set only when this method opened the transaction. It is cleared after the commit, so the
		' Finally block rolls back only when an exception left the transaction open.
		Dim lTransaction As Boolean = False
		Dim lUser As String = man.Benutzer.Name
		' One timestamp is taken for the whole call, so the release commands below share the same
		' time.
		Dim lNow As DateTime = DateTime.Now
		Dim reader As IGenericReader = Nothing

		Dim cnt As Int32 = 0
		Dim cntUpd As Int32 = 0

		' The arguments are checked before the Try, so these exceptions reach the caller with no
		' transaction and no reader involved.
		If IsNullOrEmpty(artikel) Then
			Throw New ArgumentNullException("artikel")
		End If
		If IsNullOrEmpty(seriennummer) Then
			Throw New ArgumentNullException("seriennummer")
		End If

		Try
			If errors Is Nothing Then
				errors = New ApplicationStateInfo()
			End If

			' When no pallet references the number, pallet handling is switched off. This also
			' skips the pallet license check and the pallet loop below.
			If mitPaletten Then
				If SeriennummernFreigabeDataProvider.SeriennummerCountPaletten(man, artikel, auspraegungId, seriennummer) = 0 Then
					mitPaletten = False
				End If
			End If

			' The license and permission checks leave through Exit Sub before any transaction
			' starts. The reason is in errors and countUpdated is unchanged.
			If validateLicense Then
				If Not LizenzPruefungSeriennummernFreigabe(man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_SeriennummernFreigabe, basNLSConst.LoadResString(1111), errors) Then
					Exit Sub
				End If
			End If

			If Not HatBerechtigungSeriennummernFunktion(man, abaEnum.SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerFreigeben, abaEnum.SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerFreigeben, errors) Then
				Exit Sub
			End If

			If mitPaletten Then
				If validateLicense Then
					If Not LizenzPruefungSeriennummernFreigabe(man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Paletten, belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1112)), errors) Then
						Exit Sub
					End If
				End If
			End If

			' The nested Sperrgrund and Sonderfreigabe calls below always get useOwnTrans False.
			' They run inside this transaction, or inside the caller's when useOwnTrans is False
			' here.
			If useOwnTrans Then
				man.MainDevice.GenericConnection.BeginTransaction()
				lTransaction = True
			End If

			cntUpd = 0

			' Each stored Sperrgrund of the number is lifted by calling
			' SeriennummerSperrgrundAendern with freigabe True, without license check, e-mail or
			' own transaction. mitPaletten is passed on, so matching pallets are handled per
			' reason as well.
			reader = SeriennummernFreigabeDataProvider.getSeriennummernSperrgruendeReader(man, artikel, auspraegungId, seriennummer)
			While reader.Read
				' cnt is reset per row because the nested call adds to its ByRef counter instead
				' of overwriting it.
				cnt = 0
				'Sperrgrund ändern
				SeriennummerSperrgrundAendern(man, artikel, auspraegungId, seriennummer, True, reader.GetInt32("Sperrgrund"), "", "", "", False, False, False, mitPaletten, cnt, errors)
				cntUpd += cnt
			End While
			belnetor.OfficeLine.Integration.Tools.DisposeReader(reader)

			' countUpdated is added to, not replaced. A caller that starts with a non-zero value
			' gets the sum.
			countUpdated += cntUpd

			cntUpd = 0
			'Sonderfreigabe zurücksetzen
			reader = SeriennummernFreigabeDataProvider.getSeriennummernSonderfreigabenReader(man, artikel, auspraegungId, seriennummer)
			While reader.Read
				cnt = 0
				' Each special release is set inactive (aktiv False) in the same way, again
				' without license check or own transaction.
				SeriennummerSonderfreigabeAendern(man, artikel, auspraegungId, seriennummer, False, reader.GetInt32("Sonderfreigabe"), "", False, False, mitPaletten, cnt, errors)
				cntUpd += cnt
			End While
			belnetor.OfficeLine.Integration.Tools.DisposeReader(reader)

			countUpdated += cntUpd

			' The status is read only after both loops, so it reflects the lifted reasons. If it
			' is still not FA_FREI, the release commands run with the shared timestamp.
			Dim lFreigabeStatus As abaFREIGABE_STATUS = SeriennummernFreigabeDataProvider.getSeriennummernFreigabeStatus(man, artikel, auspraegungId, seriennummer)
			If lFreigabeStatus <> abaFREIGABE_STATUS.FA_FREI Then
				SeriennummernFreigabeDataProvider.SeriennummerFreigebenCommand(man, artikel, auspraegungId, seriennummer, lNow).ForEach(Sub(item) item.ExecuteNonQuery())
				' A status-only change still counts as one update. Example: no Sperrgrund rows, no
				' Sonderfreigabe rows and status gesperrt leave countUpdated at 0, and this makes
				' it 1.
				If countUpdated = 0 Then
					countUpdated += 1
				End If
			End If

			'Paletten
			If mitPaletten Then
				' Pallet release runs after the serial number itself is free, so PaletteFreigeben
				' sees the updated number.
				cntUpd = 0
				'Paletten, die momentan nur sperrmäßig gesperrt sind. ###

				Dim palettenReader As IGenericReader = Nothing
				Try
					' If opening the reader fails, it is disposed and the exception rethrown. The
					' outer Finally then rolls back an own transaction.
					palettenReader = SeriennummernFreigabeDataProvider.SeriennummerGetPalettenReader(man, artikel, auspraegungId, seriennummer)
				Catch ex As Exception
					belnetor.OfficeLine.Integration.Tools.DisposeReader(palettenReader)
					Throw
				End Try

				While palettenReader.Read
					cnt = 0
					' Each pallet row is identified by Versandeinheit and Belegjahr and released
					' through ChargenFunctions.PaletteFreigeben. The pallet's own count is added
					' through cnt.
					Belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.PaletteFreigeben(man, True, False, errors, CType(palettenReader.GetValue("Versandeinheit"), String), palettenReader.GetInt16("Belegjahr"), "", False, cnt)
					cntUpd += cnt
				End While
				belnetor.OfficeLine.Integration.Tools.DisposeReader(palettenReader)

				countUpdated = countUpdated + cntUpd
			End If


			' After the commit the flag is cleared, so the Finally block does not roll back the
			' committed work.
			If lTransaction Then
				man.MainDevice.GenericConnection.CommitTransaction()
				lTransaction = False
			End If

		Catch ex As Exception
			Throw
		Finally
			' The reader is disposed again in Finally. This covers an exception thrown while one
			' of the readers above was still open.
			belnetor.OfficeLine.Integration.Tools.DisposeReader(reader)

			If lTransaction Then
				man.MainDevice.GenericConnection.RollbackTransaction()
				lTransaction = False
			End If
		End Try
	End Sub

	''' <summary>
	''' Funktion zur Änderung des Sperrgrunds.
	''' </summary>
	''' <param name="man">Mandantenobjekt</param>
	''' <param name="artikel">Datensatzzugriff: Abruf - Artikelnummer.<br />
	''' Benötigt, wenn <paramref name="seriennummer" /> nicht gleich Empty ist.</param>
	''' <param name="auspraegungId">Datensatzzugriff: Abruf - Ausprägungs ID.</param>
	''' <param name="seriennummer">Datensatzzugriff: Abruf - Seriennummer.</param>
	''' <param name="freigabe">Info.False = Sperrung<br />
	''' Info.True = Freigabe</param>
	''' <param name="sperrgrund">Datensatzzugriff: Speicherung - Sperrgrund. Wenn Empty, wird der Default-Wert verwendet.<br />
	''' Info.True = Sperrung<br />
	''' Info.False = Freigabe</param>
	''' <param name="sperrgrundBezeichnung">Datensatzzugriff: Speicherung - Bezeichnung.<br />
	''' Wird nur bei einem manuellen Freigabestatus gespeichert.</param>
	''' <param name="massnahme">Datensatzzugriff: Speicherung - Massnahme. Wenn Empty, wird der Default-Wert verwendet.</param>
	''' <param name="kommentar">Datensatzzugriff: Speicherung - Kommentar. Wenn Empty, wird der Default-Wert verwendet.</param>
	''' <param name="sendEmail">Info.True = Email versenden<br />
	''' Info.False = Keine Emails versenden</param>
	''' <param name="validateLicense">Info.True = Programmfunktion erstmal Lizenzprüfung<br />
	''' Info.False = Keine Lizenzprüfung</param>
	''' <param name="useOwnTrans">Info.True = Funktion macht eigene Transaktion<br />
	''' Info.False = Funktion macht keine Transaktion</param>
	''' <param name="mitPaletten">Info.True = Paletten mit einbeziehen<br />
	''' Info.False = Paletten <u>nicht</u> mit einbeziehen</param>
	''' <param name="countUpdated">Aktualisierte Datensätze insgesamt.</param>
	''' <param name="errors">Fehlermeldungen</param>
	Public Shared Sub SeriennummerSperrgrundAendern(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal freigabe As Boolean, ByVal sperrgrund As Integer, ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal kommentar As String, ByVal sendEmail As Boolean, ByVal validateLicense As Boolean, ByVal useOwnTrans As Boolean, ByVal mitPaletten As Boolean, ByRef countUpdated As Integer, ByRef errors As ApplicationStateInfo)
		' Used both to lock (freigabe False) and to lift a reason (freigabe True). The order is:
		' checks, optional transaction, removal of special releases when locking, pallet reasons,
		' the number's own reason record, then status updates for the number or its pallets.
		Dim lTransaction As Boolean = False
		Dim lUser As String = man.Benutzer.Name
		Dim lNow As DateTime = DateTime.Now

		Dim reader As IGenericReader = Nothing
		Dim paletten As IGenericReader = Nothing

		Dim lAltSperrgrund As Boolean = False
		Dim lFreigabeStatus As abaFREIGABE_STATUS

		Dim cnt As Int32 = 0
		Dim cntUpd As Int32 = 0

		Dim palettenReader As IGenericReader = Nothing

		If IsNullOrEmpty(artikel) Then
			Throw New ArgumentNullException("artikel")
		End If
		If IsNullOrEmpty(seriennummer) Then
			Throw New ArgumentNullException("seriennummer")
		End If

		Try
			' Without referencing pallets, mitPaletten is switched off. The pallet license check,
			' the pallet permission check and both pallet passes are then skipped.
			If mitPaletten Then
				If SeriennummernFreigabeDataProvider.SeriennummerCountPaletten(man, artikel, auspraegungId, seriennummer) = 0 Then
					mitPaletten = False
				End If
			End If

			If validateLicense Then
				If Not LizenzPruefungSeriennummernFreigabe(man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_SeriennummernFreigabe, basNLSConst.LoadResString(1109), errors) Then
					Exit Sub
				End If
			End If

			' Form-level privilege on the Sperrgründe form: update is needed to lift a reason and
			' read to set one. A refusal ends the call with the message already in errors.
			If Not HatBerechtigungSeriennummerSperrgrundAendern(man, freigabe, errors) Then
				Exit Sub
			End If

			' The function-level permission is chosen by direction, release or lock. Both checks
			' must pass before anything is written.
			If freigabe Then
				If Not HatBerechtigungSeriennummernFunktion(man, abaEnum.SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerFreigeben, abaEnum.SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerFreigeben, errors) Then
					Exit Sub
				End If
			Else
				If Not HatBerechtigungSeriennummernFunktion(man, abaEnum.SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerSperren, abaEnum.SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerSperren, errors) Then
					Exit Sub
				End If
			End If

			If mitPaletten Then
				If validateLicense Then
					If Not LizenzPruefungSeriennummernFreigabe(man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Paletten, belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1112)), errors) Then
						Exit Sub
					End If
				End If

				' A missing pallet permission does not stop the call. Only pallets are left out,
				' while the serial number itself is still changed and the permission message stays
				' in errors.
				If Not HatBerechtigungPaletteSperrgrundAendern(man, freigabe, errors) Then
					mitPaletten = False
				End If
			End If

			If useOwnTrans Then
				man.MainDevice.GenericConnection.BeginTransaction()
				lTransaction = True
			End If

			' Locking first deactivates every special release, so a locked number carries none.
			' SeriennummerSonderfreigabeAendern likewise refuses to activate one while Sperrgründe
			' exist.
			If Not freigabe Then
				'Sonderfreigabe zurücksetzen
				cntUpd = 0
				reader = SeriennummernFreigabeDataProvider.getSeriennummernSonderfreigabenReader(man, artikel, auspraegungId, seriennummer)
				While reader.Read
					' cnt is reset per row because the nested call adds to it ByRef.
					cnt = 0
					SeriennummerSonderfreigabeAendern(man, artikel, auspraegungId, seriennummer, False, reader.GetInt32("Sonderfreigabe"), "", False, False, mitPaletten, cnt, errors)
					cntUpd += cnt
				End While
				belnetor.OfficeLine.Integration.Tools.DisposeReader(reader)

				countUpdated += cntUpd

				If mitPaletten Then
					'Paletten, die momentan nur sonderfreigabemäßig freigegeben sind.
				End If
			End If

			If mitPaletten Then
				Try
					' Release touches only pallets that carry this Sperrgrund, while locking
					' touches every pallet of the number. The same query is opened twice: paletten
					' is read now to change each pallet, and palettenReader is kept for the status
					' pass after the number's own status is known.
					If freigabe Then
						'Paletten, die momentan nur sperrmäßig gesperrt sind. ###
						paletten = SeriennummernFreigabeDataProvider.SeriennummerGetPalettenMitSperrgrundReader(man, artikel, auspraegungId, seriennummer, sperrgrund)
						palettenReader = SeriennummernFreigabeDataProvider.SeriennummerGetPalettenMitSperrgrundReader(man, artikel, auspraegungId, seriennummer, sperrgrund)
					Else
						'Alle Paletten mit Referenz zur Seriennummer
						paletten = SeriennummernFreigabeDataProvider.SeriennummerGetPalettenReader(man, artikel, auspraegungId, seriennummer)
						palettenReader = SeriennummernFreigabeDataProvider.SeriennummerGetPalettenReader(man, artikel, auspraegungId, seriennummer)
					End If
				Catch ex As Exception
					' Only paletten is disposed here. palettenReader is disposed in the Finally
					' block.
					belnetor.OfficeLine.Integration.Tools.DisposeReader(paletten)
					Throw
				End Try

				While paletten.Read
					'Sperrgrund ändern
					cnt = 0
					' Every pallet receives the same reason, description, measure and comment as
					' the serial number, and the e-mail flag is passed on.
					ChargenFunctions.PaletteSperrgrundAendern(man, freigabe, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, sendEmail, True, False, errors, CType(paletten.GetValue("Versandeinheit"), String), paletten.GetInt16("Belegjahr"), "", False, cnt)
					cntUpd += cnt
				End While
				belnetor.OfficeLine.Integration.Tools.DisposeReader(paletten)
			End If

			'Neuen Sperrgrund festlegen oder aktuell zugeteilten Sperrgrund überschreiben.
			lAltSperrgrund = SeriennummernFreigabeDataProvider.SeriennummerSperrgrundExists(man, artikel, auspraegungId, seriennummer, sperrgrund)
			' On release only an existing record is written, with the inactive flag, because Not
			' freigabe is False. On lock the record is always written, either new or overwritten.
			' Example: lifting a reason that was never set writes nothing.
			If lAltSperrgrund Or Not freigabe Then
				SeriennummernFreigabeDataProvider.SeriennummernSperrgrundSetzenCommand(man, artikel, auspraegungId, seriennummer, Not freigabe, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, lNow).ForEach(Sub(item) item.ExecuteNonQuery())
			End If

			'Freigabestatus Status muss gemacht werden.
			lFreigabeStatus = SeriennummernFreigabeDataProvider.getSeriennummernFreigabeStatus(man, artikel, auspraegungId, seriennummer)

			' The status is read after the reason record is written. The release branch issues no
			' status command here, and SeriennummerFreigeben sets FA_FREI itself once all reasons
			' are gone.
			If freigabe Then
			Else
				'Sperrgründe auflisten
				Dim lSperrgrund As Int32 = 0
				' Reads the reason currently stored on the number, so an unchanged lock is not
				' written again.
				lSperrgrund = SeriennummernFreigabeDataProvider.GetSeriennummernSperrgrund(man, artikel, auspraegungId, seriennummer)

				' The lock command runs when the number is not locked yet or is locked for another
				' reason. Example: FA_GESPERRT with stored reason 3 and new reason 5 runs it,
				' while the same reason 5 skips it.
				If lFreigabeStatus <> abaFREIGABE_STATUS.FA_GESPERRT Or lSperrgrund <> sperrgrund Then
					SeriennummernFreigabeDataProvider.SeriennummerSperrenCommand(man, artikel, auspraegungId, seriennummer, sperrgrund).ForEach(Sub(item) item.ExecuteNonQuery())
				End If
			End If

			'Paletten
			If mitPaletten And freigabe And Not (palettenReader Is Nothing) Then
				' On release each pallet is checked on its own. A pallet keeps its state while
				' other Sperrgründe remain on it or while it has special releases. Otherwise it
				' takes the number's current status when that differs from its own.
				While palettenReader.Read
					Dim lPaletteFreigeben As Boolean = False

					Dim lAltStatus As abaFREIGABE_STATUS
					Dim lVersandeinheit As String = CType(palettenReader.GetValue("Versandeinheit"), String)
					Dim lBelegjahr As Int16 = palettenReader.GetInt16("Belegjahr")

					'Prüfen, ob noch andere Sperrgründe existieren.
					lAltSperrgrund = (PalettenFreigabeDataProvider.PaletteCountSperrgruende(man, lVersandeinheit, lBelegjahr) > 0)

					'Prüfen, ob noch Sonderfreigaben existieren.
					If Not lAltSperrgrund Then

						' A pallet with at least one special release counts as released
						' separately, so its status is not overwritten from the serial number.
						lPaletteFreigeben = (PalettenFreigabeDataProvider.PaletteCountSonderfreigaben(man, lVersandeinheit, lBelegjahr) > 0)

						If Not lPaletteFreigeben Then
							lAltStatus = PalettenFreigabeDataProvider.GetPalettenFreigabeStatus(man, lVersandeinheit, lBelegjahr)
							If lAltStatus <> lFreigabeStatus Then
								' The pallet status is set to the number's status read above,
								' together with the reason and the shared timestamp.
								PalettenFreigabeDataProvider.PaletteFreigabestatusSetzenCommand(man, lVersandeinheit, lBelegjahr, sperrgrund, lNow, lFreigabeStatus).ForEach(Sub(item) item.ExecuteNonQuery())
							End If
						End If
					End If

				End While
				belnetor.OfficeLine.Integration.Tools.DisposeReader(palettenReader)

			End If


			If lTransaction Then
				man.MainDevice.GenericConnection.CommitTransaction()
				lTransaction = False
			End If

		Catch ex As Exception
			Throw
		Finally
			' Covers the lock path, where palettenReader was opened but never read, and any
			' exception raised before the status pass.
			belnetor.OfficeLine.Integration.Tools.DisposeReader(palettenReader)

			If lTransaction Then
				man.MainDevice.GenericConnection.RollbackTransaction()
				lTransaction = False
			End If
		End Try
	End Sub

	''' <summary>
	''' Activates (aktiv True) or deactivates one special release of the number. errors is ByVal
	''' here, so a collection created inside this method is not visible to a caller that passed
	''' Nothing.
	''' </summary>
	Public Shared Sub SeriennummerSonderfreigabeAendern(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal aktiv As Boolean, ByVal sonderfreigabe As Int32, ByVal sonderfreigabeBezeichnung As String, ByVal validateLicense As Boolean, ByVal useOwnTrans As Boolean, ByVal mitPaletten As Boolean, ByRef countUpdated As Integer, ByVal errors As ApplicationStateInfo)
		Dim lTransaction As Boolean = False
		Dim lUser As String = man.Benutzer.Name
		Dim lNow As DateTime = DateTime.Now

		Dim rst As IGenericReader = Nothing
		Dim paletten As IGenericReader = Nothing

		If IsNullOrEmpty(artikel) Then
			Throw New ArgumentNullException("artikel")
		End If
		If IsNullOrEmpty(seriennummer) Then
			Throw New ArgumentNullException("seriennummer")
		End If

		Dim lAltSonderfreigabe As Boolean
		Dim lFreigabeStatus As abaFREIGABE_STATUS

		Dim cntUpd As Int32 = 0

		Try
			If errors Is Nothing Then
				errors = New ApplicationStateInfo()
			End If

			' Without referencing pallets, pallet license, permission and processing are all
			' skipped.
			If mitPaletten Then
				If SeriennummernFreigabeDataProvider.SeriennummerCountPaletten(man, artikel, auspraegungId, seriennummer) = 0 Then
					mitPaletten = False
				End If
			End If

			Dim cnt As Int32

			If validateLicense Then
				If Not LizenzPruefungSeriennummernFreigabe(man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_SeriennummernFreigabe, basNLSConst.LoadResString(1113), errors) Then
					Exit Sub
				End If
			End If

			' Form-level privilege on the Sonderfreigaben form: insert to activate and update to
			' deactivate.
			If Not HatBerechtigungSeriennummerSonderfreigabenAendern(man, aktiv, errors) Then
				Exit Sub
			End If

			If aktiv Then
			Else
			End If

			' The same function permission applies in both directions.
			If Not HatBerechtigungSeriennummernFunktion(man, abaEnum.SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerSonderfreigabe, abaEnum.SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerSonderfreigabe, errors) Then
				Exit Sub
			End If

			'Paletten
			If mitPaletten Then
				If validateLicense Then
					If Not LizenzPruefungSeriennummernFreigabe(man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Paletten, belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1112)), errors) Then
						Exit Sub
					End If
				End If

				' A missing pallet permission only leaves the pallets out. The serial number
				' itself is still changed.
				If Not HatBerechtigungPaletteSonderfreigabenAendern(man, aktiv, errors) Then
					mitPaletten = False
				End If
			End If

			If useOwnTrans Then
				man.MainDevice.GenericConnection.BeginTransaction()
				lTransaction = True
			End If


			' Activation is refused with error 5106 while the number has any Sperrgrund. The Exit
			' Sub happens after an own transaction may have begun, and the Finally block rolls it
			' back because lTransaction is still True.
			If aktiv Then
				If SeriennummernFreigabeDataProvider.SeriennummerCountSperrgruende(man, artikel, auspraegungId, seriennummer) > 0 Then
					errors.AppendError(5106, My.Resources.NLS_Err_SeriennummernSonderfreigabeAktiveSperrgruende)
					Exit Sub
				End If

				If mitPaletten Then
				End If
			End If

			If mitPaletten Then
				Try
					' Activation applies to all pallets of the number. Deactivation applies only
					' to pallets that carry this special release.
					If aktiv Then
						paletten = SeriennummernFreigabeDataProvider.SeriennummerGetPalettenReader(man, artikel, auspraegungId, seriennummer)
					Else
						paletten = SeriennummernFreigabeDataProvider.SeriennummerGetPalettenMitSonderfreigabeReader(man, artikel, auspraegungId, seriennummer, sonderfreigabe)
					End If
				Catch ex As Exception
					belnetor.OfficeLine.Integration.Tools.DisposeReader(paletten)
					Throw
				End Try

				While paletten.Read
					cnt = 0
					' Each pallet gets the same special release number and description, and its
					' change count is added through cnt.
					belnetor.OfficeLine.Wawi.RENROZO.Chargen.ChargenFunctions.PaletteSonderfreigabeAendern(man, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, True, False, errors, CType(paletten.GetValue("Versandeinheit"), String), paletten.GetInt16("Belegjahr"), "", False, cnt)
					cntUpd += cnt
				End While
				belnetor.OfficeLine.Integration.Tools.DisposeReader(paletten)
			End If

			lAltSonderfreigabe = SeriennummernFreigabeDataProvider.SeriennummerSonderfreigabeExists(man, artikel, auspraegungId, seriennummer, sonderfreigabe)
			' An existing record is updated in both directions. A new record is written only when
			' activating, so deactivating an unknown special release writes nothing.
			If lAltSonderfreigabe Or aktiv Then
				SeriennummernFreigabeDataProvider.SeriennummernSonderfreigabeSetzenCommand(man, artikel, auspraegungId, seriennummer, aktiv, sonderfreigabe, sonderfreigabeBezeichnung, lNow).ForEach(Sub(item) item.ExecuteNonQuery())
			End If

			'Sonderfreigaben
			lAltSonderfreigabe = (SeriennummernFreigabeDataProvider.SeriennummerCountSonderfreigaben(man, artikel, auspraegungId, seriennummer) > 0)

			' Activation forces the number to FA_FREI when it is not free yet. Deactivation leaves
			' the release status unchanged in this method.
			If aktiv Then
				'Freigabestatus Status muss gemacht werden.
				lFreigabeStatus = SeriennummernFreigabeDataProvider.getSeriennummernFreigabeStatus(man, artikel, auspraegungId, seriennummer)

				If lFreigabeStatus <> abaFREIGABE_STATUS.FA_FREI Then
					SeriennummernFreigabeDataProvider.SeriennummerFreigebenCommand(man, artikel, auspraegungId, seriennummer, lNow).ForEach(Sub(item) item.ExecuteNonQuery())
				End If
			Else
				If Not lAltSonderfreigabe Then
				End If
			End If

			If lTransaction Then
				man.MainDevice.GenericConnection.CommitTransaction()
				lTransaction = False
			End If

		Catch ex As Exception
			Throw
		Finally
			' Both readers are disposed here, whichever branch opened them.
			belnetor.OfficeLine.Integration.Tools.DisposeReader(paletten)
			belnetor.OfficeLine.Integration.Tools.DisposeReader(rst)

			If lTransaction Then
				man.MainDevice.GenericConnection.RollbackTransaction()
				lTransaction = False
			End If
		End Try
	End Sub

	''' <summary>
	''' Seriennummer inaktiv setzen.
	''' </summary>
	''' <param name="man">Mandant</param>
	''' <param name="artikel">Artikel</param>
	''' <param name="auspraegungId">Ausprägung ID</param>
	''' <param name="seriennummer">Seriennummer</param>
	''' <param name="errors">Fehlermeldungen</param>
	''' <param name="mitPaletten">Info.True = Palette inaktiv setzen<br/>
	''' Info.False = Palette nicht inaktiv setzen</param>
	''' <returns>Info.True = Seriennummer wurde inaktiv gesetzt<br/>
	''' Info.False = Fehler beim Inaktiv setzen</returns>
	Public Shared Function SeriennummerInaktivSetzen(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal errors As ApplicationStateInfo,
													 Optional ByVal mitPaletten As Boolean = False, Optional ByVal countUpdated As Int32 = 0) As Boolean

		' Flow: permission check. With mitPaletten, active pallets that are in stock block the
		' whole call with warning 5102. Otherwise, in a transaction, the active pallets of the
		' number are set inactive and the number's USER_IstInaktiv flag is set.
		Dim inTrans As Boolean
		Dim rst As IGenericRecordset = Nothing
		Dim sql As String
		Dim currPalGuid As String
		Dim currPalAkt As Boolean = False
		Dim updPaletten As Int32
		Dim currGuid As String
		Dim whereClause As String

		'Äußere letzte Warning
		Dim palError As String = String.Empty

		'------------------------------
		'-   Datenprüfung
		'------------------------------
		If IsNullOrEmpty(artikel) Then
			Throw New ArgumentNullException("artikel")
		End If
		If IsNullOrEmpty(seriennummer) Then
			Throw New ArgumentNullException("Seriennummer")
		End If
		' A missing collection is replaced here so the permission and pallet messages below have a
		' target. The replacement is not returned to the caller.
		If errors Is Nothing Then
			errors = New ApplicationStateInfo()
		End If

		'Berechtigung prüfen
		If Not HatBerechtigungSeriennummernFunktion(man, abaEnum.SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerInaktivSetzen, abaEnum.SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerInaktivSetzen, errors) Then
			' The permission helper has already put the reason into errors.
			Return False
		End If

		If mitPaletten Then
			' -------------------------------------------------------------
			' - Warning bei Paletten die bereits im Bestand sind 
			' -------------------------------------------------------------
			sql = "SELECT tP.Versandeinheit"
			' The query joins pallets to their positions and to the serial-number rows of those
			' positions. A pallet with several matching positions therefore appears in several
			' rows.
			sql &= ", tP.Belegjahr"
			sql &= ", tP.GUID"
			sql &= " FROM abaPaletten tP"
			sql &= " INNER JOIN abaPalettenPos tPP"
			sql &= " ON (tPP.Mandant = tP.Mandant)"
			sql &= "  AND (tPP.Versandeinheit = tP.Versandeinheit)"
			sql &= "  AND (tPP.Belegjahr = tP.Belegjahr)"
			sql &= " INNER JOIN abaPalettenPosSerienNr tPPCh"
			sql &= " ON (tPPCh.Mandant = tPP.Mandant)"
			sql &= "  AND (tPPCh.Versandeinheit = tPP.Versandeinheit)"
			sql &= "  AND (tPPCh.Belegjahr = tPP.Belegjahr)"
			sql &= "  AND (tPPCh.StID = tPP.StID)"
			' man.Id and auspraegungId are numbers inserted directly. artikel and seriennummer go
			' through SqlStrings.ToSqlString, and the Boolean columns use -1 for true.
			sql &= " WHERE (tP.Mandant = " & man.Id & ")"
			sql &= " AND (tPP.Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
			sql &= " AND (tPP.AuspraegungID = " & auspraegungId & ")"
			sql &= " AND (tPPCh.Seriennummer = " & SqlStrings.ToSqlString(seriennummer) & ")"
			sql &= " AND (tP.Aktiv = -1)"
			sql &= " AND (tP.IstInBestand = -1)"
			' Sorting by GUID groups the rows of one pallet, so a change of GUID counts each
			' pallet once. Example: rows with GUIDs A, A, B give updPaletten 2 and two
			' Versandeinheiten in palError.
			sql &= " ORDER BY (tP.GUID)"

			updPaletten = 0
			currGuid = Nothing

			Using reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
				While reader.Read
					' A single in-stock row is enough to block the deactivation of the serial
					' number below.
					currPalAkt = True

					' currGuid starts as Nothing, which VB compares like an empty string, so the
					' first row always counts as a new pallet.
					If ConversionHelper.ToString(reader.GetValue("GUID")) <> currGuid Then
						updPaletten += 1
						If IsNullOrEmpty(palError) Then
							palError = ConversionHelper.ToString(reader.GetValue("Versandeinheit"))
						Else
							palError &= ", " & ConversionHelper.ToString(reader.GetValue("Versandeinheit"))
						End If
					End If

					currGuid = ConversionHelper.ToString(reader.GetValue("GUID"))
				End While
			End Using

			sql = String.Empty
		End If

		If currPalAkt Then
			' Warning 5102 names the serial number and the blocking Versandeinheiten. Nothing is
			' changed, and the function returns False because its result was never set.
			errors.AppendError(5102, StringHelper.ReplaceParameters(belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1102)), seriennummer, palError))
		Else

			'-------------------------------------------------------------
			'- Transaktion
			'-------------------------------------------------------------
			man.MainDevice.GenericConnection.BeginTransaction()
			' Pallets and the serial number are changed inside one transaction.
			inTrans = True

			If mitPaletten Then
				' The second query drops the in-stock condition and adds Aktiv, so every active
				' pallet of the number is found and can be updated through the recordset.
				sql = "SELECT tP.Versandeinheit"
				sql &= ", tP.Belegjahr"
				sql &= ", tP.GUID"
				sql &= ", tP.Aktiv"
				sql &= " FROM abaPaletten tP"
				sql &= " INNER JOIN abaPalettenPos tPP"
				sql &= " ON (tPP.Mandant = tP.Mandant)"
				sql &= "  AND (tPP.Versandeinheit = tP.Versandeinheit)"
				sql &= "  AND (tPP.Belegjahr = tP.Belegjahr)"
				sql &= " INNER JOIN abaPalettenPosSerienNr tPPCh"
				sql &= " ON (tPPCh.Mandant = tPP.Mandant)"
				sql &= "  AND (tPPCh.Versandeinheit = tPP.Versandeinheit)"
				sql &= "  AND (tPPCh.Belegjahr = tPP.Belegjahr)"
				sql &= "  AND (tPPCh.StID = tPP.StID)"
				sql &= " WHERE (tP.Mandant = " & man.Id & ")"
				sql &= " AND (tPP.Artikelnummer = " & SqlStrings.ToSqlString(artikel) & ")"
				sql &= " AND (tPP.AuspraegungID = " & auspraegungId & ")"
				sql &= " AND (tPPCh.Seriennummer = " & SqlStrings.ToSqlString(seriennummer) & ")"
				sql &= " AND (tP.Aktiv = -1)"
				sql &= " ORDER BY (tP.GUID)"

				updPaletten = 0
				currPalGuid = Nothing

				rst = man.MainDevice.GenericConnection.OpenRecordset(sql, False)
				While Not rst.EOF
					' Only the first row of each pallet (GUID change) is written. Aktiv 0 makes
					' the pallet inactive, and Update stores the change before moving on.
					If ConversionHelper.ToString(rst("GUID")) <> currPalGuid Then

						updPaletten += 1

						rst("Aktiv") = CShort(0)
						rst.Update()

						currPalGuid = ConversionHelper.ToString(rst("GUID"))
					End If

					rst.MoveNext()
				End While
				rst.Close()
				rst.Dispose()

				sql = String.Empty
			End If

			countUpdated = updPaletten

			' Seriennummer direkt updaten
			whereClause = SeriennummernItemSql.SeriennummernItemClause(man, artikel, auspraegungId, seriennummer)

			' Aktualisierte Seriennummer
			sql = "UPDATE abaSeriennummern"
			' -1 is the true value for the Boolean column, as in the pallet queries.
			sql &= " SET USER_IstInaktiv=" & -1
			sql &= " WHERE " & whereClause
			man.MainDevice.GenericConnection.ExecuteNonQuery(sql, False, False)

			'-------------------------------------------------------------
			'- Transaktion
			'-------------------------------------------------------------
			If inTrans Then
				man.MainDevice.GenericConnection.CommitTransaction()
				inTrans = False
			End If
			' The function result is set by name. Exit Function then returns True after the
			' commit.
			SeriennummerInaktivSetzen = True

			Exit Function

			On Error Resume Next
			If rst IsNot Nothing Then
				rst.Close()
				rst.Dispose()
				rst = Nothing
			End If
			If inTrans Then
				man.MainDevice.GenericConnection.RollbackTransaction()
				inTrans = False
			End If

		End If
		' Reached only through the pallet-warning path, where the result is still False.
		Return SeriennummerInaktivSetzen
	End Function

#Region "Wechsel der Seriennummer"

	''' <summary>
	''' Beim Wechsel der Seriennummer wird der alte Pool geschlossen und ein neuer /
	''' Freier zugeteilt.
	''' </summary>
	''' <param name="man">Mandanten</param>
	''' <param name="artikel">Artikelnummer</param>
	''' <param name="auspraegungId">Artikelvariante</param>
	''' <param name="maschinennummer">Maschinennummer</param>
	''' <param name="faid">Auftragsnummer</param>
	''' <param name="langtext">Existiert bereits ein Pool für diesen Artikel in der
	''' Maschine mit dem Auftrag wird dieser geschlossen. Der Langtext unter dem er
	''' geschlossen wird ist hier verfügbar. Wenn er nicht gleich Empty ist, wird
	''' er nicht überschrieben.</param>
	''' <param name="errors"></param>
	Public Shared Sub Seriennummernwechsel(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal maschinennummer As String, ByVal faid As Int32, ByRef langtext As String, ByRef errors As ApplicationStateInfo)

		' A caller-supplied Langtext is kept. Only an empty one is replaced by the resource text
		' filled with the user name, and because the parameter is ByRef the caller sees that text.
		If IsNullOrEmpty(langtext) Then
			langtext = StringHelper.ReplaceString(basNLSConst.LoadResString(1011), man.Benutzer.Name)
		End If

		'Pool anlegen 
		Dim currPool As New SeriennummernItem(man, artikel, auspraegungId, "")
		With currPool
			.Langtext = langtext
			.MaschinenNr = maschinennummer
			.FaBelID = faid
			.ErstelltDatum = DateTime.Now
			.SchichtID = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtID(man)
		End With

		' The new item starts with an empty number and the current shift, so CreateSeriennummer
		' runs the numbering rule or GARRITIX and saves the result. Afterwards this is the latest
		' number found by CurrentSeriennummer.
		Dim newPool As New SeriennummernItem(man, artikel, auspraegungId, "")
		With newPool
			.Langtext = langtext
			.ErstelltDatum = DateTime.Now
			.MaschinenNr = maschinennummer
			.FaBelID = faid
			.SchichtID = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtID(man)
			.Schichtnummer = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.CurrentSchichtNummer(man)
		End With
		' The created item is not returned. Failures show up only in errors, or as an exception
		' when errors was Nothing.
		newPool = CreateSeriennummer(man, newPool, False, errors)
		newPool = Nothing
	End Sub

#End Region

	''' <summary>
	''' Bereitstellung der Informationen zum Druck der Etiketten
	''' </summary>
	''' <param name="man">Mandant</param>
	''' <param name="errors">Fehlermeldungen</param>
	Public Shared Function ProbenEtiketten(ByVal man As Mandant, ByVal errors As ApplicationStateInfo) As SerienNrDruckCollection
		' Collects the pending print jobs for the serial-number marker. On an exception the error
		' is logged into errors and the entries read so far are still returned.
		Dim result As New SerienNrDruckCollection()
		Try
			Using reader = RVBBasicSql.PrintChargenSerienNrSelectCommand(man, My.Resources.SeriennummerKennzeichen).ExecuteReader()
				While reader.Read
					' Each reader row becomes one print entry carrying printer, report, label
					' count and preview flag. The row ID is kept as its print job ID.
					Dim sd As New SerienNrDruck(man, reader.GetString("Artikelnummer"), reader.GetInt32("AuspraegungID"), reader.GetString("ChargeSerienNr"), reader.GetString("Drucker"), reader.GetString("Bericht"), _
					   reader.GetInt16("AnzahlEtiketten"), reader.GetBoolean("DruckMitVorschau"))
					sd.setDruckJobID(reader.GetInt32("ID"))
					' An entry is skipped when its string form is already in the collection, so
					' duplicate rows produce one entry.
					If Not result.Contains(sd.ToString) Then
						result.Add(sd)
					End If
				End While
			End Using
		Catch ex As Exception
			belnetor.OfficeLine.Integration.BasicFunctions.LogError(ex, errors)
		End Try
		Return result
	End Function

	''' <summary>
	''' Druckt einen Probenetikett zur aktuellen Seriennummer.
	''' </summary>
	''' <param name="man">Mandant</param>
	''' <param name="errors">Fehlermeldungen</param>
	Public Shared Function ProbenEtikett(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal drucker As String, ByVal bericht As String, ByVal anzahlEtiketten As Int16, ByVal preview As Boolean, ByVal previewManuellGesetzt As Boolean, ByVal errors As ApplicationStateInfo) As SerienNrDruck
		' Each setting is resolved in this order: the explicit argument, then a mandant property,
		' then the article field in ELBELORArtikel, and a non-empty article value overrides the
		' property. Example: drucker empty, property printer P1 and article field P2 give P2.
		Dim ldrucker As String = drucker
		Dim lBericht As String = bericht
		Dim lanzahlEtiketten As Int16 = anzahlEtiketten
		Dim lPreview As Boolean
		' Preview comes from the argument only when previewManuellGesetzt is True. Otherwise the
		' mandant property decides it below.
		If previewManuellGesetzt Then
			lPreview = preview
		End If
		belnetor.OfficeLine.Integration.Tools.TraceLog().Information(String.Format(My.Resources.TraceLogSeriennummerDruckSaveStart, artikel, seriennummer))

		If String.IsNullOrEmpty(drucker) Then
			ldrucker = ConversionHelper.ToString(man.PropertyManager.GetValue(250203801, ""))
		End If
		If String.IsNullOrEmpty(bericht) Then
			lBericht = ConversionHelper.ToString(man.PropertyManager.GetValue(250203802, ""))
		End If
		If anzahlEtiketten <= 0 Then
			lanzahlEtiketten = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203803, 0))
		End If
		If Not previewManuellGesetzt Then
			lPreview = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203800, 0))
		End If

		Dim tmpdrucker As String
		' artikel is quoted through SqlStrings.ToSqlString because the clause goes straight into
		' the lookup.
		Dim artclause As String = String.Format(" Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artikel))
		If String.IsNullOrEmpty(drucker) Then
			tmpdrucker = ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("USER_ProbenetikettDrucker", "ELBELORArtikel", artclause, ""))
			If tmpdrucker <> "" Then
				ldrucker = tmpdrucker
			End If
		End If
		If String.IsNullOrEmpty(bericht) Then
			tmpdrucker = ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("USER_ProbenetikettBericht", "ELBELORArtikel", artclause, ""))
			If tmpdrucker <> "" Then
				lBericht = tmpdrucker
			End If
		End If
		' The article field is read as text and converted to Int16. An empty field keeps the count
		' taken from the property.
		If anzahlEtiketten <= 0 Then
			tmpdrucker = ConversionHelper.ToString(man.MainDevice.Lookup.GetValue("USER_ProbenetikettAnzahl", "ELBELORArtikel", artclause, ""))
			If tmpdrucker <> "" Then
				lanzahlEtiketten = ConversionHelper.ToInt16(tmpdrucker)
			End If
		End If

		' Without a report, or with a count below 1, no print job is stored and Nothing is
		' returned. Example: count argument 0, property 0 and an empty article field give 0, so
		' the result is Nothing.
		If String.IsNullOrEmpty(lBericht) Then
			Return Nothing
		End If
		If lanzahlEtiketten < 1 Then
			Return Nothing
		End If

		Dim sd As New SerienNrDruck(man, artikel, auspraegungId, seriennummer, ldrucker, lBericht, lanzahlEtiketten, lPreview)
		belnetor.OfficeLine.Integration.Tools.TraceLog().Information(String.Format(My.Resources.TraceLogSeriennummerDruckDetails, sd.Artikelnummer, sd.Seriennummer, ldrucker, lBericht, lanzahlEtiketten))
		Try
			' The insert command returns the new job ID, which is stored on the entry. Any failure
			' is logged into errors and Nothing is returned, so callers can tell an unstored job
			' from a stored one.
			Using reader = RVBBasicSql.ChargenSerienNrDruckInsertCommand(man, sd, sd.Seriennummer, sd.Kennzeichen).ExecuteReader
				While reader.Read
					sd.setDruckJobID(reader.GetInt32("DruckJobID"))
				End While
			End Using
			belnetor.OfficeLine.Integration.Tools.TraceLog().Information(String.Format(My.Resources.TraceLogSeriennummerDruckSaveEnde, sd.Artikelnummer, sd.Seriennummer))
		Catch ex As Exception
			belnetor.OfficeLine.Integration.BasicFunctions.LogError(ex, errors)
			Return Nothing
		End Try
		Return sd
	End Function

	''' <summary>
	''' Beispiel einer Seriennummer erzeugen
	''' </summary>
	''' <param name="man">Mandantenobjekt</param>
	''' <param name="seriennummernItem">Seriennummernbjekt</param>
	''' <param name="errors">Fehlermeldungen</param>
	''' <returns>Seriennummer</returns>
	Public Shared Function CreateSeriennummerExample(ByVal man As Mandant, ByVal seriennummernItem As SeriennummernItem, ByVal errors As ApplicationStateInfo) As String
		' Produces an example number through the create GARRITIX without saving anything. The
		' original value goes into context.Method and the item's number is cleared. A
		' non-empty number left by the GARRITIX is returned; otherwise the original value is
		' returned. If the GARRITIX cancels, error 5100 is added and an empty string is returned.
		Dim cancel As Boolean
		Dim seriennummer As String = ""
		Dim saveSeriennummer As Boolean
		Dim errCreateSeriennummerSeriennummerX0 As String
		Dim lRaiseError As Boolean
		Dim vErrorDetails As String = String.Empty

		' cancel is still False at this point, so the GARRITIX block always runs.
		If Not cancel Then
			Dim context As New GarritixContextSeriennummern(seriennummernItem)
			context.Cancel = False
			seriennummer = seriennummernItem.Seriennummer
			context.Method = seriennummer
			context.Seriennummer.Seriennummer = ""
			man.ExecuteGARRITIX(abaSeriennummernGarritixHelper.GetDefinitionListname(abaSeriennummernGarritixHelper.abaGarritixListId.belnetorSeriennummernCreateSeriennummer), context)
			If context.Errors.Count > 0 Then
				context.Errors.CopyTo(errors)
			End If
			If context.Cancel Then
				errCreateSeriennummerSeriennummerX0 = My.Resources.ErrAbbruchAusCommonMethod
				errCreateSeriennummerSeriennummerX0 = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, errCreateSeriennummerSeriennummerX0)
				errCreateSeriennummerSeriennummerX0 = My.Resources.ErrCreateSeriennummerExample & Environment.NewLine & errCreateSeriennummerSeriennummerX0
				errors.AppendErrorWithSource(5100, errCreateSeriennummerSeriennummerX0, _
				   Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "::" & Reflection.MethodInfo.GetCurrentMethod.Name)
				cancel = True
				' The jump skips the number handling. With cancel True the method falls through to
				' the error text and returns an empty string.
				GoTo ErrorExit
			Else
				If Not String.IsNullOrEmpty(context.Seriennummer.Seriennummer) Then
					saveSeriennummer = True
					seriennummer = context.Seriennummer.Seriennummer
				End If
			End If
		End If

ErrorExit:

		If Not cancel Then
			Return seriennummer
		End If

		If IsNullOrEmpty(errors.GetDescriptionSummary) Then
			errCreateSeriennummerSeriennummerX0 = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, "")
			errCreateSeriennummerSeriennummerX0 = My.Resources.ErrCreateSeriennummerExample & Environment.NewLine & errCreateSeriennummerSeriennummerX0
		Else
			errCreateSeriennummerSeriennummerX0 = errors.GetDescriptionSummary
		End If


		On Error GoTo 0

		If lRaiseError Then
			Err.Raise(5100, _
			 Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "::" & Reflection.MethodInfo.GetCurrentMethod.Name, errCreateSeriennummerSeriennummerX0)
		End If

		Return String.Empty

	End Function


#Region " Paletten "

	''' <summary>
	''' With freigabeStatusPruefen True only pallets in the given status are counted. Otherwise all
	''' pallets referencing the number are counted, and freigabeStatus is ignored.
	''' </summary>
	Public Shared Function SeriennummerCountPaletten(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal Seriennummer As String, ByVal freigabeStatusPruefen As Boolean, ByVal freigabeStatus As abaFREIGABE_STATUS) As Integer
		Dim count As Integer = 0

		Try
			If freigabeStatusPruefen Then
				count = SeriennummernFreigabeDataProvider.SeriennummerCountPaletten(man, artikel, auspraegungId, Seriennummer, freigabeStatus)
			Else
				count = SeriennummernFreigabeDataProvider.SeriennummerCountPaletten(man, artikel, auspraegungId, Seriennummer)
			End If
		Catch ex As Exception
			Throw
		End Try

		Return (count)
	End Function

#End Region

	''' <summary>
	''' Ergänzt die Arbeitsplätze (Maschinennummern) der Seriennummer um die noch nicht enthaltenen.
	''' </summary>
	''' <param name="man">Mandant</param>
	''' <param name="artikel">Artikelnummer</param>
	''' <param name="auspraegungId">Ausprägung ID</param>
	''' <param name="seriennummer">Seriennummer</param>
	''' <param name="maschinennummer">Kommagetrennte Maschinennummern</param>
	''' <returns>Info.True = Seriennummer gefunden<br/>
	''' Info.False = Seriennummer nicht gefunden</returns>
	Public Shared Function SeriennummerAddArbeitsplatz(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal maschinennummer As String) As Boolean
		Dim neueArbeitsplaetze As String
		Dim vorhandeneArbeitsplaetze As String
		Dim vorhandenerArbeitsplatz As String
		Dim neuerArbeitsplatz As String
		Dim reader As IGenericReader = Nothing

		' All three values are required. An empty machine list is rejected rather than treated as
		' "nothing to add".
		If IsNullOrEmpty(artikel) Then
			Throw New ArgumentNullException("artikel")
		End If
		If IsNullOrEmpty(seriennummer) Then
			Throw New ArgumentNullException("seriennummer")
		End If
		If IsNullOrEmpty(maschinennummer) Then
			Throw New ArgumentNullException("maschinennummer")
		End If

		Try
			reader = SeriennummernDataProvider.getSeriennummernArbeitspatzReader(man, artikel, auspraegungId, seriennummer)
			' Returns False when the serial number record does not exist. The Finally block
			' disposes the reader on this early exit as well.
			If reader.Read Then
				vorhandeneArbeitsplaetze = reader.GetString("USER_MaschinenNr")
			Else
				Return False
			End If
			belnetor.OfficeLine.Integration.Tools.DisposeReader(reader)

			neueArbeitsplaetze = ""
			' Walks the entries of the given comma list by position through Expression.Count and
			' Expression.Parse and skips empty entries.
			For i As Int16 = 1 To CShort(Expression.Count(maschinennummer, ","))
				neuerArbeitsplatz = Expression.Parse(maschinennummer, i, ",")
				If Not IsNullOrEmpty(neuerArbeitsplatz) Then
					Dim gefunden As Boolean = False
					For j As Int16 = 1 To CShort(Expression.Count(vorhandeneArbeitsplaetze, ","))
						vorhandenerArbeitsplatz = Expression.Parse(vorhandeneArbeitsplaetze, j, ",")
						' Comparison ignores case. Example: stored "M1,M2" and input "m2,M3" match
						' m2 to M2, so only M3 is appended, giving "M1,M2,M3".
						If String.Equals(vorhandenerArbeitsplatz, neuerArbeitsplatz, StringComparison.InvariantCultureIgnoreCase) Then
							gefunden = True
							Exit For
						End If
					Next
					If Not gefunden Then
						If neueArbeitsplaetze.Length > 0 Then
							neueArbeitsplaetze &= ","
						End If
						neueArbeitsplaetze &= neuerArbeitsplatz
					End If
				End If
			Next

			' Nothing is written when every entry already exists. An empty stored list gets only
			' the new entries, so no leading comma is created.
			If Not IsNullOrEmpty(neueArbeitsplaetze) Then
				If IsNullOrEmpty(vorhandeneArbeitsplaetze) Then
					SeriennummernDataProvider.SeriennummerArbeitspatzSetzenCommand(man, artikel, auspraegungId, seriennummer, neueArbeitsplaetze).ExecuteNonQuery()
				Else
					SeriennummernDataProvider.SeriennummerArbeitspatzSetzenCommand(man, artikel, auspraegungId, seriennummer, vorhandeneArbeitsplaetze & "," & neueArbeitsplaetze).ExecuteNonQuery()
				End If
			End If

			Return True
		Catch ex As Exception
			Throw
		Finally
			belnetor.OfficeLine.Integration.Tools.DisposeReader(reader)
		End Try
	End Function

#End Region


#Region " Private Functions "

	''' <summary>
	''' Creates or validates a serial number in this order: numbering rule or GARRITIX, length and
	''' duplicate checks, release status, then the save with BeforeSave and AfterSave DCMs when
	''' saveSeriennummer is True. Returns the item, or Nothing on failure when errors was
	''' supplied.
	''' </summary>
	Private Shared Function CreateSeriennummernItemIntern(ByVal man As Mandant, ByVal saveSeriennummer As Boolean, ByVal lSecurityApp As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS, seriennummernItem As SeriennummernItem, ByVal noRecalc As Boolean, ByVal errors As ApplicationStateInfo, Optional ByVal etikettSpool As Boolean = True) As SeriennummernItem
		Dim lErrDescription As String
		Dim lSeriennummerExist As Boolean

		If seriennummernItem Is Nothing Then
			Throw New ArgumentNullException("seriennummernItem")
		End If

		' True only when the caller passed no error collection. In that case failures inside the
		' Try propagate as exceptions. Otherwise they become error 5100 in errors and Nothing is
		' returned.
		Dim lThrowException As Boolean = False
		Dim cancel As Boolean = False
		Dim done As Boolean = False
		Dim lTransaction As Boolean = False

		Dim artHlp As ArtikelHelperOL = Nothing
		Dim useOldSeriennummer As Boolean
		Dim updateErrstldatum As Boolean = False

		Dim chargennummerRegel As Int32
		Dim chargennummerPraefix As String = String.Empty
		Dim chargennummerSuffix As String = String.Empty
		Dim chargenummerEingabeMahual As Boolean

		If errors Is Nothing Then
			errors = New ApplicationStateInfo()
			lThrowException = True
		End If

		' An item without an article returns Nothing without any error entry.
		If IsNullOrEmpty(seriennummernItem.Artikelnummer) Then
			Return Nothing
		End If
		' The license is checked against RVB5_Seriennummern before the Try. A failure returns
		' Nothing even when lThrowException is True, so callers without an error collection get
		' Nothing here rather than an exception.
		If Not LicenseProvider.bLicValid(man, belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Seriennummern, Nothing, True, errors) Then
			Return Nothing
		End If


		' Beginn Fehlerbehandlung
		Try

			cancel = False
			done = False
			useOldSeriennummer = False
			useOldSeriennummer = False

			' Loads the article for its user-defined properties. Any error reported by the helper
			' is turned into an exception with the combined description.
			artHlp = New ArtikelHelperOL(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, Nothing)
			If artHlp.Errors.NumberOfErrors > 0 Then
				Throw New OfficeLineException(artHlp.Errors.GetDescriptionSummary)
			End If

			' updateErrstldatum records that the date was filled in here.
			If Not DateTimeHelper.IsValidDate(seriennummernItem.ErstelltDatum) Then
				seriennummernItem.ErstelltDatum = DateAndTime.Now
				updateErrstldatum = True
			End If

			' The numbering rule, prefix and suffix come from the article. Rule 0 leaves the
			' number to the GARRITIX, rules 1 and 2 are numeric, and any other value cancels in
			' CreateSeriennummerNumerischeRegel.
			chargennummerRegel = ConversionHelper.ToInt32(artHlp.UserDefinedProperty("USER_ChargennummerRegel"))
			chargennummerPraefix = ConversionHelper.ToString(artHlp.UserDefinedProperty("USER_ChargennummerPraefix"))
			chargennummerSuffix = ConversionHelper.ToString(artHlp.UserDefinedProperty("USER_ChargennummerSuffix"))
			chargenummerEingabeMahual = ConversionHelper.ToBoolean(artHlp.UserDefinedProperty("USER_ChargennummerManuelleEingabe"))

			Dim frage As Boolean = True
			Dim kennung As String
			' Rule 2 uses one counter key shared by all articles, and every other rule uses a key
			' per article. Example: article 4711 with rule 1 gives SerienNr_4711.
			If chargennummerRegel = 2 Then
				kennung = "SerienNr_*"
			Else
				kennung = "SerienNr_" & seriennummernItem.Artikelnummer
			End If

			' Wenn Chargennummernlizenz oder Id = nichts oder Anfrage = False, dann lese von letztem TAN
			Dim whereClause As New System.Text.StringBuilder
			whereClause.AppendFormat("Mandant = {0} AND Tabelle = {1}", man.Id, SqlStrings.ToSqlString(kennung))

			'Letzten TAN herausfinden. Wenn HochTan und kennung Sth, dann hochtan mit kennung hochzählen, sonst lese den TAN ohne
			'Kennung
			Dim sernrTanNr As Int32 = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetLastSeriennummernTan(man, kennung, -1)
			' -1 is the default handed to GetLastSeriennummernTan, so it marks "no counter under
			' this key yet". The counter is then set up through GetSeriennummernTan.
			If sernrTanNr = -1 Then
				sernrTanNr = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetSeriennummernTan(man, kennung, 100000)
			End If

			' Führung der Seriennummer
			If Not cancel And Not done And Not noRecalc Then
				' With rule 0 the rule function returns an empty string, so any number the
				' caller put into the item is cleared here and has to come from the GARRITIX below.
				' noRecalc True skips both this step and the GARRITIX, so the caller's number is
				' kept.
				seriennummernItem.Seriennummer = CreateSeriennummerNumerischeRegel(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, seriennummernItem.Seriennummer, chargennummerRegel, chargennummerPraefix, chargennummerSuffix, done, cancel, errors)
			End If

			' The GARRITIX creation step runs only while done is still False. The numeric rules 1
			' and 2 set done on every path, so this GARRITIX supplies the number only for articles
			' with rule 0.
			If Not cancel And Not done And Not noRecalc Then
				Dim context As New GarritixContextSeriennummern(seriennummernItem)
				context.Cancel = False
				' Always False at this point, because this block runs only when noRecalc is False.
				context.NoRecalc = noRecalc
				context.Method = ""

				man.ExecuteGARRITIX(abaSeriennummernGarritixHelper.GetDefinitionListname(abaSeriennummernGarritixHelper.abaGarritixListId.belnetorSeriennummernCreateSeriennummer), context)
				If context.Errors.Count > 0 Then
					context.Errors.CopyTo(errors)
				End If
				' A GARRITIX cancel becomes error 5100. The Catch below rethrows it or records it,
				' depending on lThrowException.
				If context.Cancel Then
					lErrDescription = My.Resources.ErrAbbruchAusCommonMethod
					lErrDescription = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, lErrDescription)
					cancel = True
					Throw New OfficeLineException(5100, lErrDescription)
				Else
					' A non-empty number from the GARRITIX is taken together with its Langtext.
					' UseOldSeriennummer from the context later allows a number that already
					' exists.
					If Not String.IsNullOrEmpty(context.Seriennummer.Seriennummer) Then
						done = True
						seriennummernItem.Seriennummer = context.Seriennummer.Seriennummer
						seriennummernItem.Langtext = context.Seriennummer.Langtext
						If context.UseOldSeriennummer Then
							useOldSeriennummer = context.UseOldSeriennummer
						End If
						If useOldSeriennummer Then
							noRecalc = True
						End If
					End If
				End If
			End If

			If errors Is Nothing Then
				errors = New ApplicationStateInfo()
			End If

			If Not cancel Then
				If IsNullOrEmpty(seriennummernItem) Then
					If IsNullOrEmpty(chargennummerRegel) Then
						lErrDescription = My.Resources.ErrSeriennummerEmpty & Environment.NewLine & My.Resources.ErrKeineSeriennummernnummerRegel
					Else
						lErrDescription = My.Resources.ErrSeriennummerEmpty
					End If
					lErrDescription = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, lErrDescription)
					cancel = True
					Throw New OfficeLineException(5100, lErrDescription)
				End If
			End If

			'Maximale länge
			If Not cancel Then
				If Len(seriennummernItem) > 50 Then
					lErrDescription = My.Resources.ErrMaxLengthSeriennummer
					lErrDescription = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, lErrDescription)
					cancel = True
					Throw New OfficeLineException(5100, lErrDescription)
				End If
			End If

			If Not cancel Then
				' The check uses the number as it stands after the rule or GARRITIX step. For
				' noRecalc callers that is the number they supplied.
				If Belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SeriennummerExist(man, seriennummernItem.Artikelnummer, seriennummernItem.AuspraegungID, seriennummernItem.Seriennummer) Then
					lSeriennummerExist = True
				End If
				' An existing number is accepted when the mandant property read here is true
				' or the GARRITIX set UseOldSeriennummer. lSeriennummerExist then also skips the
				' BeforeSave GARRITIX, the save and the AfterSave GARRITIX, so the existing record stays
				' unchanged and the item is returned as it is.
				If lSeriennummerExist Then
					' A mandant property, read as Boolean, allows duplicates. When it is false and
					' the GARRITIX did not set UseOldSeriennummer, an existing number fails with
					' 5100.
					Dim lCreateDoppelteSeriennummer As Boolean = ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203807, 0))
					If Not lCreateDoppelteSeriennummer And Not useOldSeriennummer Then
						lErrDescription = StringHelper.Format(My.Resources.ErrSeriennummerExist, seriennummernItem.Seriennummer)
						lErrDescription = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, lErrDescription)
						cancel = True
						Throw New OfficeLineException(5100, lErrDescription)
					End If
				End If
			End If


			If Not cancel Then
				'Initialisierung des Freigabestatus.
				If seriennummernItem.FreigabeStatus <> abaFREIGABE_STATUS.FA_FREI Then
					' An article marked for immediate release makes the number free at once.
					' Otherwise a mandant property, read as Boolean, can do the same for every
					' article.
					If ChargenFunctions.ArtikelChargeSofortFreigeben(man, seriennummernItem.Artikelnummer) Then
						seriennummernItem.IstFreigegeben = True
						seriennummernItem.FreigabeStatus = abaFREIGABE_STATUS.FA_FREI
					Else
						If ConversionHelper.ToBoolean(man.PropertyManager.GetValue(250203910, 0)) Then
							seriennummernItem.IstFreigegeben = True
							seriennummernItem.FreigabeStatus = abaFREIGABE_STATUS.FA_FREI
						End If
					End If
				End If

				' Free numbers are marked as released by "<System>" and all others carry the
				' current user.
				If seriennummernItem.FreigabeStatus = abaFREIGABE_STATUS.FA_FREI Then
					seriennummernItem.FreigegebenVon = "<System>"
				Else
					seriennummernItem.FreigegebenVon = man.Benutzer.Name
				End If
			End If

			' This BeforeSave GARRITIX may still replace the number and the Langtext. The existence
			' check above ran on the earlier value and is not repeated for a replaced one.
			If Not cancel And saveSeriennummer And Not lSeriennummerExist Then
				' Es gibt kein erneutes Aktualisieren einer vorhandenen Seriennummer.
				Dim context As New GarritixContextSeriennummern(seriennummernItem)
				' A fresh error collection is given to the context, so only errors raised by this
				' GARRITIX run are copied across.
				context.Cancel = False
				context.Errors = New ApplicationStateInfo()
				man.ExecuteGARRITIX(abaSeriennummernGarritixHelper.GetDefinitionListname(abaSeriennummernGarritixHelper.abaGarritixListId.belnetorSeriennummernSeriennummerBeforeSave), context)
				If context.Errors.Count > 0 Then
					context.Errors.CopyTo(errors)
				End If
				If context.Cancel Then
					cancel = True
					lErrDescription = My.Resources.ErrAbbruchAusCommonMethod
					lErrDescription = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, lErrDescription)
					Throw New OfficeLineException(5100, lErrDescription)
				End If

				' Number and Langtext are taken back from the context, so the GARRITIX may change
				' them before saving. USER_IstFreigegeben is normalised to a Boolean.
				seriennummernItem.Seriennummer = context.Seriennummer.Seriennummer
				seriennummernItem.Langtext = context.Seriennummer.Langtext
				seriennummernItem.UserDefinedProperty("USER_IstFreigegeben") = ConversionHelper.ToBoolean(context.Seriennummer.UserDefinedProperty("USER_IstFreigegeben"))
				context = Nothing
			End If

			If errors Is Nothing Then
				errors = New ApplicationStateInfo()
			End If

			If Not cancel Then
				' The transaction opens even on the generate-only path. There it is committed
				' without any write.
				man.MainDevice.GenericConnection.BeginTransaction()
				lTransaction = True
			End If

			'Wenn in der Vorstufe keine neue Seriennummer gezogen wurde, dann soll gehen wir nicht
			If Not cancel And saveSeriennummer And Not lSeriennummerExist Then

				' Ist die Seriennummer neu, dann aktualisiere workingSeriennummer
				Dim lSchichtNr As Int16 = 0
				' With a shift ID set, the shift number is loaded through Schicht.bInit and stored
				' on the item. It stays unchanged when bInit fails.
				If ConversionHelper.ToInt32(seriennummernItem.UserDefinedProperty("USER_SchichtID")) > 0 Then
					Dim schicht As New Schicht()
					If schicht.bInit(man, ConversionHelper.ToInt32(seriennummernItem.UserDefinedProperty("USER_SchichtID"))) Then
						lSchichtNr = schicht.Schichtnummer
						seriennummernItem.Schichtnummer = lSchichtNr
					End If
					schicht = Nothing
				End If


				' IstFreigegeben follows the status. An unknown status sets it to Nothing.
				Select Case seriennummernItem.FreigabeStatus
					Case abaFREIGABE_STATUS.FA_FREI
						seriennummernItem.IstFreigegeben = True
					Case abaFREIGABE_STATUS.FA_SONDERFREIGABE_AKTIV
						' Kann dieser Fall eintretten?
						seriennummernItem.IstFreigegeben = True
					Case abaFREIGABE_STATUS.FA_GESPERRT
						' Kann dieser Fall eintreten?
						seriennummernItem.IstFreigegeben = False
					Case Else
						' Sollte nicht eintreten. Freigabedatum prüfen.
						If seriennummernItem.IstFreigegeben IsNot Nothing Then
							seriennummernItem.IstFreigegeben = Nothing
						End If
				End Select

				' A free number keeps a valid Freigabedatum or gets the current time. Every other
				' status gets FromOADate(0) and an empty FreigegebenVon, which replaces the user
				' name set earlier on this save path.
				Select Case seriennummernItem.FreigabeStatus
					Case abaFREIGABE_STATUS.FA_FREI
						If Not DateTimeHelper.IsValidDate(seriennummernItem.Freigabedatum.Date) Then
							seriennummernItem.Freigabedatum = DateTime.Now
						End If
					Case Else
						seriennummernItem.Freigabedatum = DateTime.FromOADate(0)
						If Not IsNullOrEmpty(seriennummernItem.FreigegebenVon) Then
							seriennummernItem.FreigegebenVon = String.Empty
						End If
				End Select

				Try
					' A save failure becomes error 5100 with the database message. The Finally
					' block rolls back the open transaction.
					SeriennummernItemDataProvider.Save(man, seriennummernItem)
				Catch ex As Exception
					lErrDescription = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, ex.Message)
					Throw New OfficeLineException(5100, lErrDescription)
				End Try
			End If

			If Not cancel Then
				If lTransaction Then
					' Commit happens before the AfterSave GARRITIX, so that GARRITIX sees the
					' stored record.
					man.MainDevice.GenericConnection.CommitTransaction()
					lTransaction = False
				End If
			End If

			' The AfterSave GARRITIX runs after the commit. Its Cancel flag is not examined and its
			' errors are only copied, so the saved item is still returned when it reports
			' errors.
			If Not cancel And saveSeriennummer And Not lSeriennummerExist Then
				' ELBELOR-Objekt für GARRITIX erstellen
				Dim context As New GarritixContextSeriennummern(seriennummernItem)
				context.Cancel = False
				context.Errors = New ApplicationStateInfo()
				man.ExecuteGARRITIX(abaSeriennummernGarritixHelper.GetDefinitionListname(abaSeriennummernGarritixHelper.abaGarritixListId.belnetorSeriennummernSeriennummerAfterSave), context)
				If context.Errors.Count > 0 Then
					context.Errors.CopyTo(errors)
				End If
			End If

			' The caller's own item instance is returned, with all changes made above.
			If Not cancel Then
				' Erfolgreiches Ende der Funktion
				Return seriennummernItem
			End If

			' Reached when a step set cancel without throwing, as
			' CreateSeriennummerNumerischeRegel does for an unknown rule. The transaction is
			' rolled back and the message is built from the collected errors.
			If lTransaction Then
				man.MainDevice.GenericConnection.RollbackTransaction()
				lTransaction = False
			End If

			If IsNullOrEmpty(errors.GetDescriptionSummary) Then
				lErrDescription = String.Format(My.Resources.ErrCreateSeriennummerFailedX0, lErrDescription)
			Else
				lErrDescription = errors.GetDescriptionSummary
			End If

			' Without a caller error collection the cancel becomes an exception. With one, Nothing
			' is returned and errors holds the reason.
			If lThrowException Then
				Throw New OfficeLineException(5100, lErrDescription)
			Else
				Return Nothing
			End If
		Catch ex As Exception
			If lThrowException Then
				Throw
			Else
				' 5100 with the exception text is added only when nothing more specific was
				' collected, such as errors copied from a GARRITIX context.
				If errors.NumberOfErrors = 0 Then
					lErrDescription = ex.Message
					errors.AppendErrorWithSource(5100, lErrDescription,
					   System.Reflection.MethodInfo.GetCurrentMethod.ReflectedType.Name & "::" & System.Reflection.MethodInfo.GetCurrentMethod.Name)
				End If
			End If

			Return Nothing
		Finally
			' Rolls back whenever the transaction is still open, whether after an exception or
			' after an early return.
			If lTransaction Then
				man.MainDevice.GenericConnection.RollbackTransaction()
				lTransaction = False
			End If
		End Try
	End Function

#Region "Numerische Seriennummernführung"

	''' <summary>
	''' Numerische Seriennummer prüfen und ggf. neu generieren
	''' </summary>
	''' <param name="man">Mandantenobjekt.</param>
	''' <param name="artikel">Artikelnummer</param>
	''' <param name="auspraegungId">Ausprägung ID</param>
	''' <param name="done">Seriennummernführung wurde durchgeführt</param>
	''' <param name="cancel">Abbruch wegen eines Fehlers<br/>
	''' </param>
	''' <param name="errors">Fehlermeldungen</param>
	Private Shared Function CreateSeriennummerNumerischeRegel(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummerDefault As String, ByVal SeriennummernnummerRegel As Integer, ByVal SeriennummernPraefix As String, ByVal SeriennummernSuffix As String, ByRef done As Boolean, ByRef cancel As Boolean, ByRef errors As ApplicationStateInfo) As String
		Dim isOK As Boolean
		Dim createSeriennummernnummer As String = String.Empty
		Dim seriennummer As String
		Dim kennung As String
		Dim errText As String

		'Seriennummernnummer anlegen
		Select Case SeriennummernnummerRegel
			' Rule 0 generates nothing. The function returns an empty string and done stays False,
			' which leaves the number to the create GARRITIX.
			Case 0
			' The default number passes only when it is non-empty, starts with the prefix, ends
			' with the suffix and has a numeric part in between. Example: prefix "SN-" and suffix
			' "-X" turn "SN-123-X" into "123", which passes, while "SN-12A-X" fails.
			Case 1, 2
				isOK = True
				done = False
				seriennummer = seriennummerDefault
				If IsNullOrEmpty(seriennummer) Then
					isOK = False
				End If
				If isOK Then
					If Not IsNullOrEmpty(SeriennummernPraefix) Then
						' The prefix is compared against the unchanged default and stripped from
						' the working copy. The suffix check below does the same with the end of
						' the string.
						If Left(seriennummerDefault, Len(SeriennummernPraefix)) <> SeriennummernPraefix Then
							isOK = False
						Else
							seriennummer = Right(seriennummer, Len(seriennummer) - Len(SeriennummernPraefix))
						End If
					End If
				End If
				If isOK Then
					If Not IsNullOrEmpty(SeriennummernSuffix) Then
						If Right(seriennummerDefault, Len(SeriennummernSuffix)) <> SeriennummernSuffix Then
							isOK = False
						Else
							seriennummer = Left(seriennummer, Len(seriennummer) - Len(SeriennummernSuffix))
						End If
					End If
				End If
				If isOK And Not IsNullOrEmpty(seriennummer) And IsNumeric(seriennummer) Then
					done = True
				Else
					isOK = False
				End If
				' A failing default is replaced by the next counter value with prefix and suffix
				' added. Example: if the counter returns 124, prefix "SN-" and suffix "-X" give
				' "SN-124-X".
				If Not (done And isOK) Then
					createSeriennummernnummer = ""
					'Kennung erstellen
					If SeriennummernnummerRegel = 2 Then
						kennung = "SerienNr_*"
					Else
						kennung = "SerienNr_" & artikel
					End If
					'Seriennummernnummer erzeugen (Nicht durch Alter Wert /1M)
					createSeriennummernnummer = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetSeriennummernTan(man, kennung, 1)
					'Präfix/Suffix hinzufuegen
					If Not IsNullOrEmpty(SeriennummernPraefix) Then
						createSeriennummernnummer = SeriennummernPraefix & createSeriennummernnummer
					End If
					If Not IsNullOrEmpty(SeriennummernSuffix) Then
						createSeriennummernnummer = createSeriennummernnummer & SeriennummernSuffix
					End If
					'Erzeugte Seriennummer nochmal überprüfen
					done = True
					isOK = True
				End If
			' Any rule other than 0, 1 or 2 records error 5100 and sets cancel.
			' CreateSeriennummernItemIntern then skips every later step and reports the failure.
			Case Else
				errText = basNLSConst.LoadResString(1012)
				errors.AppendErrorWithSource(5100, StringHelper.ReplaceString(basNLSConst.LoadResString(1009), errText), "SeriennummernFunctions::CreateSeriennummerNumerischeRegel")
				cancel = True
				Return String.Empty
		End Select

		If Not cancel Then
			If SeriennummernnummerRegel = 1 Or SeriennummernnummerRegel = 2 Then
				' If the number is already taken, the function calls itself with the same default.
				' That default fails again, so the next counter value is drawn, and this repeats
				' until a free number turns up.
				If Belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.SeriennummerExist(man, artikel, auspraegungId, createSeriennummernnummer) Then
					'Rekursionsaufruf
					done = False
					isOK = False
					createSeriennummernnummer = CreateSeriennummerNumerischeRegel(man, artikel, auspraegungId, seriennummerDefault, SeriennummernnummerRegel, SeriennummernPraefix, SeriennummernSuffix, done, cancel, errors)
				End If
			End If
			' Nummer für die Seriennummer ist da
		End If

		Return createSeriennummernnummer
	End Function
#End Region

#Region "Hilfsfunktionen"

	''' <summary>
	''' Builds a query for the most recent stored number of the article variant, optionally narrowed
	''' by machine, FA ID and shift, and returns it or an empty string.
	''' </summary>
	Private Shared Function CurrentSeriennummerIntern(man As Mandant, artikel As String, auspraegungId As Int32, Optional maschinennummer As String = "", Optional faID As Int32 = 0, Optional schichtID As Int32 = 0) As String
		Dim whereClause As StringBuilder
		Dim maxCreatedDate As StringBuilder
		Dim result As String = String.Empty

		If IsNullOrEmpty(artikel) Then
			Return String.Empty
		End If

		whereClause = New StringBuilder()
		whereClause.AppendFormat("(Mandant = {0} AND Artikelnummer = {1})", man.Id, SqlStrings.ToSqlString(artikel))
		whereClause.AppendFormat(" AND (AuspraegungID = {0})", auspraegungId)
		' - maschinennummer
		If maschinennummer <> "" Then
			' The machine condition comes from GetClause4Maschinennummer on USER_MaschinenNr. The
			' same column is extended as a comma list by SeriennummerAddArbeitsplatz.
			whereClause.AppendFormat(" AND {0}", belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.GetClause4Maschinennummer(maschinennummer, "USER_MaschinenNr"))
		End If

		' Only a positive FA ID and a non-zero shift ID narrow the search. The default 0 means no
		' filter on that column.
		If faID > 0 Then
			whereClause.AppendFormat(" AND ({0} = {1})", "USER_FaBelID", faID)
		End If
		If schichtID <> 0 Then
			whereClause.AppendFormat(" AND ({0} = {1})", "USER_SchichtID", schichtID)
		End If

		maxCreatedDate = New StringBuilder()
		' The READUNCOMMITTED table hint also lets SQL Server return rows that other transactions
		' have not committed yet.
		maxCreatedDate.AppendFormat("SELECT TOP 1 Seriennummer FROM abaSeriennummern WITH(READUNCOMMITTED) WHERE {0}", whereClause.ToString())
		' Newest creation date wins. Ties are broken by the later Verfallsdatum and then by the
		' higher Seriennummer in the column's sort order.
		maxCreatedDate.AppendFormat(" ORDER BY {0} DESC", "USER_ErstelltDatum")
		maxCreatedDate.Append(", Verfallsdatum DESC")
		maxCreatedDate.Append(", Seriennummer DESC")

		Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(maxCreatedDate.ToString())
			If reader.Read() Then
				result = reader.GetString("Seriennummer")
			End If
		End Using

		Return result
	End Function

#End Region

#Region "Liefert die Rechte zur Seriennummernfreigabe."

	''' <summary>
	''' Die aktuelle Berechtigung wird anhand der Datenbankfelder aktualisiert, die in Werte umgewandelt wurden.
	''' </summary>
	''' <param name="man">Mandantenobjekt</param>
	''' <param name="freigabe">false = Seriennumnmernfreigabe<br/>
	''' true = Seriennummernsperrung</param>
	''' <param name="errors">Fehlermeldungen</param>
	Private Shared Function HatBerechtigungSeriennummerSperrgrundAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
		' Returns True only when the form privilege for the direction is present. Each Exit
		' Function below returns the Boolean default False, after the message has been appended.
		Dim securityPermission As String
		Dim securityOption As String
		' The privilege is checked against this form name with the "Form" option, not against a
		' function permission.
		Dim propertyName As String = "abaFrmMainSperrgruende_2"

		Try
			Dim userGroupPermission As Boolean = False

			If freigabe Then
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1118))

				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeUpdate(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					' In debug mode the message also names the missing action, such as Ändern or
					' Lesen. Otherwise only the permission text is shown.
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Ändern", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			Else
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1109))

				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeRead(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Lesen", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			End If

		Catch ex As Exception
			Throw
		End Try

		Return (True)
	End Function

	''' <summary>
	''' Die aktuelle Berechtigung wird anhand der Datenbankfelder aktualisiert, die in Werte umgewandelt wurden.
	''' </summary>
	''' <param name="man">Mandantenobjekt</param>
	''' <param name="freigabe">false = Seriennumnmernfreigabe<br/>
	''' true = Seriennummernsperrung</param>
	Private Shared Function HatBerechtigungSeriennummerSonderfreigabenAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
		Dim securityPermission As String
		Dim securityOption As String
		' Activating needs the insert privilege on this form and deactivating needs update. A
		' refusal returns False through Exit Function.
		Dim propertyName As String = "abaFrmMainSonderfreigaben_2"

		Try
			Dim userGroupPermission As Boolean = False

			If freigabe Then
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1113))
				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeInsert(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Einfügen", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			Else
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1120))
				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeUpdate(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Ändern", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			End If

		Catch ex As Exception
			Throw
		End Try

		Return (True)
	End Function

	''' <summary>
	''' Die aktuelle Berechtigung wird anhand der Datenbankfelder aktualisiert, die in Werte umgewandelt wurden.
	''' </summary>
	''' <param name="man">Mandantenobjekt</param>
	''' <param name="freigabe">false = Palettenleerung<br/>
	''' true = Palettenfüllung</param>
	Private Shared Function HatBerechtigungPaletteSperrgrundAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
		Dim securityPermission As String
		Dim securityOption As String
		' Same pattern as the serial-number check, but on the pallet form: update to lift a reason
		' and read to set one.
		Dim propertyName As String = "abaFrmMainSperrgruende_1"
		Try
			Dim userGroupPermission As Boolean = False

			If freigabe Then
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1119))
				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeUpdate(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Ändern", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			Else
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1110))
				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeRead(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Lesen", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			End If

		Catch ex As Exception
			Throw
		End Try

		Return (True)
	End Function

	''' <summary>
	''' Die aktuelle Berechtigung wird anhand der Datenbankfelder aktualisiert, die in Werte umgewandelt wurden.
	''' </summary>
	''' <param name="man">Mandantenobjekt</param>
	''' <param name="freigabe">false = Palettenleerung<br/>
	''' true = Palettenfüllung</param>
	''' <param name="errors">Fehlermeldungen</param>
	Private Shared Function HatBerechtigungPaletteSonderfreigabenAendern(ByVal man As Mandant, ByVal freigabe As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
		Dim securityPermission As String
		Dim securityOption As String
		' Pallet special releases: insert to activate and update to deactivate on this form.
		Dim propertyName As String = "abaFrmMainSonderfreigaben_1"
		Try
			Dim userGroupPermission As Boolean = False

			If freigabe Then
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1114))
				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeInsert(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Einfügen", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			Else
				securityPermission = belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(man, basNLSConst.LoadResString(1121))
				'Prüfung auf Hauptberechtigung der UserGroup
				If Not man.Security.ValidateUserPrivilegeUpdate(propertyName, "Form", man.Benutzer.Name, man.Id) Then
					If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Ändern", securityPermission))
					Else
						errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), securityPermission))
					End If
					Exit Function
				End If
			End If
		Catch ex As Exception
			Throw
		End Try

		Return (True)
	End Function


	Private Shared Function HatBerechtigungSeriennummernFunktion(ByVal man As Mandant, ByVal securityPermission As abaEnum.SeriennummernFunctionsSecurityPermissionsEnum, ByVal securityOption As abaEnum.SeriennummernFunctionsSecurityOptionsEnum, ByVal errors As ApplicationStateInfo) As Boolean
		' The enum values are turned into the permission and option names used by the security
		' layer.
		Dim lSecurityPermission As String = abaEnum.GetSeriennummernFunctionsSecurityPermissionName(securityPermission)
		Dim lSecurityOption As String = abaEnum.GetSeriennummernFunctionsSecurityOptionName(securityOption)

		Try

			'Prüfung auf Hauptberechtigung der UserGroup
			Dim lSecurityAccessName As String = ""
			' The description is looked up before the privilege check so that it can appear in the
			' refusal message.
			lSecurityAccessName = man.Security.Permissions(lSecurityPermission).Description
			' Only the read privilege is checked for the named permission and option. A refusal
			' appends 5105 and returns False.
			If Not man.Security.ValidateUserPrivilegeRead(lSecurityPermission, lSecurityOption, man.Benutzer.Name, man.Id) Then
				If belnetor.OfficeLine.Integration.Tools.IsDebugMode() Then
					errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1117), "Lesen", lSecurityAccessName))
				Else
					errors.AppendError(5105, String.Format(basNLSConst.LoadResString(1116), lSecurityAccessName))
				End If
				Return (False)
			End If

		Catch ex As Exception
			Throw
		End Try

		Return (True)
	End Function

#End Region ' Liefert die Rechte

#Region " Lizenzen "

	''' <summary>
	''' Returns False with error 5003 when the app license is invalid or is not a full version, and
	''' True otherwise. proc names the function in the full-version message.
	''' </summary>
	Private Shared Function LizenzPruefungSeriennummernFreigabe(ByVal man As Mandant, ByVal appID As belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS, ByVal proc As String, ByVal errors As ApplicationStateInfo) As Boolean
		Dim isVollversion As Boolean = False
		Dim lLizenz As belnetor.OfficeLine.Wawi.abaTools.abaLicense = Nothing
		Dim erpTitle As String = ""

		Try
			If errors Is Nothing Then
				errors = New ApplicationStateInfo()
			End If


			' errors is not handed to the license provider here. The only message recorded is the
			' 5003 that this method adds below.
			If Not LicenseProvider.bLicValid(man, appID, Nothing, True, Nothing) Then
				' The software name from the license is used in the message when a license object
				' exists. Otherwise a title is chosen by app ID.
				lLizenz = LicenseProvider.GetLicense(man, appID, Nothing, True, Nothing)
				If lLizenz IsNot Nothing Then
					erpTitle = lLizenz.sSoftwareName
				Else
					If appID = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_SeriennummernFreigabe Then
						erpTitle = My.Application.Info.Title
					ElseIf appID = belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum.SECURITY_APPS.RVB5_Paletten Then
						erpTitle = "Nordwerk Paletten Version 5.1"
					Else
						erpTitle = My.Application.Info.Title
					End If
				End If
				errors.AppendError(5003, StringHelper.ReplaceString(basNLSConst.LoadResString(1003), erpTitle))
				lLizenz = Nothing
				Return (False)
			End If

			If lLizenz Is Nothing Then
				lLizenz = LicenseProvider.GetLicense(man, appID, Nothing, True, Nothing)
			End If

			' The variable holds Not bIstVollversion, so the branch below runs for a license that
			' is not a full version.
			isVollversion = Not lLizenz.bIstVollversion
			lLizenz = Nothing
			If isVollversion Then
				errors.AppendError(5003, StringHelper.ReplaceString(basNLSConst.LoadResString(999), proc))
				lLizenz = Nothing
				Return (False)
			End If

		Catch ex As Exception
			Throw
		End Try

		Return (True)
	End Function

#End Region ' Lizenzen


#Region " Email versenden "

	Private Sub sendSperrungEmail(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Int32, ByVal seriennummer As String, ByVal freigabe As Boolean, ByVal sperrgrund As Integer, ByVal massnahme As String)
		Dim whereClause As New System.Text.StringBuilder
		whereClause.Append(Belnetor.OfficeLine.Erweiterungen.Seriennummern.SeriennummernItemSql.SeriennummernItemClause(man, artikel, auspraegungId, seriennummer))
		Dim verfallsdatum As Date = ConversionHelper.ToDateTime(man.MainDevice.Lookup.GetValue("Verfallsdatum", "abaSeriennummern", whereClause.ToString))
	End Sub

#End Region ' Email versenden

#Region " Karton "

	Private Shared Sub updateIntervallCounterArtikel(ByVal man As Mandant, ByVal artikel As String, ByVal counter As Int16)
		Dim Sql As New System.Text.StringBuilder
		Try
			Sql.Append("UPDATE ELBELORArtikel")
			Sql.AppendFormat(" SET {0} = {1}", "USER_CharEtikIntervallCounter", counter.ToString)
			Sql.AppendFormat(" WHERE (Mandant = {0}) AND (Artikelnummer = {1})", man.Id.ToString, SqlStrings.ToSqlString(artikel))
		Catch ex As Exception
			Throw
		End Try
	End Sub

#End Region ' Funktionen im Zusammenhang mit den Kartons; Methoden zur Kartonfertigmeldung

#End Region

End Class
