' Decides whether a production run must switch to a new batch ("Chargenwechsel") for an article.
' It also looks up which batch a production order has recorded for carry-over into the finished
' article. CheckChargenwechsel loads the article's change rules from ELBELORArtikel and the
' current batch's creation time, production order and shift. It then runs the shift, time,
' quantity, day-change and production-order checks in that order, and the first one that fires
' ends the checking. GetMaChargenForUebernahmeInFertigartikel reads the newest positive feedback
' of a production order through several joined tables. Both methods query the client's main
' connection with uncommitted reads.
Imports System.Math
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.Core.Tools.Info
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Data.Devices.Main
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BasicTypes
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine.Functions
Imports Renlarex.OfficeLine.Wawi.LagerEngine.Buchungen
Imports Renlarex.OfficeLine.Wawi.LagerEngine.Tools
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine.Basic
Imports belnetor.OfficeLine.Erweiterungen.Chargen
Imports belnetor.OfficeLine.Integration.Chargen

Partial Public Class ChargenFunctions

#Region "Analyse"

#Region "Chargenwechsel"

       ''' <summary>
       ''' Prüft, ob Chargenwechsel erforderlich ist.
       ''' </summary>
       ''' <param name="man">Mandant</param>
       ''' <param name="artikel">Artikel</param>
       ''' <param name="auspraegungId">Auspraegung Id</param>
       ''' <param name="charge">zu prüfende Charge/n</param>
       ''' <param name="maschinennummer">Maschinennummer</param>
       ''' <param name="faID">Fertigungsauftrag Id</param>
       ''' <param name="schichtID">Schicht</param>
       ''' <param name="produktionsdatum">Produktionsdatum</param>
       ''' <param name="sollmengeFA">SollmengeFA</param>
       ''' <param name="errors">ErrorLog</param>
       ''' <returns>True, wenn Chargenwechsel nötig ist.</returns>
       ''' <remarks>
       ''' <para>Artikel und Charge müssen bekannt sein.</para>
       ''' </remarks>
       Private Shared Function CheckChargenwechsel( _
       ByVal man As Renlarex.OfficeLine.Engine.Mandant _
       , ByVal artikel As String _
       , ByVal auspraegungId As Integer _
       , ByVal charge As String _
       , Optional ByVal maschinennummer As String = "" _
       , Optional ByVal faID As Integer = 0 _
       , Optional ByVal schichtID As Integer = 0 _
       , Optional ByVal produktionsdatum As DateTime = #12:00:00 AM# _
       , Optional ByVal sollmengeFA As Decimal = 0D _
       , Optional ByRef errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo = Nothing _
       ) As Boolean

           ' Result flag shared by all checks: each later check runs only while it is still False,
           ' so the first check that sets it decides the outcome.
           Dim isCheckNeeded As Boolean = False
           ' True only when this method created the error log itself; the Catch block uses it to
           ' decide whether to rethrow or only record the error.
           Dim ownErrors As Boolean
           Dim fullcode As String
           Dim createdat As DateTime
           Dim verfallsdatum As DateTime
           Dim dezimalstellenbasis As Short
           ' Change rules read from the article master; if no article row is found they keep their
           ' defaults (zero, False, empty), so only the missing-creation-date rule can still force
           ' a change.
           Dim chargenwechselNachZeit As Decimal
           Dim chargenwechselNachZeitME As String = String.Empty
           Dim chargenwechselNachMenge As Decimal
           Dim chargenwechselNachMengeDiff As Decimal
           Dim chargenwechselNachSchicht As Boolean
           Dim chargenwechselNachDatumswechsel As Boolean
           Dim chargenwechselJeFertigungsauftrag As Boolean
           Dim sqlCmd As StringBuilder
           ' Berechnungsparameter
           Dim chargenwechselVerfallsdatum As DateTime
           Dim produktionsdauer As TimeSpan
           Dim fehlermeldung As String

           ' These checks sit outside the Try, so the ArgumentNullException reaches the caller
           ' directly and is never written to the error log.
           If IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
           If IsNullOrEmpty(charge) Then Throw New ArgumentNullException("Charge")

           Try
               ' When the caller passes no log, a private one is created and failures are raised
               ' as OfficeLineException; with a caller's log, failures are only appended and the
               ' method returns False.
               If errors Is Nothing Then
                   errors = New ApplicationStateInfo
                   ownErrors = True
               End If
               '
               ' Vorbelegungen
               If Not DateTimeHelper.IsValidDate(produktionsdatum) Then produktionsdatum = Now()
               ' A shift ID of 0 means "not given" and is replaced by the client's current shift;
               ' the shift check below compares against this value.
               If schichtID = 0 Then schichtID = BasicFunctions.CurrentSchichtID(man)

               ' Set when at least one of the five rule columns is not NULL in the article row.
               Dim ChargenwechselwerteGueltig As Boolean = False
               Dim chargenSchichtID As Integer = 0
               Dim chargenwechselFaID As Integer = 0

               ' 2) Die Parameter für den Chargenwechsel aus dem Artikelstamm laden.
               ' Ja, das geht hier nicht sauber, liegt an der unterschiedlichen Ausbaustufe.
               sqlCmd = New StringBuilder
               ' Column names are passed as format arguments, so the SELECT list is fixed text;
               ' only the client ID and the quoted article number vary.
               sqlCmd.AppendFormat("SELECT {0}", "USER_ChargenwechselNachZeit")
               sqlCmd.AppendFormat(", {0}", "USER_ChargenwechselNachZeitME")
               sqlCmd.AppendFormat(", {0}", "USER_ChargenwechselNachMenge")
               sqlCmd.AppendFormat(", {0}", "USER_ChargenwechselNachMengeDiff")
               sqlCmd.AppendFormat(", {0}", "USER_ChargenwechselNachSchicht")
               sqlCmd.AppendFormat(", {0}", "USER_ChargenwechselNachDatumswechsel")
               sqlCmd.AppendFormat(", {0}", "USER_ChargenwechselJeFertigungsauftrag")
               sqlCmd.AppendFormat(", {0}", "DezimalstellenBasis")
               ' The article number goes through SqlStrings.ToSqlString before it is inserted into
               ' the WHERE clause; the client ID is numeric.
               sqlCmd.AppendFormat(" FROM ELBELORArtikel WITH (ReadUncommitted) WHERE Mandant = {0} AND Artikelnummer = {1}", _
                                   man.Id, _
                                   SqlStrings.ToSqlString(artikel) _
                                   )
               Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlCmd.ToString)
                   If reader.Read Then
                       ' zeitbasiert
                       chargenwechselNachZeit = reader.GetDecimal("USER_ChargenwechselNachZeit")
                       ' The NULL test runs after GetDecimal, so the decimal keeps whatever the
                       ' reader returns for NULL, while only the flag records that the column was
                       ' set.
                       If Not reader.IsDBNull("USER_ChargenwechselNachZeit") Then ChargenwechselwerteGueltig = True

                       chargenwechselNachZeitME = reader.GetString("USER_ChargenwechselNachZeitME")
                       ' mengenbasiert
                       chargenwechselNachMenge = reader.GetDecimal("USER_ChargenwechselNachMenge")
                       If Not reader.IsDBNull("USER_ChargenwechselNachMenge") Then ChargenwechselwerteGueltig = True
                       chargenwechselNachMengeDiff = reader.GetDecimal("USER_ChargenwechselNachMengeDiff")
                       ' schichtbasiert
                       chargenwechselNachSchicht = reader.GetDBBoolean("USER_ChargenwechselNachSchicht")
                       If Not reader.IsDBNull("USER_ChargenwechselNachSchicht") Then ChargenwechselwerteGueltig = True
                       ' datumswechsel
                       chargenwechselNachDatumswechsel = ConversionHelper.ToBoolean(reader.GetValue("USER_ChargenwechselNachDatumswechsel"))
                       If Not reader.IsDBNull("USER_ChargenwechselNachDatumswechsel") Then ChargenwechselwerteGueltig = True
                       ' fauftrag
                       chargenwechselJeFertigungsauftrag = ConversionHelper.ToBoolean(reader.GetValue("USER_ChargenwechselJeFertigungsauftrag"))
                       If Not reader.IsDBNull("USER_ChargenwechselJeFertigungsauftrag") Then ChargenwechselwerteGueltig = True

                       ' notwendige artikelparameter
                       dezimalstellenbasis = reader.GetInt16("DezimalstellenBasis")
                   End If
               End Using

               ' Both quantities are rounded to the article's decimal places; with no article row
               ' dezimalstellenbasis stays 0, so they are rounded to whole units.
               chargenwechselNachMenge = Round(chargenwechselNachMenge, dezimalstellenbasis)
               sollmengeFA = Round(sollmengeFA, dezimalstellenbasis)

               ' hier nun verschiedene Checks

               ' 3) Testen, ob eine Einstellung befüllt ist!
               '       Wenn nicht vorhanden, dann liegen keine Chargenwechsel-Daten vor
               If Not ChargenwechselwerteGueltig Then

               End If

               ' 4) die Charge nach der es besetzt wird genauer abprüfen
               fullcode = charge
               If IsNullOrEmpty(fullcode) Then
                   ' kein Chargenwechsel
                   isCheckNeeded = True

               Else
                   ' schauen, ob es eine aktuelle Charge gibt
                   ' und dann die Kriterien abprüfen

                   Dim item As belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItem = Nothing
                   ' Looks up the batch record for article, variant and batch code; the supplied
                   ' creation date, production order and shift of this record drive the later
                   ' checks.
                   item = belnetor.OfficeLine.Erweiterungen.Chargen.ChargenItemDataProvider.GetItem(man, _
                                                           artikel, auspraegungId, fullcode, True)
                   Dim aktChargeEO As ChargenItem = Nothing
                   ' The data-provider item is wrapped in the ChargenItem type used here, and its
                   ' fields are copied into local variables.
                   If Not item Is Nothing Then aktChargeEO = New ChargenItem(item)


                   If Not aktChargeEO Is Nothing Then
                       With aktChargeEO
                           verfallsdatum = .Verfallsdatum
                           createdat = .ErstelltDatum
                           chargenwechselFaID = .FaBelID
                           ' chargenSchichtID and chargenwechselFaID stay 0 when no batch record
                           ' exists, which matters for the shift and production-order checks.
                           chargenSchichtID = .SchichtID
                       End With
                   Else
                       ' Without a batch record the creation date becomes the DateTime default, so
                       ' the validity test that follows marks a change as needed.
                       createdat = Nothing
                       verfallsdatum = Nothing
                   End If
                   aktChargeEO = Nothing
                   charge = fullcode

               End If

               ' 5) nur weiter prüfen, wenn damit gerechnet werden kann
               If Not DateTimeHelper.IsValidDate(createdat) Then
                   ' kein Chargenwechsel
                   isCheckNeeded = True

               End If

               ' 6) nach der Schicht, wenn diese gewechselt hat
               If Not isCheckNeeded Then
                   ' Only a numerically higher current shift ID counts as a shift change; an equal
                   ' or lower ID does not trigger. Both operands of And are evaluated.
                   If chargenwechselNachSchicht And schichtID > chargenSchichtID Then
                       ' Chargenwechsel
                       isCheckNeeded = True ' Chargenwechsel

                   End If
               End If

               ' 7) der zeitliche Check --> Verfallsdatum des Artikels (aus Wechselzeit berechnet)
               If Not isCheckNeeded Then
                   ' Time rule: the batch expires at creation time plus the configured interval.
                   ' Example: created 06:00 with 8 and unit "h" gives 14:00, so a production time
                   ' of 15:00 forces a change.
                   If chargenwechselNachZeit > 0D Then
                       ' Datum und Zeit anhand des Verfallsdatums und der Intervall prüfen
                       ' z.B.: Jeden zweiten Tag frisches Eis
                       ' z.B.: Jeden zweiten Stunde frisches Eis
                       ' 
                       ' 1. Der Zeitraum muss genommen werden
                       If Not IsNullOrEmpty(chargenwechselNachZeitME) Then
                           ' The unit code is passed to DateAdd as its interval string. In that
                           ' function "n" means minutes, "h" hours, "d" days and "m" months.
                           Select Case chargenwechselNachZeitME
                               Case "n"
                                   ' nicht gesetzt --> mhh, sollte eigentlich gesetzt sein
                               Case "h"
                                   ' Stunden
                               Case "d"
                                   ' Tage
                               Case "w"
                                   ' Wochen
                                   chargenwechselNachZeitME = "ww"
                               Case "m"
                                   ' Monate
                               Case Else
                                   ' An unknown unit is raised here and caught by the outer Catch,
                                   ' which logs it under error 5105.
                                   fehlermeldung = String.Format("ungültige Zeiteinheit für Chargenwechsel nach Zeit '{0}'", chargenwechselNachZeitME)
                                   Throw New OfficeLineException(5105, fehlermeldung)

                           End Select
                       Else
                           ' An empty unit with a positive interval is treated as invalid in the
                           ' same way.
                           fehlermeldung = String.Format("ungültige Zeiteinheit für Chargenwechsel nach Zeit '{0}'", chargenwechselNachZeitME)
                           Throw New OfficeLineException(5105, fehlermeldung)
                       End If

                       ' 2. Das Verfallsdatum kommt
                       chargenwechselVerfallsdatum = DateAdd(chargenwechselNachZeitME, chargenwechselNachZeit, createdat)

                       ' 3. Der Umrechnungsmechanisums kommt
                       If chargenwechselVerfallsdatum < produktionsdatum Then
                           ' Chargenwechsel
                           isCheckNeeded = True ' Chargenwechsel

                       End If
                   End If
               End If

               ' 8) der mengenmäßige Check --> Maschinendurchsatz
               If Not isCheckNeeded Then
                   ' Quantity rule: a change is due once the batch's pallet quantity reaches the
                   ' threshold, which may first be raised to fit the production order.
                   If chargenwechselNachMenge > 0D Then
                       ' alle Chargen Mengen abprüfen, soweit sie für die aktuelle Produktion bewegt wurden aber nicht mehr an einer Maschine anliegen
                       Dim erfaWiederholung As Integer
                       Dim Menge As Decimal
                       Dim restMenge As Decimal
                       Dim delta As Decimal

                       ' damit kann es nur ganze Wiederholung geben !!!
                       If chargenwechselNachMengeDiff > 0D And sollmengeFA > 0D Then
                           ' Fertigungsauftragsmenge berücksichtigen
                           If sollmengeFA >= chargenwechselNachMenge Then
                               Dim divRest As Integer
                               ' From one unit up, Decimal.ToInt32 truncates both quantities before
                               ' dividing, so only whole repetitions count. Example: sollmengeFA 1050 and
                               ' chargenwechselNachMenge 200 give erfaWiederholung 5.
                               If chargenwechselNachMenge >= 1D Then
                                   ' Both truncated values are at least 1 and the order quantity
                                   ' is not smaller than the threshold, so the divisor is never
                                   ' zero and the count is at least 1. A value beyond Int32 raises
                                   ' an overflow that the outer Catch logs.
                                   erfaWiederholung = DivRem(Decimal.ToInt32(sollmengeFA), Decimal.ToInt32(chargenwechselNachMenge), divRest)
                               Else
                                   erfaWiederholung = Decimal.ToInt32(Decimal.Truncate(sollmengeFA / chargenwechselNachMenge))
                               End If
                               ' Continuing the example: 1050 - 5 * 200 leaves a remainder of 50.
                               restMenge = sollmengeFA - erfaWiederholung * chargenwechselNachMenge
                               delta = chargenwechselNachMengeDiff
                               ' The remainder counts only when it is at most delta times the
                               ' threshold. With delta 0.5 that limit is 100, and 50 fits.
                               If restMenge <= delta * chargenwechselNachMenge Then
                                   ' The remainder is spread over the repetitions, so 200 + 50 / 5
                                   ' = 210. Five equal runs then cover the whole order without a
                                   ' small leftover batch.
                                   chargenwechselNachMenge += restMenge / erfaWiederholung
                               End If
                           End If
                       End If

                       ' Mengen-Check
                       Menge = ChargenDataProvider.LookupChargePalettenMenge(man, artikel, auspraegungId, charge)

                       ' The pallet quantity already recorded for this batch is compared with the
                       ' possibly raised threshold; reaching it exactly counts as a change.
                       If Menge >= chargenwechselNachMenge Then
                           ' Chargenwechsel
                           isCheckNeeded = True ' Chargenwechsel

                       End If
                   End If
               End If

               ' gibt es eine Überschreitung des Datums
               '       Chargenwechsel
               produktionsdauer = createdat - produktionsdatum

               ' 8a) der Datumswechsel  --> Verfallsdatum des Artikels (aus Wechselzeit berechnet)
               '       weil die Ware zu spät dran ist
               If Not isCheckNeeded Then
                   ' Day-change rule: this uses produktionsdauer, computed just above as creation
                   ' time minus production time, whose sign does not matter because of Abs.
                   If chargenwechselNachDatumswechsel Then
                       ' Only Day (day of month) is compared, so the second test catches dates
                       ' more than a day apart that share a day number. Example: created 23:00 and
                       ' producing at 01:00 the next day gives different days, so a change is
                       ' needed.
                       If Not DateTimeHelper.IsValidDate(createdat) Then
                           ' Chargenwechsel
                           isCheckNeeded = True ' Chargenwechsel

                       ElseIf Not produktionsdatum.Day = createdat.Day Or _
                       Abs(produktionsdauer.TotalDays) > 1D _
                       Then
                           ' Chargenwechsel
                           isCheckNeeded = True ' Chargenwechsel

                       End If

                   End If
               End If

               ' X) nach dem Fertigungsauftrag
               If Not isCheckNeeded Then
                   ' The production-order rule applies only when a production order ID is given;
                   ' with 0 it is skipped.
                   If chargenwechselJeFertigungsauftrag And faID > 0 Then
                       ' A batch without a record has production order 0, so any given production
                       ' order differs from it and triggers a change.
                       If Not chargenwechselFaID = faID Then
                           ' Chargenwechsel
                           isCheckNeeded = True ' Chargenwechsel

                       End If

                   End If

               End If

               ' Resultat festlegen
               CheckChargenwechsel = isCheckNeeded

           Catch ex As Exception
               ' Every failure inside the Try, including the explicit 5105 throws, is appended to
               ' the log with class and method name as the source.
               errors.AppendErrorWithSource(5105, ex.Message, MethodBase.GetCurrentMethod.ReflectedType.Name & "::" & MethodBase.GetCurrentMethod.Name)
               ' Rethrows only for a private log; otherwise the return value stays at its default
               ' False while the error sits in the caller's log.
               If ownErrors Then Throw New OfficeLineException(5105, String.Format(My.Resources.ErrSetCharge_X0, errors.GetDescriptionSummary))
           Finally
               ' Runs on both success and failure and prints the current return value; Debug.Print
               ' is only compiled in debug builds.
               Debug.Print(String.Format("CheckChargenwechsel: {0}", CheckChargenwechsel))
           End Try

       End Function

#End Region

       ''' <summary>
       ''' Returns the batch of the newest positive production feedback for the production order
       ''' faBelId, but only for order positions flagged to carry their batch into the finished
       ''' article. Returns Nothing when there is none.
       ''' </summary>
       Private Shared Function GetMaChargenForUebernahmeInFertigartikel(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal faBelId As Integer) As ChargenItem
           Dim sqlCmd As StringBuilder = New StringBuilder
           ' TOP 1 together with the descending RueckmeldungId order picks the most recent
           ' matching feedback.
           sqlCmd.Append("select top 1 r.RueckmeldungId, c.Artikel, c.AuspraegungID, c.Charge, c.Verfallsdatum ")
           sqlCmd.Append(" from ELBELORPpsRueckmeldungen r with (readuncommitted) ")
           sqlCmd.Append(" inner join ELBELORPpsRueckmeldungenChargen rc with (readuncommitted) ")
           sqlCmd.Append("   on r.Mandant = rc.Mandant and r.RueckmeldungID = rc.RueckmeldungID")
           sqlCmd.Append(" inner join ELBELORChargen c with (readuncommitted) ")
           ' The batch master is joined on client, article, variant and batch code, which supplies
           ' the expiry date for the result.
           sqlCmd.Append("   on r.Mandant = c.Mandant and r.Artikelnummer = c.Artikel and r.AuspraegungID = c.AuspraegungID and rc.Charge = c.Charge ")
           sqlCmd.Append(" inner join ELBELORPpsFaBelegePositionen fbp with (readuncommitted) ")
           ' The position join matches the feedback article as the position's resource number
           ' within the same production order document.
           sqlCmd.Append("   on r.Mandant = fbp.Mandant and r.Artikelnummer = fbp.RessourceNummer and r.AuspraegungID = fbp.AuspraegungID and fbp.BelID = r.BelID ")
           ' Filters on client, production order and the positive feedback type. The flag column
           ' must hold -1, the value stored for a set flag.
           sqlCmd.Append(String.Format(" where r.mandant = {0} and r.BelId = {1} and r.Typ = {2} and fbp.USER_UebernahmeChargeInFertigartikel = -1", man.Id, faBelId, CShort(PpsRueckmeldeTyp.PositiveRueckmeldung)))
           sqlCmd.Append(" order by r.RueckmeldungId desc")
           ' Only the first row is read; the reader is closed by Using whether or not a row is
           ' found.
           Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlCmd.ToString)
               If reader.Read Then
                   ' Verfallsdatum is set after construction, from the joined ELBELORChargen row.
                   Return New ChargenItem(man,
                                          ConversionHelper.ToString(reader.Item("Artikel")),
                                          ConversionHelper.ToInt32(reader.Item("AuspraegungID")),
                                          ConversionHelper.ToString(reader.Item("Charge"))) With {
                       .Verfallsdatum = ConversionHelper.ToDateTime(reader.Item("Verfallsdatum"))
                   }
               End If
           End Using
           ' Reached when no flagged positive feedback with a matching batch record exists.
           Return Nothing
       End Function

#End Region

   End Class
