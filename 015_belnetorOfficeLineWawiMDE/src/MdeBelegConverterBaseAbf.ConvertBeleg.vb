' Turns a source Beleg into an MdeBeleg in two stages: ConvertBelegkopf fills the header and
' ConvertBelegPositionen transfers the positions. MdeBeleg is shared state across calls. For a
' single release a new MdeBeleg is built each time, while in a collective release
' (IstSammelbelegFreigabe) an existing one is reused and further source documents are merged into
' it. The header stage decides between purchase and sales handling, sets the account and reference
' type, and copies address, shipping, user fields, memo and printer settings. The position stage
' takes either the positions named in posIdList or all positions of one type, works out a quantity
' for each, and passes on only positive quantities. Both methods wrap their work in
' StatusSet/StatusReset events and rethrow every exception.
Option Strict On
Option Explicit On

Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.MDE.MdeEnum
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Wawi.Extension
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.Shared.Data
Imports belnetor.Sage100.Integration.Data
Imports NLog

Partial Public MustInherit Class MdeBelegConverterBaseAbf
    Inherits MdeBelegConverterBase

#Region "Events"


#End Region

#Region "Interne Variablen"

#End Region

#Region "Konvertieren von Abf-Beleg (Quelle) Kopf in Mde-Beleg (Ziel) Kopf"
    ''' <summary>
    ''' Kopfdaten in bestehenden MdeBeleg übernehmen oder neu erstellen
    ''' </summary>
    ''' <param name="quellBeleg">Fremdbeleg</param>
    Public Overrides Sub ConvertBelegkopf(ByVal quellBeleg As Object)
        ' DirectCast throws an InvalidCastException when the caller passes anything other than a
        ' Beleg, so this converter only accepts Beleg sources.
        Dim abfBeleg As Beleg = DirectCast(quellBeleg, Beleg)
        LoggerNLog.Info($"Freigabe Abf (ConvertBelegkopf): {abfBeleg.Erfassungsart}::{abfBeleg.Handle}")

        Try

            ' Paired with the StatusReset raised in the Finally block, so the status is cleared on
            ' both success and failure.
            RaiseEvent StatusSet(Me, New Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs(My.Resources.StatusBelegWirdInitialisiert))

            ' And binds tighter than Or in VB, so this reads: not a collective release, or a
            ' collective release whose MdeBeleg does not exist yet. A single release therefore
            ' always starts a fresh MdeBeleg. A collective release creates one only on the first
            ' source document, and later documents are merged into it without changing its
            ' account.
            If Not (IstSammelbelegFreigabe) Or IstSammelbelegFreigabe And MdeBeleg Is Nothing Then

                ' MdeBeleg im Ziel anlegen
                MdeBeleg = New MdeBeleg
                ' The year and MdeBelegart.Kennzeichen come from class state, so these must be set
                ' before ConvertBelegkopf is called.
                MdeBeleg.Initialize(Man, Belegjahr, MdeBelegart.Kennzeichen)

                ' Belegkennzeichen für MdeBeleg setzen
                SetBelegkennzeichenZielInMdeBeleg(Man, MdeBeleg, abfBeleg)

                ' Logged after SetBelegkennzeichenZielInMdeBeleg, so the entry shows the
                ' identifier just assigned to the new target document.
                LoggerNLog.Info($"Freigabe Abf (ConvertBelegkopf): MDE-Beleg {MdeBeleg.MdeBelegKennzeichen}")

                ' Startzeitpunkt Bearbeitung
                SetTimestamp(MdeBeleg, MDE_TIMESTAMP.MDE_TIMESTAMP_START)

                ' Empfänger (Debitor oder Kreditor) setzen
                ' Achtung: Erfassungsart erst als BelegART setzen, Freigabe aus Lieferschein/Wareneingang hat BelegART = 0 !!!
                Dim vorgangErfassungsartFromBelegart As Erfassungsart = CType(0, Erfassungsart)
                ' Laufender Vorgang wird im Abf-Lieferschein/Wareneingang gesucht
                Try
                    ' The helper works from the freshly initialized MdeBeleg. Any exception it
                    ' raises is swallowed, which leaves the value at 0 so that the fallback below
                    ' decides instead.
                    Dim helperAbf As New MdeBelegArtHelper
                    helperAbf.Initialize(Man, MdeBeleg)
                    If helperAbf.AbfBelegArt IsNot Nothing Then
                        vorgangErfassungsartFromBelegart = helperAbf.AbfBelegArt.Erfassungsart
                    End If
                Catch ex As Exception

                End Try

                ' Fallback order when no running document type was found: a purchase MdeBelegart
                ' gives 4100, a sales MdeBelegart gives 4000, and otherwise the class's own
                ' Erfassungsart property is used.
                If vorgangErfassungsartFromBelegart = 0 Then
                    ' kein Abf-Lieferschein/Wareneingang mit dem aktuellen Vorgang gefunden
                    If MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                        vorgangErfassungsartFromBelegart = CType(4100, Erfassungsart)
                    ElseIf MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                        vorgangErfassungsartFromBelegart = CType(4000, Erfassungsart)
                    Else
                        vorgangErfassungsartFromBelegart = Erfassungsart
                    End If
                End If

                ' Vorgangsart !!!
                If vorgangErfassungsartFromBelegart = 4100 Then
                    ' Only 4100 is treated as purchase, so the recipient is booked as a creditor
                    ' account. Every other value, including 4000 or an unrecognised one, goes to
                    ' the debtor branch. A failed assignment aborts the release with the summary
                    ' of MdeBeleg.Errors.
                    If Not (MdeBeleg.SetKredKonto(GetBelegEmpfaenger(abfBeleg))) Then
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(
                            $"Belegfreigabe abgebrochen. {MdeBeleg.Errors.GetDescriptionSummary}")
                    End If
                Else
                    ' Debtor branch: any failure here also aborts the whole header conversion with
                    ' the collected error text.
                    If Not (MdeBeleg.SetDebKonto(GetBelegEmpfaenger(abfBeleg))) Then
                        Throw New Renlarex.OfficeLine.Shared.OfficeLineException(
                            $"Belegfreigabe abgebrochen. {MdeBeleg.Errors.GetDescriptionSummary}")
                    End If

                End If
            End If

            ' Referenz-Typ bestimmen
            ' Achtung: Erfassungsart erst als BelegART setzen, Freigabe aus Lieferschein/Wareneingang hat BelegART = 0 !!!
            Dim vorgangErfassungsart As Erfassungsart = CType(0, Erfassungsart)
            ' Laufender Vorgang wird im Abf-Lieferschein/Wareneingang gesucht
            Try
                ' Runs the same lookup and fallback as above, but for every call, including
                ' collective releases where the account block was skipped. This way ReferenzTyp is
                ' set even when an existing MdeBeleg is reused.
                Dim helperAbf As New MdeBelegArtHelper
                helperAbf.Initialize(Man, MdeBeleg)
                If helperAbf.AbfBelegArt IsNot Nothing Then
                    vorgangErfassungsart = helperAbf.AbfBelegArt.Erfassungsart
                End If
            Catch ex As Exception

            End Try

            ' Example: no running document was found and the MdeBelegart is classed as sales, so
            ' the value becomes 4000 and ReferenzTyp below becomes "VK".
            If vorgangErfassungsart = 0 Then
                ' kein Abf-Lieferschein/Wareneingang mit dem aktuellen Vorgang gefunden
                If MdeBelegarten.MdeBelegartIstEK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                    vorgangErfassungsart = CType(4100, Erfassungsart)
                ElseIf MdeBelegarten.MdeBelegartIstVK(Man, MdeBeleg.MdeBelegKennzeichen) Then
                    vorgangErfassungsart = CType(4000, Erfassungsart)
                Else
                    vorgangErfassungsart = Erfassungsart
                End If
            End If

            ' Vorgangsart !!!
            If vorgangErfassungsart = 4100 Then
                ' Only 4100 yields "EK". Every other Erfassungsart value yields "VK".
                MdeBeleg.ReferenzTyp = "EK"
            Else
                MdeBeleg.ReferenzTyp = "VK"
            End If

            ' In a collective release the header holds no data specific to any one source
            ' document. References get -1 and text fields get the Diverse resource, while the
            ' address and delivery date are merged as shown below.
            If IstSammelbelegFreigabe Then
                ' Sammelbeleg ?

                LoggerNLog.Info("Freigabe Abf (ConvertBelegkopf -> IstSammelbelegFreigabe)")

                MdeBeleg.IstSammelbeleg = True
                ' -1 marks the absence of a single source document, in contrast to the single
                ' release, which stores the source Handle.
                MdeBeleg.ReferenzBelId = -1  ' -1 für keine Referenz auf einen Fremdwawibeleg

                MdeBeleg.Bestellnummer = My.Resources.Diverse

                MdeBeleg.Referenznummer = My.Resources.Diverse

                ' Matchcode, recipient, shipping method and delivery condition are filled with the
                ' placeholder only when they are still blank, so values already present on the
                ' reused MdeBeleg are kept.
                If String.IsNullOrWhiteSpace(MdeBeleg.Matchcode) Then
                    MdeBeleg.Matchcode = My.Resources.Diverse
                End If
                If String.IsNullOrWhiteSpace(MdeBeleg.ReferenzA0Empfaenger) Then
                    MdeBeleg.ReferenzA0Empfaenger = My.Resources.Diverse
                End If

                If String.IsNullOrWhiteSpace(MdeBeleg.Versandart) Then
                    MdeBeleg.Versandart = My.Resources.Diverse
                End If
                If String.IsNullOrWhiteSpace(MdeBeleg.Lieferbedingung) Then
                    MdeBeleg.Lieferbedingung = My.Resources.Diverse
                End If

                ' The first merged document that brought an address (ReferenzA1AdressNr > 0) has
                ' it cleared again. After that the number is -1 and this block is skipped for
                ' later documents.
                If MdeBeleg.ReferenzA1AdressNr > 0 Then
                    MdeBeleg.ReferenzA1AdressNr = -1  ' keine Referenz auf eine Lieferantenadresse
                    MdeBeleg.A1Anrede = ""
                    MdeBeleg.A1Name1 = ""
                    MdeBeleg.A1Name2 = ""
                    MdeBeleg.A1Strasse = ""
                    MdeBeleg.A1PLZ = ""
                    MdeBeleg.A1Ort = ""
                    MdeBeleg.A1Land = ""
                End If

                MdeBeleg.VorgangID = -1  ' -1 für keinen Vorgang
                ' Keeps the earliest valid delivery date across all merged documents. Example:
                ' MdeBeleg holds the 10th and the next source holds the 5th, so the date becomes
                ' the 5th. A source holding the 20th leaves it unchanged, and an invalid source
                ' date is ignored.
                If DateTimeHelper.IsValidDate(abfBeleg.Liefertermin) Then
                    If Not DateTimeHelper.IsValidDate(MdeBeleg.Liefertermin) Or MdeBeleg.Liefertermin > abfBeleg.Liefertermin Then
                        MdeBeleg.Liefertermin = abfBeleg.Liefertermin
                    End If
                End If

                ' Standort
                If abfBeleg.UserProperties.Contains("USER_Standort") Then
                    ' Together with the comparison below, whenever the source carries
                    ' USER_Standort the MdeBeleg ends up with that value. The last merged document
                    ' therefore decides the location.
                    If String.IsNullOrWhiteSpace(MdeBeleg.Standort) Then
                        MdeBeleg.Standort =
                            ConversionHelper.ToString(abfBeleg.UserProperties.Item("USER_Standort").Value)
                    End If
                    If Not MdeBeleg.Standort =
                           ConversionHelper.ToString(abfBeleg.UserProperties.Item("USER_Standort").Value _
                                   ) Then
                        MdeBeleg.Standort =
                            ConversionHelper.ToString(abfBeleg.UserProperties.Item("USER_Standort").Value _
                                    )
                    End If
                End If

            Else
                ' Single release: the header mirrors the one source document so that the MDE
                ' document can be traced back to it.
                LoggerNLog.Info("Freigabe Abf (ConvertBelegkopf -> keine IstSammelbelegFreigabe)")

                MdeBeleg.IstSammelbeleg = False
                ' The source Handle is stored so the MDE document can be linked back to its source
                ' document.
                MdeBeleg.ReferenzBelId = abfBeleg.Handle  ' Referenznummer in MDE-Beleg übernehmen, um Bezug zum Original-Fremdbeleg zu behalten

                ' The source's own reference number becomes the order number, while Referenznummer
                ' gets a newly built value from CreateMdeReferenznummerAbf.
                MdeBeleg.Bestellnummer = abfBeleg.Referenznummer

                MdeBeleg.Referenznummer = CreateMdeReferenznummerAbf(abfBeleg)

                ' Copies the recipient account and the full delivery address one to one from the
                ' source.
                MdeBeleg.ReferenzA0Empfaenger = abfBeleg.A0Konto
                MdeBeleg.ReferenzA1AdressNr = abfBeleg.A1AdressNummer
                MdeBeleg.A1Anrede = abfBeleg.A1Anrede
                MdeBeleg.A1Name1 = abfBeleg.A1Name1
                MdeBeleg.A1Name2 = abfBeleg.A1Name2
                MdeBeleg.A1Zusatz = abfBeleg.A1Zusatz
                MdeBeleg.A1Strasse = abfBeleg.A1Strasse
                MdeBeleg.A1PLZ = abfBeleg.A1Postleitzahl
                MdeBeleg.A1Ort = abfBeleg.A1Ort
                ' The country, shipping method and delivery condition are stored as texts, not
                ' codes. GruppenData.GetBezeichnung looks up each code in the group given by the
                ' numeric id inside the current connection and transaction.
                MdeBeleg.A1Land = GruppenData.GetBezeichnung(
                    Man.MainDevice.RealConnection,
                    Man.MainDevice.RealTransaction,
                    Man.Id,
                    6,
                    abfBeleg.A1Land,
                    True)

                ' Same lookup as for the country, using a different group id for the shipping
                ' code.
                MdeBeleg.Versandart = GruppenData.GetBezeichnung(
                    Man.MainDevice.RealConnection,
                    Man.MainDevice.RealTransaction,
                    Man.Id,
                    40008,
                    abfBeleg.Versand,
                    True)

                ' Same lookup again, for the delivery condition code.
                MdeBeleg.Lieferbedingung = GruppenData.GetBezeichnung(
                    Man.MainDevice.RealConnection,
                    Man.MainDevice.RealTransaction,
                    Man.Id,
                    40011,
                    abfBeleg.Lieferbedingung,
                    True)

                ' Matchcode, running-document id and delivery date are copied unchanged, unlike
                ' the collective release, which sets -1 and the earliest date.
                MdeBeleg.Matchcode = abfBeleg.A0Matchcode

                ' Unlike the collective release, which sets -1, the running-document id of the
                ' source is kept.
                MdeBeleg.VorgangID = abfBeleg.VorgangsHandle
                ' The delivery date is copied unchanged, without the earliest-date comparison used
                ' in collective releases.
                MdeBeleg.Liefertermin = abfBeleg.Liefertermin
                ' Standort
                If abfBeleg.UserProperties.Contains("USER_Standort") Then
                    ' The location is copied only when the source has USER_Standort. Otherwise the
                    ' value set by Initialize stays.
                    MdeBeleg.Standort =
                        ConversionHelper.ToString(abfBeleg.UserProperties.Item("USER_Standort").Value)
                End If
            End If

            ' Beleg im Ziel in Bearbeitung durch Benutzer mit Nr. (Beleg kann ohne Warnung bearbeitet werden)
            MdeBeleg.MdeErfasser = Man.Benutzer.Name

            ' Beleg im Ziel als Sollbeleg
            MdeBeleg.IstSollBeleg = True

            ' Beleg für Einlesen im Ziel sperren (solange Daten eingelesen werden)
            MdeBeleg.InBearbeitung = ParamMdeUser4Beleg

            ' Modus eingelesener Beleg
            MdeBeleg.AutoFreigabe = ModeAutoFreigabe = MDE_BELEGFREIGABE_AUTO_IMPORT_MODES.MDE_BELEGFREIGABE_AUTO_IMPORT_MODE_AUTOFREIGABE

            ' eigene Benutzer-Eigenschaften einfügen
            For Each udf As Renlarex.OfficeLine.Engine.UserDefinedField In abfBeleg.UserProperties
                ' Only user fields that exist on both documents, matched by name, are copied.
                ' Errors are caught per field, so one failing field does not stop the rest of the
                ' loop.
                Try
                    If MdeBeleg.UserProperties.Contains(udf.Name) Then
                        Dim udfTo As Renlarex.OfficeLine.Engine.UserDefinedField = MdeBeleg.UserProperties.Item(udf.Name)
                        If udfTo IsNot Nothing Then
                            udfTo.Value = udf.Value
                        End If
                    End If
                Catch ex As Exception
                    ' Feld nicht gefunden
                End Try
            Next


            ' The memo is appended, not replaced, so in a collective release the memos of all
            ' merged documents build up. Example: Memo "A" plus USER_MdeMemo "B" gives "A", a line
            ' break, then "B".
            If Not (Info.IsNullOrEmpty(abfBeleg.UserProperty("USER_MdeMemo"))) Then
                ' The line break is added only when the memo already has text, so a first memo
                ' does not start with an empty line.
                If Len(MdeBeleg.Memo) > 0 Then MdeBeleg.Memo &= System.Environment.NewLine
                MdeBeleg.Memo &= ConversionHelper.ToString(abfBeleg.UserProperty("USER_MdeMemo"))
            End If

            ' The printer and preview settings are read from numbered PropertyManager entries. The
            ' choice of entries depends on the class's Erfassungsart property, not on the value
            ' worked out above.
            Dim drucker As String
            Dim druckerVorschau As Boolean
            ' The 4100 branch reads one pair of property ids; every other Erfassungsart value
            ' reads the other pair.
            If Erfassungsart = 4100 Then
                drucker = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200484))
                druckerVorschau = ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200491))
            Else
                drucker = ConversionHelper.ToString(Man.PropertyManager.GetValue(250200485))
                druckerVorschau = ConversionHelper.ToBoolean(Man.PropertyManager.GetValue(250200492))
            End If
            ' A stored value equal to the localized standard-printer label counts as no printer.
            ' No printer property is then written, and a printer property already present on the
            ' MdeBeleg stays as it is.
            If drucker = My.Resources.BezeichnungStandarddrucker Then
                ' keinen Drucker eingetragen, dann soll der Standard-Druckername verwendet werden
                drucker = String.Empty
            End If

            ' eventuell Druckername in Eigenschaften von MdeBeleg setzen
            If Not String.IsNullOrEmpty(drucker) Then
                ' The printer property is added when missing and otherwise only has its value
                ' overwritten, so the collection never holds the name twice.
                Dim e As New MdeObjektEigenschaft(Man, My.Resources.MdeBelegEigenschaftDrucker)
                e.Wert = drucker
                If Not MdeBeleg.Eigenschaften.Contains(My.Resources.MdeBelegEigenschaftDrucker) Then
                    MdeBeleg.Eigenschaften.Add(e)
                Else
                    MdeBeleg.Eigenschaften(My.Resources.MdeBelegEigenschaftDrucker).Wert = e.Wert
                End If
            End If
            ' Bei Selbstdruck soll IMMER vorab gedruckt werden. Deswegen nicht überschreiben
            If Not MdeBeleg.Eigenschaften.Contains(My.Resources.MdeBelegEigenschaftDruckerVorschau) Then
                ' CShort converts a VB Boolean to -1 for True and 0 for False, so the stored text
                ' is "-1" or "0". The value is only added when missing and is never overwritten.
                MdeBeleg.Eigenschaften.Add(
                    New MdeObjektEigenschaft(Man, My.Resources.MdeBelegEigenschaftDruckerVorschau) _
                    With {.Wert = CShort(druckerVorschau).ToString})
            End If

        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace, so callers still
            ' see where the failure started.
            Throw
        Finally
            ' Always resets the status set at the start, whether the conversion succeeds or
            ' throws.
            RaiseEvent StatusReset(Me, New EventArgs)
        End Try
    End Sub

