Imports Renlarex.Core
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Engine.Entities
Imports Renlarex.OfficeLine.Shared

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.My.Resources
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.RENROZO.ChargenAnalysen
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports System.Data

Partial Public Class ChargenFunctions

    Public Event MeterInit As EventHandler(Of MeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of MeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of MeterRemoveEventArgs)
    Public Event StatusInit As EventHandler(Of StatusInitEventArgs)
    Public Event StatusRemove As EventHandler(Of StatusRemoveEventArgs)

#Region "Properties / Funktionen"

    ''' <summary>
    ''' Liefert die "aktuelle Charge" für angegebenens Produkt
    ''' Es wird der Arbeitsplan des Mandanten verwendet
    ''' </summary>
    ''' <returns>Chargennummer oder "" wenn keine gefunden / erstellt wird.</returns>
    Public Shared Function CurrentCharge(ByVal man As Mandant,
                                         ByVal artikel As String,
                                         ByVal auspraegungId As Int32,
                                         Optional ByVal maschinennummer As String = "",
                                         Optional ByVal faID As Int32 = 0,
                                         Optional ByVal schichtID As Int32 = 0) As String
        ' An empty article number also raises ArgumentNullException, not only Nothing.
        If Info.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If

        ' An empty result means that no batch was found.
        Dim currentChargenNr As String = CurrentChargeIntern(man, artikel, auspraegungId, maschinennummer, faID, schichtID)

        If Not Info.IsNullOrEmpty(currentChargenNr) Then
            ' Checks for a change without date, target quantity or error list. If a change is
            ' due, an empty string is returned so that callers create a new batch. Callers
            ' cannot tell this apart from "no batch found".
            If CheckChargenwechsel(man, artikel, auspraegungId, currentChargenNr, maschinennummer, faID, schichtID, DateTime.MinValue, 0D, Nothing) Then
                Return String.Empty
            Else
                Return currentChargenNr
            End If
        End If

        Return currentChargenNr
    End Function

    ''' <summary>
    ''' Liefert das Chargenobjekt der aktuellen Charge für angegebenen Artikel
    ''' Es wird der Arbeitsplan des Mandanten verwendet
    ''' </summary>
    ''' <returns>ChargenItem oder Nothing falls keine Charge gefunden oder erzeugt wird.</returns>
    Public Shared Function CurrentChargenItem(ByVal man As Mandant,
                                               ByVal artikel As String,
                                               ByVal auspraegungId As Int32,
                                               Optional ByVal maschinennummer As String = "",
                                               Optional ByVal faID As Int32 = 0,
                                               Optional ByVal schichtID As Int32 = 0) As ChargenItem
        If Info.IsNullOrEmpty(artikel) Then
            Throw New ArgumentNullException("artikel")
        End If

        ' Goes through CurrentCharge, so a batch that is due to change also yields Nothing
        ' here.
        Dim currentChargenNr As String = CurrentCharge(man, artikel, auspraegungId, maschinennummer, faID, schichtID)

        If Not Info.IsNullOrEmpty(currentChargenNr) Then
            Dim chrg As Erweiterungen.Chargen.ChargenItem = ChargenItemDataProvider.GetItem(man, artikel, auspraegungId, currentChargenNr, True)
            ' A batch number with no stored row gives Nothing rather than an exception.
            If chrg Is Nothing Then
                Return Nothing
            End If

            ' Wraps the extension-layer item in this namespace's ChargenItem.
            Return New ChargenItem(chrg)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Erzeugt neues ChargenObjekt und legt die Charge an.
    ''' Verfallsdatum muss gesetzt sein
    ''' </summary>
    ''' <param name="man">aktueller Mandant</param>
    ''' <param name="chargenItem">bestehendes ChargenItem</param>
    ''' <param name="chargennummerDefault">wird als Vorschlagswert für die zu vergebene Chargennummer verwendet, kann auch generiert werden, wenn Parameter leer/null ist.</param>
    ''' <param name="noRecalc">True, wenn Items nicht neu berechnet werden sollen. Normaler Usecase ist aber immer False, d.h. es wird immer neu berechnet.</param>
    ''' <param name="userProperties">benutzerdefinierte Daten (für Charge), alle erwünschten Parameter müssen im Parameter enthalten sein (gilt auch für gelöschte).</param>
    ''' <param name="errors">Fehlerliste</param>
    ''' <param name="etikettSpool">Flag, ob ein Etikett angelegt und gespoolt werden soll (wird derzeit nicht ausgewertet)</param>
    ''' <returns>Nothing wenn nicht erfolgreich.</returns>
    ''' <remarks>Die benutzerdefinierten Parameter wie Maschine usw werden durchgeschleift. Wenn nicht alle Parameter im Item stehen, dann wird das nicht überschrieben.
    ''' Es reicht, das 'MaschinenNr' gesetzt ist, es versucht die entsprechende FaBelID aus der Fertigungsauftragsposition zu ermitteln.</remarks>
    Public Shared Function CreateCharge(ByVal man As Mandant,
                                         ByVal chargenItem As ChargenItem,
                                         ByVal chargennummerDefault As String,
                                         ByVal noRecalc As Boolean,
                                         ByVal userProperties As UserDefinedFieldCollection,
                                         ByVal errors As ApplicationStateInfo,
                                         Optional ByVal etikettSpool As Boolean = True) As ChargenItem

        ' Always uses the OL_CHARGE security application. The batch number default and
        ' noRecalc are passed through from the caller.
        Return CreateChargenItemIntern(man, True, abaEnum.SECURITY_APPS.OL_CHARGE, chargenItem, chargennummerDefault, noRecalc, userProperties, errors, True)

    End Function

    ''' <summary>
    ''' Legt eine Charge für das angegebene Item an (wenns noch nicht existiert).
    ''' Vorgabewerte die interne ChargenNr und Verfallsdatum und muss gesetzt sein.
    ''' </summary>
    ''' <param name="man">aktueller Mandant</param>
    ''' <param name="chargenItem">bestehendes ChargenItem</param>
    ''' <param name="userProperties">UDF für Charge (neu Anlage) sind enthalten</param>
    ''' <param name="errors">Fehlerliste</param>
    ''' <returns>TRUE, wenn neue Charge anglegt wurde<br/>
    ''' FALSE, wenn Fehler oder Charge mit derselben Chargen-Nr. bereits existiert</returns>
    ''' <remarks>Füllt das Item mit allen Daten. Falls die Charge schon existiert, wird sie NICHT überschrieben.
    ''' Es werden nur bestimmte Werte gefüllt: ChargenNr, Verfallsdatum (MHD), Langtext und die benutzerdefinierten Parameter wie Maschine, Schicht.
    ''' Die Menge sind immer "0" oder NULL und müssen mit 'ArtikelSetCharge()' funktion in der Mengenstämme gespeichert.
    ''' Es reicht, das 'MaschinenNr' gesetzt ist, es versucht die entsprechende FaBelID aus der Fertigungsauftragsposition zu ermitteln.
    ''' </remarks>
    Public Shared Function InsertCharge(ByVal man As Mandant,
                                       ByVal chargenItem As ChargenItem,
                                       ByVal userProperties As UserDefinedFieldCollection,
                                       ByVal errors As ApplicationStateInfo) As Boolean

        ' Uses the item's own Charge as the default number and skips recalculation.
        Dim cis As ChargenItem = CreateChargenItemIntern(man, True, abaEnum.SECURITY_APPS.OL_CHARGE, chargenItem, chargenItem.Charge, True, userProperties, errors, True)

        If cis Is Nothing Then
            Return False
        End If

        ' The result reflects whether a batch exists under the returned item's article,
        ' variant and number after the call.
        Return Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ChargeExist(man, cis.Artikelnummer, cis.AuspraegungID, cis.Charge)
    End Function

    ''' <summary>
    ''' Legt eine Charge für das angegebene Item in der mit dem <i>securityApp</i> spezifizierten Anwendung (z.B. IVR) an (wenns noch nicht existiert).
    ''' Vorgabewerte die interne ChargenNr und Verfallsdatum und muss gesetzt sein.
    ''' </summary>
    ''' <param name="man">aktueller Mandant</param>
    ''' <param name="securityApp">ist die WebApp oder ein beliebiger andere, in dem Mandanten angelegte Sicherheitsanwendung</param>
    ''' <param name="chargenItem">bestehendes ChargenItem</param>
    ''' <param name="userProperties">UDF für Charge (neu Anlage) sind enthalten</param>
    ''' <param name="errors">Fehlerliste</param>
    ''' <returns>TRUE, wenn neue Charge anglegt wurde<br/>
    ''' FALSE, wenn Fehler oder Charge mit derselben Chargen-Nr. bereits existiert</returns>
    ''' <remarks>Füllt das Item mit allen Daten. Falls die Charge schon existiert, wird sie NICHT überschrieben.
    ''' Es werden nur bestimmte Werte gefüllt: ChargenNr, Verfallsdatum (MHD), Langtext und die benutzerdefinierten Parameter wie Maschine, Schicht.
    ''' Die Menge sind immer "0" oder NULL und müssen mit 'ArtikelSetCharge()' funktion in der Mengenstämme gespeichert.
    ''' Es reicht, das 'MaschinenNr' gesetzt ist, es versucht die entsprechende FaBelID aus der Fertigungsauftragsposition zu ermitteln.</remarks>
    Public Shared Function InsertCharge2(ByVal man As Mandant,
                                        ByVal securityApp As abaEnum.SECURITY_APPS,
                                        ByVal chargenItem As ChargenItem,
                                        ByVal userProperties As UserDefinedFieldCollection,
                                        ByVal errors As ApplicationStateInfo) As Boolean

        ' Same as InsertCharge, but with the security application supplied by the caller.
        Dim cis As ChargenItem = CreateChargenItemIntern(man, True, securityApp, chargenItem, chargenItem.Charge, True, userProperties, errors, True)

        If cis Is Nothing Then
            Return False
        End If

        Return Global.belnetor.OfficeLine.Wawi.RENROZO.Basic.BasicFunctions.ChargeExist(man, cis.Artikelnummer, cis.AuspraegungID, cis.Charge)
    End Function

    ''' <summary>
    ''' Generiert die Charge für das angegebene ChargenItem 
    ''' </summary>
    ''' <param name="chargenItem">bestehendes Charge-Item</param>
    ''' <param name="errors">Fehlerliste (darf "null" sein)</param>
    ''' <returns>Item oder null falls fehler aufgetreten sind</returns>
    ''' <remarks>Es werden Fehler in das Errors-Object geschrieben.<br/>
    ''' Wird nur als Funktion aufgerufen.</remarks>
    Public Shared Function GenerateCharge(ByVal man As Mandant,
                                          ByVal chargenItem As ChargenItem,
                                          ByVal chargeDefault As String,
                                          ByVal errors As ApplicationStateInfo) As ChargenItem
        ' Loads the mandant's "Charge" user field definitions itself, so callers pass none.
        ' The second argument is False here, while CreateCharge and InsertCharge pass True.
        Return CreateChargenItemIntern(man, False, abaEnum.SECURITY_APPS.OL_CHARGE, chargenItem, If(Info.IsNullOrEmpty(chargeDefault), chargenItem.Charge, chargeDefault), False, man.UserDefinedFieldManager.GetUserDefinedFields("Charge"), errors, True)
    End Function

    ''' <summary>
    ''' Generiert die Charge für das angegebene ChargenItem in der mit dem <i>securityApp</i> spezifizierten Anwendung (z.B. IVR) 
    ''' </summary>
    ''' <param name="man">aktueller Mandant</param>
    ''' <param name="securityApp">ist die WebApp oder ein beliebiger andere, in dem Mandanten angelegte Sicherheitsanwendung</param>
    ''' <param name="chargenItem">bestehendes Charge-Item</param>
    ''' <param name="errors">Fehlerliste (darf "null" sein)</param>
    ''' <returns>Item oder null falls fehler aufgetreten sind</returns>
    ''' <remarks>Es werden Fehler in das Errors-Object geschrieben.<br/>
    ''' Wird nur als Funktion aufgerufen.</remarks>
    Public Shared Function GenerateCharge2(ByVal man As Mandant,
                                          ByVal securityApp As abaEnum.SECURITY_APPS,
                                          ByVal chargenItem As ChargenItem,
                                          ByVal chargeDefault As String,
                                          ByVal errors As ApplicationStateInfo) As ChargenItem
        ' Same as GenerateCharge, but with the security application supplied by the caller.
        Return CreateChargenItemIntern(man, False, securityApp, chargenItem, If(Info.IsNullOrEmpty(chargeDefault), chargenItem.Charge, chargeDefault), False, man.UserDefinedFieldManager.GetUserDefinedFields("Charge"), errors, True)
    End Function

    ''' <summary>
    ''' setzt für angegebenen Artikel die Charge
    ''' </summary>
    ''' <param name="sollmengeFA">Sollmenge des Fertigungsauftrags, wird für die Prüfung des Chargenwechsels verwendet</param>
    ''' <param name="forceNewCharge">True, wenn unabhängig vom Arbeitsplanschlüssel eine neue Charge angelegt werden soll.</param>
    ''' <param name="errors">Fehlerliste (darf "null" sein)</param>
    ''' <returns>False, wenn fehler sonst true. Bei falsch wird die Charge nicht gesetzt und das Objekt wird auch nicht gefüllt.</returns>
    ''' <remarks>Charge wird lediglich gesetzt. Es werden Fehler in das Errors-Object geschrieben.</remarks>
    Public Shared Function ArtikelSetCharge(ByVal man As Mandant,
                                            ByVal chargenItem As ChargenItem,
                                            Optional ByVal sollmengeFA As Decimal = 0,
                                            Optional ByVal forceNewCharge As Boolean = False,
                                            Optional ByVal errors As ApplicationStateInfo = Nothing) As Boolean
        Dim hasLocalErrors As Boolean
        Dim chargNummer As String
        Dim chargenItemNew As Erweiterungen.Chargen.ChargenItem

        ' The item and its article number are required. Both are checked before the Try, so
        ' these exceptions always reach the caller.
        If chargenItem Is Nothing Then
            Throw New ArgumentNullException("chargenItem")
        End If

        If Info.IsNullOrEmpty(chargenItem.Artikelnummer) Then
            Throw New ArgumentException("Artikelnummer")
        End If

        Try
            ' Articles whose batch flag is 0 need no batch. The method returns True without
            ' changing the item or writing errors.
            If ArtikelHelperOL.ArtikelChargenPflichtKennzeichen(man, chargenItem.Artikelnummer) = 0 Then
                Return True
            End If

            ' A missing error list is replaced by a local one, so the calls below can always
            ' log. hasLocalErrors decides later whether to rethrow.
            If errors Is Nothing Then
                errors = New ApplicationStateInfo
                hasLocalErrors = True
            End If

            ' An invalid creation date is set to Now before the batch change check, because
            ' that check uses this date.
            If Not DateTimeHelper.IsValidDate(chargenItem.ErstelltDatum) Then
                chargenItem.ErstelltDatum = Now
            End If

            ' A shift ID of 0 means no shift is set. The current shift ID and number are
            ' filled in together so they stay consistent.
            If chargenItem.SchichtID = 0 Then
                chargenItem.SchichtID = BasicFunctions.CurrentSchichtID(man)
                chargenItem.Schichtnummer = BasicFunctions.CurrentSchichtNummer(man)
            End If

            'Aktuelle Chargennummer erfragen
            chargNummer = CurrentCharge(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargenItem.MaschinenNr, chargenItem.FaBelID)
            'Chargenwechsel prüfen, wenn neu, dann löschen lokal den ChargenNr, um eine neue zu erzeugen
            If Not Info.IsNullOrEmpty(chargNummer) Then
                ' This second check passes the item's creation date, the order's target
                ' quantity and the error list. CurrentCharge checked with MinValue, 0 and
                ' Nothing, so a change that depends on date or quantity is only detected here.
                If CheckChargenwechsel(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargNummer, chargenItem.MaschinenNr, chargenItem.FaBelID, chargenItem.SchichtID, chargenItem.ErstelltDatum, sollmengeFA, errors) Then
                    ' Clearing the number and forcing creation makes the next step build a
                    ' fresh batch instead of reusing the one that is due to change.
                    chargNummer = String.Empty
                    forceNewCharge = True
                End If
            End If

            ' Without a current batch there is nothing to reuse. From here on, forceNewCharge
            ' is always True whenever chargNummer is empty.
            If Not forceNewCharge And Info.IsNullOrEmpty(chargNummer) Then
                forceNewCharge = True
            End If

            If forceNewCharge Then
                Dim chargenItemCreate As ChargenItem
                Dim mhd As DateTime = DateTime.MinValue

                ' The batch number is left empty so that CreateCharge assigns one. Creation
                ' date, machine, order position and shift are copied from the caller so they
                ' end up in the new batch's user fields.
                chargenItemCreate = New ChargenItem(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, "")
                With chargenItemCreate
                    .Verfallsdatum = mhd
                    .Langtext = ""
                    .ErstelltDatum = chargenItem.ErstelltDatum
                    .MaschinenNr = chargenItem.MaschinenNr
                    .FaBelID = chargenItem.FaBelID
                    .SchichtID = chargenItem.SchichtID
                    .Schichtnummer = chargenItem.Schichtnummer
                End With

                ' Passes the mandant's own "Charge" user field definitions and noRecalc False,
                ' so the items are recalculated.
                chargenItemCreate = CreateCharge(man, chargenItemCreate, "", False, man.UserDefinedFieldManager.GetUserDefinedFields("Charge"), errors, True)

                chargNummer = ""
                If Not chargenItemCreate Is Nothing Then
                    chargNummer = chargenItemCreate.Charge
                End If
                chargenItemCreate = Nothing

                ' An empty number means creation failed or returned no number. The item must
                ' not be filled in that case.
                If Info.IsNullOrEmpty(chargNummer) Then
                    errors.AppendErrorWithSource(5105, String.Format(ErrSetCharge_X0, String.Empty),
                                                 String.Concat(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name, "::", System.Reflection.MethodBase.GetCurrentMethod().Name))
                    ' Throws after logging so that control reaches the Catch block. With a
                    ' caller's error list this ends as False; with a local list it propagates.
                    Throw New OfficeLineException(5105, String.Format(ErrSetCharge_X0, String.Empty))
                End If
            Else
                chargNummer = chargNummer
            End If

            'Charge holen und Werte kopieren
            chargenItemNew = ChargenItemDataProvider.GetItem(man, chargenItem.Artikelnummer, chargenItem.AuspraegungID, chargNummer, True)
            ' Copies the stored batch row into the caller's item and marks it Dirty, so the
            ' caller's item carries the batch number and its fields and is seen as changed. If
            ' GetItem returns Nothing here, the exception is handled by the Catch below.
            chargenItemNew.CopyTo(chargenItem, False, True)
            chargenItem.Dirty = True

            ' True only when the item ended up with a non-empty batch number.
            ArtikelSetCharge = Not chargenItem Is Nothing AndAlso Not Info.IsNullOrEmpty(chargenItem.Charge)

        Catch ex As Exception
            ' When the error list was created locally, the caller has no way to read it, so
            ' the exception is rethrown instead of being turned into a False result.
            If hasLocalErrors Then Throw
            ' The generic 5105 error is added only if nothing was recorded yet. The throw
            ' above has already appended its own 5105 entry, so that error is not logged
            ' twice.
            If errors.NumberOfErrors = 0 Then
                errors.AppendErrorWithSource(5105,
                                         String.Format(ErrSetCharge_X0, ex.Message),
                                         String.Concat(System.Reflection.MethodBase.GetCurrentMethod().ReflectedType.Name, "::", System.Reflection.MethodBase.GetCurrentMethod().Name))
            End If
            ArtikelSetCharge = False
        End Try
    End Function

    ''' <summary>
    ''' liefert die Chargendaten, wenn gleiches Item mit Charge vorhanden
    ''' </summary>
    ''' <param name="mhd">optional</param>
    ''' <param name="langtext">optional</param>
    ''' <param name="freigabe">optional</param>
    ''' <param name="sperrgrund">optional</param>
    ''' <param name="freigabedatum">optional</param>
    ''' <param name="freigegebenVon">optional</param>
    ''' <param name="faid">optional</param>
    ''' <param name="schichtID">optional</param>
    ''' <param name="schichtNummer">optional</param>
    ''' <param name="started">optional wenn der Wert nicht vorhanden ist dann ist es Min.Date</param>
    ''' <returns>True, wenn Charge vorhanden</returns>
    Public Shared Function ChargeGetDetails(ByVal man As Mandant,
                                            ByVal artikel As String,
                                            ByVal auspraegungId As Int32,
                                            ByVal charge As String,
                                            Optional ByRef mhd As Date = Nothing,
                                            Optional ByRef langtext As String = Nothing,
                                            Optional ByRef freigabe As Boolean = False,
                                            Optional ByRef sperrgrund As Integer = 0,
                                            Optional ByRef freigabedatum As Date = Nothing,
                                            Optional ByRef freigegebenVon As String = Nothing,
                                            Optional ByRef faid As Integer = 0,
                                            Optional ByRef schichtID As Integer = 0,
                                            Optional ByRef schichtNummer As Int16 = 0,
                                            Optional ByRef started As Date = Nothing) As Boolean
        ' Without an article or a batch number, no query is made and all ByRef outputs keep
        ' the caller's values.
        If Info.IsNullOrEmpty(artikel) Or Info.IsNullOrEmpty(charge) Then
            Return False
        End If

        Using rdr As IGenericReader = ChargenDataProvider.getChargenReader(man, artikel, auspraegungId, charge)

            ' Only the first row is read. The outputs are assigned only when a row exists; on
            ' False they stay as passed in.
            If rdr.Read Then
                mhd = rdr.GetDateTime("Verfallsdatum")
                langtext = rdr.GetString("Langtext")
                ' The release flag is stored as Int16 and converted to Boolean.
                freigabe = ConversionHelper.ToBoolean(rdr.GetInt16("USER_IstFreigegeben"))
                sperrgrund = ConversionHelper.ToInt32(rdr.GetValue("USER_Sperrgrund"))
                freigabedatum = rdr.GetDateTime("USER_Freigabedatum")
                freigegebenVon = rdr.GetString("USER_FreigegebenVon")
                schichtID = ConversionHelper.ToInt32(rdr.GetValue("USER_SchichtID"))
                schichtNummer = ConversionHelper.ToInt16(rdr.GetValue("USER_Schichtnummer"))
                faid = ConversionHelper.ToInt32(rdr.GetValue("USER_FaBelID"))
                ' The start date comes from USER_ErstelltDatum, the creation date stored with
                ' the batch.
                started = rdr.GetDateTime("USER_ErstelltDatum")
                Return True
            Else
                Return False
            End If
        End Using
    End Function

#End Region

End Class
