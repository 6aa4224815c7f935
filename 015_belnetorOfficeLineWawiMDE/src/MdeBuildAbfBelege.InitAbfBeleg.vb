' Prepares the target document (Beleg) for an MDE capture. It first picks purchase or sales from
' the MDE document kind and resolves a reference document. It then either transforms that
' reference into the new document or builds a fresh one from the MDE recipient, copying header
' data, texts and discounts. After that come settings-driven choices of editor and delivery date,
' copying of the reference number, a recipient consistency check and a configurable hook that may
' cancel. Throughout, refBeleg acts as the failure flag, errors collect in Errors, and the result
' is True only when no step has set that flag.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.IntegrationTools

Imports NLog
Imports belnetor.OfficeLine.Wawi.MDE.ConstValues

Partial Public Class MdeBuildAbfBelege
    Inherits MdeBuildBase

#Region "Member"

#End Region

#Region "Public Methods"

#Region "InitAbfBeleg Methode"
    ''' <summary>
    ''' Order matters here. The collective-document lookup must fill VorgangID before the reference
    ''' BelID is resolved from the process, and Initialize or Transform must run before later steps
    ''' read or set document properties. Early returns yield False, and so does any exception, which
    ''' is logged into Errors.
    ''' </summary>
    Private Function InitAbfBeleg() As Boolean
        ' Declared outside the Try so that the Finally block can dispose it even when an exception
        ' is thrown between query and disposal.
        Dim rsVorgang As IGenericRecordset = Nothing
        Try
            ' Keeps the enum default when the MDE kind is neither purchase nor sales. The
            ' kind-specific branches below test only Einkauf or Verkauf, so such a value matches
            ' none of them.
            Dim abfHkz As Erfassungsart

            If MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                abfHkz = Erfassungsart.Einkauf
            ElseIf MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                abfHkz = Erfassungsart.Verkauf
            End If

            ' Reused for two existence checks: first for the collective document's reference,
            ' later for the reference BelID resolved below. It stays False when neither kind
            ' matches.
            Dim [exists] As Boolean

            ' #### ist der Folgebeleg ein Sammelbeleg -> den Referenzbeleg feststellen
            Dim refBeleg As Boolean
            ' For a collective document, the reference id comes from the class-level
            ' ReferenzBelId. The recipient and process id are read from that document and copied
            ' onto the MDE document so that the steps below use them.
            If MdeBeleg.IstSammelbeleg Then
                Dim refEmpf = String.Empty
                Dim refVorID As Integer = 0
                MdeBeleg.ReferenzBelId = ReferenzBelId
                Dim condRef = $"Mandant = {Man.Id}"
                condRef &= $" AND BelID = {MdeBeleg.ReferenzBelId}"

                If abfHkz = Erfassungsart.Einkauf Then
                    [exists] = Man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "KHKEKBelege", condRef)

                    ' The process id is read even when the document row is missing. It is applied
                    ' only when the row exists and a recipient was found.
                    refVorID = Man.MainDevice.GenericConnection.Lookup.GetInt32("VorID", "KHKEKBelegeVorgaenge", condRef)
                    If [exists] Then
                        refEmpf = Man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", "KHKEKBelege", condRef)
                        Dim refBelJahr = Man.MainDevice.GenericConnection.Lookup.GetInt16("Belegjahr", "KHKEKBelege", condRef)
                        Dim refBelNr = Man.MainDevice.GenericConnection.Lookup.GetInt32("Belegnummer", "KHKEKBelege", condRef)
                        ' Purchase numbers use FormatBelegnummerEK, while the sales branch uses
                        ' FormatBelegnummer.
                        MdeBeleg.Referenznummer = Man.WawiMethods.FormatBelegnummerEK(refBelJahr, refBelNr)
                    End If
                ElseIf abfHkz = Erfassungsart.Verkauf Then
                    [exists] = Man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "KHKVKBelege", condRef)

                    refVorID = Man.MainDevice.GenericConnection.Lookup.GetInt32("VorID", "KHKVKBelegeVorgaenge", condRef)
                    If [exists] Then
                        refEmpf = Man.MainDevice.GenericConnection.Lookup.GetString("A0Empfaenger", "KHKVKBelege", condRef)
                        Dim refBelJahr = Man.MainDevice.GenericConnection.Lookup.GetInt16("Belegjahr", "KHKVKBelege", condRef)
                        Dim refBelNr = Man.MainDevice.GenericConnection.Lookup.GetInt32("Belegnummer", "KHKVKBelege", condRef)
                        MdeBeleg.Referenznummer = Man.WawiMethods.FormatBelegnummer(refBelJahr, refBelNr)
                    End If

                End If

                ' An existing reference without a recipient is reported the same way as a missing
                ' reference. Setting the creditor or debtor account can fail on its own and then
                ' returns False without an added message here.
                If [exists] And Not Info.IsNullOrEmpty(refEmpf) Then
                    If abfHkz = Erfassungsart.Einkauf Then
                        If Not MdeBeleg.SetKredKonto(refEmpf) Then
                            Return False
                        End If
                    Else
                        If Not MdeBeleg.SetDebKonto(refEmpf) Then
                            Return False
                        End If
                    End If
                    ' Setting VorgangID here lets the reference resolution below find the document
                    ' through its process when no explicit EK/VK reference is set.
                    MdeBeleg.VorgangID = refVorID
                Else
                    ' %1: Der Referenzbeleg (%2) mit der ID %3 ist nicht vorhanden! Verarbeitung wird abgebrochen.
                    Errors.AppendError(5532, String.Format(My.Resources.errReferenzbelegFehlt, MdeBeleg.Referenznummer, ReferenzBelId))
                End If
            End If

            ' Stops before any target document is created if the MDE data is flagged faulty or any
            ' error was recorded, including the missing-reference error above.
            If MdeBeleg.istFehler Or Errors.Count > 0 Then
                Return False
            End If

            refBeleg = False
            ' Creates a new document of the kind chosen above. Initialize or Transform below then
            ' give it document type, date and year.
            _abfBeleg = New Beleg(Man, abfHkz)

            ' An invalid capture date falls back to today. The time part is dropped so that later
            ' comparisons work on whole days.
            Dim belegdatum As Date = If(DateTimeHelper.IsValidDate(MdeBeleg.Belegdatum), MdeBeleg.Belegdatum, Date.Today)
            belegdatum = belegdatum.Date

            Dim belkz As String = MdeBeleg.Belegkennzeichen


            ' A failed Initialize does not return at once, so the fiscal-year check below can
            ' still add its own error message.
            If Not Beleg.Initialize(belkz, belegdatum, MdeBeleg.Belegjahr) Then refBeleg = True
            ' The period divided by 1000 must match the document year. For example, Periode
            ' 2024003 gives 2024.003, which converts to 2024 and matches Belegjahr 2024.
            If Not (ConversionHelper.ToInt16(Beleg.Periode / 1000.0#) = Beleg.Belegjahr) Then

                refBeleg = True
                ' %1: Das Belegdatum %0 liegt außerhalb des definierten Geschäftsjahres %1.
                Errors.AppendError(5532, String.Format(My.Resources.errBelegdatumX0AusserhalbGeschaeftsjahrX1, Beleg.Belegdatum.ToShortDateString, Beleg.Belegjahr))
            End If

            If refBeleg Then Return False

            'REFBELEG **********
            Dim BelID As Integer
            ' An explicit EK/VK reference id takes precedence. Otherwise the first row of the
            ' process's documents supplies BelID, and the MDE reference type and id are filled
            ' from it so that the reference-number step further down can match.
            If (MdeBeleg.ReferenzTyp = "EK" OrElse MdeBeleg.ReferenzTyp = "VK") AndAlso MdeBeleg.ReferenzBelId > 0 Then
                BelID = MdeBeleg.ReferenzBelId
            ElseIf MdeBeleg.VorgangID > 0 Then
                rsVorgang = mrsVorgangGetBelege(Man, 0, MdeBeleg.VorgangID, abfHkz)
                If Not rsVorgang.EOF Then
                    BelID = ConversionHelper.ToInt32(rsVorgang("BelegID"))
                    If MdeBeleg.ReferenzTyp <> "EK" AndAlso MdeBeleg.ReferenzTyp <> "VK" Then
                        If abfHkz = Erfassungsart.Einkauf Then
                            MdeBeleg.ReferenzTyp = "EK"
                        ElseIf abfHkz = Erfassungsart.Verkauf Then
                            MdeBeleg.ReferenzTyp = "VK"
                        End If
                    End If
                    MdeBeleg.ReferenzBelId = ConversionHelper.ToInt32(rsVorgang("BelegID"))
                End If
                ' Released as soon as the first row has been read. The Finally block disposes it
                ' again on every exit path.
                ToolsErrors.DisposeRecordset(rsVorgang)
            End If
            ' With a reference BelID, the new document comes from Transform of that reference.
            ' Without one, it is built up from the MDE recipient and optional header data.
            If BelID > 0 Then

                Dim condition As String
                condition = $"Mandant = {Man.Id}"
                condition &= $" AND BelID = {BelID}"

                If abfHkz = Erfassungsart.Einkauf Then
                    [exists] = Man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "KHKEKBelege", condition)

                ElseIf abfHkz = Erfassungsart.Verkauf Then
                    [exists] = Man.MainDevice.GenericConnection.Lookup.RowExists("BelID", "KHKVKBelege", condition)

                End If

                If [exists] Then
                    ' A missing reference row and a failed Transform are treated the same: both
                    ' set the failure flag and report the reference as missing.
                    If Not Beleg.Transform(BelID, belkz, belegdatum, MdeBeleg.Belegjahr, False, True) Then
                        refBeleg = True
                    End If
                Else
                    refBeleg = True
                End If

                ' Set before the failure check so the property exists even on the error path. It
                ' is set again further down for both branches.
                Beleg.UserProperty("USER_MdeErfasser") = MdeBeleg.MdeErfasser

                If refBeleg Then
                    ' %1: Der Referenzbeleg (%2) mit der ID %3 ist nicht vorhanden! Verarbeitung wird abgebrochen.
                    Errors.AppendError(5532, String.Format(My.Resources.errReferenzbelegFehlt, MdeBeleg.Referenznummer, BelID))
                    Return False
                End If

            Else
                ' The recipient must be accepted by the MDE document first and then by the
                ' document account. Either failure returns False.
                If Not MdeBeleg.SetEmpfaenger(MdeBeleg.Empfaenger) Then
                    Return False
                End If

                If Not Beleg.SetKonto(MdeBeleg.Empfaenger, False) Then
                    refBeleg = True
                    Return False
                End If

                ' The exchange rate is looked up for the document currency at the period that
                ' Initialize set.
                Beleg.Fremdwaehrungskurs = Man.WaehrungsManager.GetWaehrung(Beleg.Wkz).
                                    GetRate(Man.Id, Beleg.Periode, WaehrungskursTyp.Beleg)

                Dim refMdeBeleg As Beleg = Nothing
                ' Reached when a reference id exists but did not become the Transform source, for
                ' example when its type is neither EK nor VK. Only header data is copied from it.
                ' A PPS loading document of the sales kind also loads a sales document.
                If Not Info.IsNullOrEmpty(MdeBeleg.ReferenzBelId) Then
                    If MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                        refMdeBeleg = New Beleg(Man, Erfassungsart.Einkauf)
                    ElseIf MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                        refMdeBeleg = New Beleg(Man, Erfassungsart.Verkauf)
                    ElseIf MdeBelegarten.MdeBelegartIstPpsVerladungVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                        refMdeBeleg = New Beleg(Man, Erfassungsart.Verkauf)
                    End If
                    If refMdeBeleg.Load(MdeBeleg.ReferenzBelId) Then


                        ' Customer number and one-time-customer flag exist only on sales
                        ' documents, so they are copied only for sales.
                        If abfHkz = Erfassungsart.Verkauf Then
                            ' Kunden aus Auftrag übernehmen:
                            Beleg.VKA0AdressNummer = refMdeBeleg.VKA0AdressNummer
                            Beleg.VKIstA0Einmalkunde = refMdeBeleg.VKIstA0Einmalkunde
                        End If

                        Beleg.A0Name1 = refMdeBeleg.A0Name1
                        Beleg.A0Name2 = refMdeBeleg.A0Name2
                        Beleg.A0Ort = refMdeBeleg.A0Ort
                        Beleg.A0Postleitzahl = refMdeBeleg.A0Postleitzahl
                        Beleg.A0Strasse = refMdeBeleg.A0Strasse
                        Beleg.A0Zusatz = refMdeBeleg.A0Zusatz
                        Beleg.A0Anrede = refMdeBeleg.A0Anrede
                        Beleg.A0Konto = refMdeBeleg.A0Konto
                        Beleg.A0Land = refMdeBeleg.A0Land
                        Beleg.A0Matchcode = refMdeBeleg.A0Matchcode
                        Beleg.A1Anrede = refMdeBeleg.A1Anrede
                        Beleg.A1Land = refMdeBeleg.A1Land
                        Beleg.A1Name1 = refMdeBeleg.A1Name1
                        Beleg.A1Name2 = refMdeBeleg.A1Name2
                        Beleg.A1Zusatz = refMdeBeleg.A1Zusatz
                        Beleg.A1Ort = refMdeBeleg.A1Ort
                        Beleg.A1Postleitzahl = refMdeBeleg.A1Postleitzahl
                        Beleg.A1Strasse = refMdeBeleg.A1Strasse
                        Beleg.A1Zusatz = refMdeBeleg.A1Zusatz
                        Beleg.Liefertermin = refMdeBeleg.Liefertermin
                        Beleg.Lieferwoche = refMdeBeleg.Lieferwoche
                        ' Texte aus Referenzbeleg übernehmen, wenn Stamm:
                        If ConversionHelper.ToInt16(Man.PropertyManager.GetValue(40037)) = 1 Then
                            Beleg.Kopftext = refMdeBeleg.Kopftext
                            Beleg.Fusstext = refMdeBeleg.Fusstext
                        Else
                            Beleg.ReadStandardTexte(True)
                        End If
                        ' All three discount slots are copied as a set: rate, amount, basis, text
                        ' and absolute flag.
                        Beleg.Rabatt1 = refMdeBeleg.Rabatt1
                        Beleg.Rabattbetrag1 = refMdeBeleg.Rabattbetrag1
                        Beleg.Rabattbasis1 = refMdeBeleg.Rabattbasis1
                        Beleg.Rabatt2 = refMdeBeleg.Rabatt2
                        Beleg.Rabattbetrag2 = refMdeBeleg.Rabattbetrag2
                        Beleg.Rabattbasis2 = refMdeBeleg.Rabattbasis2
                        Beleg.Rabatt3 = refMdeBeleg.Rabatt3
                        Beleg.Rabattbetrag3 = refMdeBeleg.Rabattbetrag3
                        Beleg.Rabattbasis3 = refMdeBeleg.Rabattbasis3
                        Beleg.Rabatttext1 = refMdeBeleg.Rabatttext1
                        Beleg.Rabatttext2 = refMdeBeleg.Rabatttext2
                        Beleg.Rabatttext3 = refMdeBeleg.Rabatttext3
                        Beleg.HatAbsolutrabatt1 = refMdeBeleg.HatAbsolutrabatt1
                        Beleg.HatAbsolutrabatt2 = refMdeBeleg.HatAbsolutrabatt2
                        Beleg.HatAbsolutrabatt3 = refMdeBeleg.HatAbsolutrabatt3
                    End If
                Else
                    ' Einstellungen der Belegart Texte und Zuschläge
                    ' ansonsten werden Matchcodes berechnet
                    Beleg.ReadStandardTexte(True)
                    ' Without any reference, the document type's mandatory tiered discounts and
                    ' surcharges are applied alongside its standard texts.
                    Beleg.ReadObligatorischeStaffelrabatte()
                    Beleg.ReadObligatorischeZuschlaege()
                End If

                ' Vorgang auch übernehmen, wenn Beleg weder Referenzbeleg noch Folgebeleg ist!!!, also richtiger Datenheader!!!
                ' Wenn aus einem Schnellkunden der Kunde wurde, fehlte anscheinend die Ermittlung des Matchcodes
                If MdeBeleg.VorgangID > 0 And Not Beleg.VorgangsHandle = MdeBeleg.VorgangID Then
                    ' The process handle is attached only when it differs from the current one.
                    ' The main process handle is filled only while it is still 0.
                    Beleg.SetVorgangsHandle(MdeBeleg.VorgangID)
                    If Beleg.Hauptvorgang IsNot Nothing Then
                        If Beleg.Hauptvorgang.Handle = 0 Then
                            Beleg.Hauptvorgang.Handle = MdeBeleg.VorgangID
                        End If
                    End If
                End If
                ' The main process matchcode is taken from the purchase or sales process,
                ' depending on the kind.
                If MdeBeleg.VorgangID > 0 Then
                    If abfHkz = Erfassungsart.Einkauf Then
                        Beleg.HauptvorgangsMatchcode = VorgangHelper.GetEKVorgangsMatchcode(Man, MdeBeleg.VorgangID)
                    Else
                        Beleg.HauptvorgangsMatchcode = VorgangHelper.GetVKVorgangsMatchcode(Man, MdeBeleg.VorgangID)
                    End If
                End If
            End If

            ' Switches read from settings for purchase and sales. Only the value 1 enables them.
            Dim ekMdeKompensation As Int16 = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200427))

            Dim VkMdeKompensation As Int16 = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200428))

            Dim ekMdeKompensationDatum As Boolean
            ' The same flag serves both kinds despite its prefix. Purchase also accepts the
            ' returns statistic, while sales checks only the delivered statistic and stock
            ' posting.
            If abfHkz = Erfassungsart.Einkauf Then
                If ekMdeKompensation = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.GleichgewichtsStatistikRetour Or Beleg.Belegart.Lagerbuchung) Then

                    ekMdeKompensationDatum = True
                End If
            ElseIf abfHkz = Erfassungsart.Verkauf Then
                If VkMdeKompensation = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.Lagerbuchung) Then
                    ekMdeKompensationDatum = True
                End If
            End If

            Beleg.UserProperty("USER_MdeErfasser") = MdeBeleg.MdeErfasser

            ' Same pattern as the compensation switch, using two further settings. The flag
            ' decides whether the MDE capturer becomes the editor.
            Dim ekMdeDatum As Int16 = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200455))

            Dim vkMdeDatum As Int16 = ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200456))
            Dim mdeDatum As Boolean

            If abfHkz = Erfassungsart.Einkauf Then
                If ekMdeDatum = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.GleichgewichtsStatistikRetour Or Beleg.Belegart.Lagerbuchung) Then

                    mdeDatum = True
                End If
            ElseIf abfHkz = Erfassungsart.Verkauf Then
                If vkMdeDatum = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.Lagerbuchung) Then
                    mdeDatum = True
                End If
            End If

            Dim Bearbeiter As String
            ' Fallback chain for the editor. For example, with mdeDatum False, an empty editor
            ' from the reference and an empty MDE Bearbeiter, the current user's name is used.
            If mdeDatum And Not Info.IsNullOrEmpty(MdeBeleg.MdeErfasser) Then
                Bearbeiter = MdeBeleg.MdeErfasser
            Else
                Bearbeiter = GetOLBearbeiter(Man, MdeBeleg.ReferenzBelId, abfHkz)
                If Info.IsNullOrEmpty(Bearbeiter) Then
                    If Not Info.IsNullOrEmpty(MdeBeleg.Bearbeiter) Then
                        Bearbeiter = MdeBeleg.Bearbeiter
                    Else
                        Bearbeiter = Man.Benutzer.Name
                    End If
                End If
            End If
            If Beleg.Bearbeiter <> Bearbeiter Then
                Beleg.Bearbeiter = Bearbeiter
            End If

            ' Without compensation, the delivery date is read again from the stored reference row,
            ' using a ReadUnCommitted table hint. This overrides what Transform or the header copy
            ' set.
            If Not ekMdeKompensationDatum And BelID > 0 Then

                Dim tablename As String = "KHKVKBelege"
                If Beleg.Erfassungsart = Erfassungsart.Einkauf Then
                    tablename = "KHKEKBelege"
                End If
                Dim condition As String
                condition = $"Mandant = {Man.Id.ToString()} And BelID = {BelID}"
                Beleg.Liefertermin = Man.MainDevice.GenericConnection.Lookup.GetDateTime("Liefertermin", $"{tablename} With (ReadUnCommitted)", condition)

            End If

            ' Starts from the document's current delivery date and falls back to the capture date
            ' when that date is invalid.
            Dim neuLiefertermin As DateTime = Beleg.Liefertermin

            If Not DateTimeHelper.IsValidDate(neuLiefertermin) Then
                neuLiefertermin = MdeBeleg.Belegdatum.Date
            End If

            ' After this block, neuLiefertermin is the capture date only when compensation
            ' applies and that date is valid. Otherwise the document's current delivery date
            ' is kept if valid, else the capture date from above.
            If ekMdeKompensationDatum And DateTimeHelper.IsValidDate(MdeBeleg.Belegdatum) Then
                neuLiefertermin = MdeBeleg.Belegdatum.Date

            ElseIf DateTimeHelper.IsValidDate(Beleg.Liefertermin) Then
                neuLiefertermin = Beleg.Liefertermin

            End If

            Dim liefertermChanged As Boolean
            ' Only the date parts are compared. The flag records whether the document's delivery
            ' date actually moved.
            If Not Beleg.Liefertermin.Date = neuLiefertermin.Date Then
                Beleg.Liefertermin = neuLiefertermin.Date
                liefertermChanged = True
            End If
            ' The delivery week is always recomputed from the delivery date with the DIN 1355
            ' calendar week, even when the date is unchanged.
            Beleg.Lieferwoche = CalendarWeekDIN1355.FromDate(Beleg.Liefertermin).ToInt32

            ' Position delivery dates are refreshed only under compensation, and only when the
            ' date changed, is valid and the document already has positions.
            If ekMdeKompensationDatum And liefertermChanged Then
                If DateTimeHelper.IsValidDate(Beleg.Liefertermin) And Beleg.Positionen.Count > 0 Then _
                    RefreshLiefertermin(Man, Beleg)
            End If

            ' Valuta Datum initialisieren
            InitValutaDate(Beleg)

            ' Reference data is handled only for document types whose VKProjekt value is 0.
            If Beleg.Belegart.VKProjekt = 0 Then
                ' ReferenzBeleg Infos übernehmen
                ' Da RefBeleg bei Transform bereits übernommen wurden, nur prüfen,
                ' ob noch ReferenzBeleg fehlt, bei EK, bzw. VK, bzw. nur ein neuer Beleg (kein Referenzbeleg)
                If Not Info.IsNullOrEmpty(BelID) And Info.IsNullOrEmpty(Beleg.HandleReferenzbeleg) Then
                    Beleg.HandleReferenzbeleg = BelID


                End If
                ' The reference number is copied only when the document's reference matches the
                ' MDE reference id. It never overwrites a number the document already has.
                If Beleg.HandleReferenzbeleg = MdeBeleg.ReferenzBelId Then
                    If Not MdeBeleg.IstSammelbeleg Then
                        If Not Info.IsNullOrEmpty(MdeBeleg.Referenznummer) And Info.IsNullOrEmpty(Beleg.Referenznummer) Then
                            Beleg.Referenznummer = MdeBeleg.Referenznummer
                        End If
                    Else
                        ' Bei einem Sammelbeleg die Referenzbelegnummer aus der ersten verbuchten Position übernehmen!
                        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionen
                            For Each refPos As MdePositionReferenz In mdePos.MdePosReferenzen
                                If Not Info.IsNullOrEmpty(refPos.Referenznummer) And Info.IsNullOrEmpty(Beleg.Referenznummer) Then
                                    Beleg.Referenznummer = refPos.Referenznummer
                                    Exit For
                                End If
                            Next
                            If Not Info.IsNullOrEmpty(Beleg.Referenznummer) Then Exit For
                        Next
                    End If
                End If
            End If

            If Not refBeleg Then
                ' The recipient comparison is case-insensitive. A mismatch is accepted only when
                ' the MDE recipient equals the account configured for the kind in settings
                ' 250200445 (purchase) or 250200446 (sales).
                If UCase(Beleg.A0Konto) <> UCase(MdeBeleg.Empfaenger) Then
                    If abfHkz = Erfassungsart.Einkauf Then
                        If UCase(MdeBeleg.Empfaenger) = UCase(ConversionHelper.ToString(Man.PropertyManager.GetValue(250200445))) Then

                            ' ok
                        Else
                            refBeleg = True
                            ' A mismatch sets the failure flag but does not return. The SEPA
                            ' refresh and user fields still run, and only the hook below is
                            ' skipped.
                            Errors.AppendError(5532, "Referenzbeleg und MDE-Beleg haben abweichende Empfänger!")
                        End If
                    ElseIf abfHkz = Erfassungsart.Verkauf Then
                        If UCase(MdeBeleg.Empfaenger) = UCase(ConversionHelper.ToString(Man.PropertyManager.GetValue(250200446))) Then
                            ' ok
                        Else
                            refBeleg = True
                            Errors.AppendError(5532, "Referenzbeleg und MDE-Beleg haben abweichende Empfänger!")
                        End If
                    End If
                End If
            End If

            Beleg.RefreshSepaMandat(True, False)

            ' Benutzerfelder füllen
            UpdateUserFields()

            If Not refBeleg Then
                ' The hook context wraps this builder and the shared Errors. The hook runs only
                ' when no failure has occurred so far, and setting Cancel turns the result into
                ' False.
                Dim cntx As New GarritixContextMdeBuildAbf(Me, Errors)
                Man.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBuildAbfAfterInitBeleg), cntx)
                If cntx.Cancel Then refBeleg = True
            End If

            ' Document errors are copied into Errors only when the MDE document does not share
            ' that very collection.
            If Not MdeBeleg.Errors Is Errors Then
                Beleg.Errors.CopyTo(Errors)
            End If
            Return Not refBeleg

        Catch ex As Exception
            ' The exception is logged into Errors. With no Return in the Catch block, the function
            ' yields the Boolean default, False.
            LogError(ex, Errors)

        Finally
            ' Covers the exception path: a recordset opened before an exception is still released
            ' here.
            ToolsErrors.DisposeRecordset(rsVorgang)
        End Try
    End Function

#End Region

#End Region

#Region "Private Methods"

#End Region

End Class