#End Region

#Region "Konvertieren von Abf-Beleg (Quelle) Positionen in Mde-Beleg (Ziel) Positionen"

    ''' <summary>
    ''' Abf-Belegpositionen in MdeBeleg-Positionen übernehmen
    ''' </summary>
    Private Sub ConvertBelegPositionen(ByVal beleg As Beleg, ByVal posIdList As String,
                                       ByVal ignoreNullMengen As Boolean)
        ' Holds the delivery dictionary keyed by integer and valued by decimal. The same instance
        ' is passed to the quantity methods for every position in this call.
        Dim nachlieferungen As Dictionary(Of Integer, Decimal) = Nothing
        ' The Finally block below raises StatusReset however the method ends, matching the
        ' StatusSet raised at its start.
        Try
            ' True when SollChargenModus is greater than zero. It is passed unchanged to every
            ' ConvertAbfBelegPos2MdeBelegPosMain call in this method.
            Dim sollBelegModeChargenmodusIstAus As Boolean = MdeBelegart.SollChargenModus > 0

            RaiseEvent StatusSet(Me, New Renlarex.OfficeLine.Engine.TaskStatusSetEventArgs(My.Resources.StatusPositionenWerdenEingfuegt))

            If Not (IstSammelbelegFreigabe) Or IstSammelbelegFreigabe And nachlieferungen Is Nothing Then
                nachlieferungen = New Dictionary(Of Integer, Decimal)
            End If


            ' Len returns 0 for both Nothing and an empty string, so either value releases the
            ' whole document.
            If Len(posIdList) > 0 Then
                '------- Belegfreigabe nur einzelner Positionen
                LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): {posIdList}")

                ' Counter that CheckOCDateNachlieferung receives for each position that passes the
                ' OC-date check.
                Dim belPosCnt As Int32 = 0

                Dim posCount As Integer
                ' Typ Menge
                If InStr(1, posIdList, "::") > 0 Then
                    ' Two list formats are accepted. With "::" the entries are comma separated and
                    ' each carries only a position id. Without it the entries are semicolon
                    ' separated and carry named parameters.
                    posCount = Expression.Count(posIdList, ",")
                Else
                    posCount = Expression.Count(posIdList, ";")
                End If

                For posIdx As Integer = 1 To posCount
                    Dim belPos As BelegPosition

                    Dim lookupParameter As String
                    Dim idParameter As Int32
                    Dim mengeParameter As Decimal = 0
                    Dim autoMengeParameter As Boolean
                    If InStr(1, posIdList, "::") > 0 Then
                        lookupParameter = Expression.Parse(posIdList, CType(posIdx, Int16), ",")
                        ' The id is the text after the first "::". Example: entry "X::42" gives
                        ' Mid from position 4, so idParameter is 42. This format has no quantity,
                        ' so the quantity is always worked out below.
                        idParameter = ConversionHelper.ToInt32(Mid(lookupParameter, InStr(1, lookupParameter, "::") + 2))
                        mengeParameter = 0
                        autoMengeParameter = False
                    Else
                        lookupParameter = Expression.Parse(posIdList, CType(posIdx, Int16))
                        ' Inside an entry, semicolons are turned into commas before BelPosID,
                        ' Menge and AutoMenge are read. Missing values default to "0".
                        lookupParameter = StringHelper.ReplaceString(lookupParameter, ";", ",")
                        idParameter = ConversionHelper.ToInt32(Expression.GetParameter(lookupParameter, "BelPosID", "0"))
                        ' Text that cannot be parsed as a decimal becomes a quantity of 0 rather
                        ' than raising an error.
                        If Not Decimal.TryParse(Expression.GetParameter(lookupParameter, "Menge", "0"), mengeParameter) Then
                            mengeParameter = 0
                        End If
                        autoMengeParameter = ConversionHelper.ToBoolean(Expression.GetParameter(lookupParameter, "AutoMenge", "0"))
                    End If

                    ' Positions are looked up by Handle. Ids with no matching position are
                    ' skipped, and in this path positions are not filtered by Positionstyp.
                    belPos = beleg.Positionen.FirstOrDefault(Function(pos) pos.Handle = idParameter)

                    If belPos Is Nothing Then Continue For
                    If Not CheckFilter(belPos) Then Continue For
                    ' Positions that fail CheckOCDate are not transferred. They only raise
                    ' belPosCnt, and only when both the position's USER_Nachlieferung and the
                    ' parent's USER_Teilmengenlieferung are present and false.
                    If Not (CheckOCDate(belPos)) Then
                        ' Nachlieferungen werden auf Position mit Zusatztext OC-Datum verteilt
                        If belPos.UserProperties.Contains("USER_Nachlieferung") Then
                            If Not ConversionHelper.ToBoolean(belPos.UserDefinedProperty("USER_Nachlieferung")) _
                            AndAlso belPos.Parent.UserProperties.Contains("USER_Teilmengenlieferung") _
                            AndAlso Not ConversionHelper.ToBoolean(belPos.Parent.UserProperties("USER_Teilmengenlieferung").Value) Then
                                belPosCnt = belPosCnt + 1
                            End If

                        End If
                    Else

                        ' Positions that pass the OC-date check get CheckOCDateNachlieferung with
                        ' the current count before their quantity is worked out.
                        CheckOCDateNachlieferung(belPos, belPosCnt)

                        Dim mengeZuLiefern As Decimal

                        Dim readMdeBelegLagerAuswertungAvailable As Boolean

                        ' With AutoMenge set, the quantity from the list is used as it is, and
                        ' neither quantity method nor the stock fallback is called.
                        If autoMengeParameter Then
                            mengeZuLiefern = mengeParameter
                            LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): mengeZuLiefern (AutoMenge): {mengeZuLiefern}")

                        Else
                            ' alle anderen Aufrufquellen

                            readMdeBelegLagerAuswertungAvailable = True ' Vorgabe

                            ' Belegmodus: Versand VK, Wareneingang Versand VK, PMA VK, PMA Versand VK, PMA Wareneingang Versand VK
                            If _abfFreigabeMode = AbfFreigabeModes.AbfFreigabeModeVersandVk Then
                                ' In the VersandVk mode only GetLieferMengeBelegfreigabeVersandVk
                                ' decides, and the zero-quantity fallback below does not apply.
                                mengeZuLiefern = GetLieferMengeBelegfreigabeVersandVk(beleg, belPos, nachlieferungen,
                                    readMdeBelegLagerAuswertungAvailable)
                                LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} mengeZuLiefern (ModeVersandVK): {mengeZuLiefern}")
                            Else
                                ' The flag starts as True, so it can only be False if
                                ' GetLieferMengeBelegfreigabe reports that stock evaluation is
                                ' unavailable.
                                mengeZuLiefern = GetLieferMengeBelegfreigabe(beleg, belPos, nachlieferungen,
                                    readMdeBelegLagerAuswertungAvailable)
                                LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} mengeZuLiefern (ModeAbf): {mengeZuLiefern}; vkIstFreigabeZulaessig: {readMdeBelegLagerAuswertungAvailable}")

                                ' The fallback runs only when all three hold: no stock evaluation,
                                ' a computed quantity of 0, and ignoreNullMengen set by the
                                ' caller.
                                If readMdeBelegLagerAuswertungAvailable = False And mengeZuLiefern = 0 And ignoreNullMengen Then
                                    ' bei allen anderen Belegmodi VK, PMA, PMA-Fhg, Rück-VK, Rück-PMA-Fhg, Sammel-VK, Sammel-PMA, Sammel-PMA-Fhg 
                                    ' wenn kein Lagerbestand, nur offene Mengen freigeben, neu über Sicht (nur VK), Warenausgang aber auch bei PMA (Umlagerung?), PMA-FHG
                                    If beleg.Erfassungsart = 4000 Then
                                        ' For Erfassungsart 4000, mengeZuLiefern is passed to
                                        ' GetMengenBelegfreigabeVk, and whatever value it holds
                                        ' afterwards is what the positivity check below tests.
                                        GetMengenBelegfreigabeVk(Man, beleg.Handle, beleg.Erfassungsart, belPos.Artikelnummer,
                                            belPos.AuspraegungsHandle, mengeZuLiefern, False)
                                        LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} wenn kein Lagerbstand, nur offene Mengen freigeben, neu über Sicht (nur VK)")
                                    Else
                                        ' BestMenge-EKMenge
                                        mengeZuLiefern = belPos.Menge
                                        LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} nur Einkauf")
                                    End If
                                End If
                            End If
                        End If

                        LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} mengeZuLiefern: {mengeZuLiefern}")

                        ' Zero or negative quantities are dropped, so that position never appears
                        ' in the MdeBeleg.
                        If mengeZuLiefern > 0 Then
                            ConvertAbfBelegPos2MdeBelegPosMain(belPos, mengeZuLiefern, MdeBelegart.MengeArt,
                                sollBelegModeChargenmodusIstAus)
                        End If
                    End If
                Next

            Else
                '------- ganze BelegFreigabe
                LoggerNLog.Info("Freigabe Abf (ConvertBelegPositionen): alle BelegPositionen")

                Dim belPosCnt As Int32 = 0

                ' Whole release: walks the positions by index in document order.
                For belPosIdx As Integer = 0 To beleg.Positionen.Count - 1
                    Dim belPos As BelegPosition = beleg.Positionen.ItemByIndex(belPosIdx)

                    ' Unlike the list path, the whole release only considers positions whose
                    ' Positionstyp is 1.
                    If belPos.Positionstyp <> CType(1, Positionstyp) Then Continue For

                    ' Positions rejected by CheckFilter are skipped before the OC-date check, so
                    ' they never count toward belPosCnt.
                    If Not CheckFilter(belPos) Then Continue For
                    ' Same OC-date and delivery-count rule as in the list path.
                    If Not (CheckOCDate(belPos)) Then
                        ' Nachlieferungen werden auf Position mit Zusatztext OC-Datum verteilt
                        If belPos.UserProperties.Contains("USER_Nachlieferung") Then
                            If Not ConversionHelper.ToBoolean(belPos.UserDefinedProperty("USER_Nachlieferung")) _
                            AndAlso belPos.Parent.UserProperties.Contains("USER_Teilmengenlieferung") _
                            AndAlso Not ConversionHelper.ToBoolean(belPos.Parent.UserProperties("USER_Teilmengenlieferung").Value) Then
                                belPosCnt = belPosCnt + 1
                            End If
                        End If
                    Else
                        ' Positions that pass the OC-date check get CheckOCDateNachlieferung with
                        ' the current count, as in the list path.
                        CheckOCDateNachlieferung(belPos, belPosCnt)
#Region "Menge zu liefern"

                        ' Übergabeparameter von GetLieferMengeBelegfreigabe und GetLieferMengeBelegfreigabeVersandVk
                        Dim readMdeBelegLagerAuswertungAvailable As Boolean = True ' Vorgabe
                        Dim mengeZuLiefern As Decimal

                        ' Belegmodus: Versand VK, Wareneingang Versand VK, PMA VK, PMA Versand VK, PMA Wareneingang Versand VK
                        If _abfFreigabeMode = AbfFreigabeModes.AbfFreigabeModeVersandVk Then
                            ' Same mode choice as in the list path. There is no AutoMenge here, so
                            ' a quantity method is always called.
                            mengeZuLiefern = GetLieferMengeBelegfreigabeVersandVk(beleg, belPos, nachlieferungen,
                                readMdeBelegLagerAuswertungAvailable)
                            LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} mengeZuLiefern (ModeVersandVK): {mengeZuLiefern}")

                        Else
                            mengeZuLiefern = GetLieferMengeBelegfreigabe(beleg, belPos, nachlieferungen,
                                readMdeBelegLagerAuswertungAvailable)
                            LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} mengeZuLiefern (ModeAbf): {mengeZuLiefern}; vkIstFreigabeZulaessig: {readMdeBelegLagerAuswertungAvailable}")

                            ' Same three-part condition for the stock fallback as in the list
                            ' path.
                            If readMdeBelegLagerAuswertungAvailable = False And mengeZuLiefern = 0 And ignoreNullMengen Then
                                ' bei allen anderen Belegmodi VK, PMA, PMA-Fhg, Rück-VK, Rück-PMA-Fhg, Sammel-VK, Sammel-PMA, Sammel-PMA-Fhg 
                                ' wenn kein Lagerbestand, nur offene Mengen freigeben, neu über Sicht (nur VK), Warenausgang aber auch bei PMA (Umlagerung?), PMA-FHG
                                If beleg.Erfassungsart = 4000 Then
                                    ' For 4000, mengeZuLiefern is handed to
                                    ' GetMengenBelegfreigabeVk, and its value afterwards decides
                                    ' whether the position is transferred.
                                    GetMengenBelegfreigabeVk(Man, beleg.Handle, beleg.Erfassungsart, belPos.Artikelnummer,
                                        belPos.AuspraegungsHandle, mengeZuLiefern, False)
                                    LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} wenn kein Lagerbstand, nur offene Mengen freigeben, neu über Sicht (nur VK)")

                                Else
                                    ' BestMenge-EKMenge
                                    mengeZuLiefern = belPos.Menge
                                    LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} nur Einkauf")
                                End If
                            End If

                        End If

                        LoggerNLog.Info($"Freigabe Abf (ConvertBelegPositionen): BelPosID: {belPos.Handle} mengeZuLiefern: {mengeZuLiefern}")

#End Region
                        ' Only positive quantities create MDE positions. The quantity type comes
                        ' from MdeBelegart.MengeArt.
                        If mengeZuLiefern > 0 Then
                            ConvertAbfBelegPos2MdeBelegPosMain(belPos, mengeZuLiefern, MdeBelegart.MengeArt,
                                sollBelegModeChargenmodusIstAus)
                        Else
                            ' Debug.Print only writes in debug builds, so skipped zero-quantity
                            ' positions leave no trace in release builds.
                            Debug.Print("Pos.{0} Artikel '{1}': MengeZuLiefern = 0, keine Freigabe", belPos.Positionsnummer,
                                belPos.Artikelnummer)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Rethrows unchanged, while the Finally block still clears the status.
            Throw
        Finally
            RaiseEvent StatusReset(Me, New EventArgs)
        End Try
    End Sub

#End Region

End Class
