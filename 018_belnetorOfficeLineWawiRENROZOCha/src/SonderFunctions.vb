' Builds batch numbers and computes batch expiry dates for the OfficeLine stock and production
' engines, through a single class of shared methods. The batch-number generators each hold one
' exclusive multi-user semaphore while they build the number. They then write the result back into
' the `ChargenItem` of the context. The expiry-date methods read article user fields and
' material-withdrawal feedback. They write the date either into the context item or, through
' `UpdateChargeVerfallsdatum`, into the `ELBELORChargen` table. The shelf-life special rule is one
' fixed text in the article field `USER_MHDSonderregel`, and
' `ArtikelMitMhdSonderregelMhdAusMaterialentnahmen` tests for it. Where no withdrawal date exists,
' `CalculateMhd` falls back to the standard shelf-life calculation behind a re-entry flag kept in
' the client's `ParameterBag`.
Imports System.Reflection
Imports System.Text
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Pps = Renlarex.OfficeLine.Pps
Imports NCalc
Imports belnetor.OfficeLine.Shared

''' <summary>
''' Stateless container: every member is Shared, and the only state shared between calls lives in
''' the database, the multi-user semaphore and the client's `ParameterBag`.
''' </summary>
Public Class SonderFunctions

#Region "Constant"

    ''' <summary>
    ''' Column names in `ELBELORArtikel` holding the shelf-life amount, its time unit, an upper
    ''' limit in the same unit, and the target day of month for the expiry date.
    ''' </summary>
    Public Const USERFIELD_ART_MHD As String = "USER_MHD"
    Public Const USERFIELD_ART_MHD_ME As String = "USER_MHDME"
    Public Const USERFIELD_ART_MHD_MAX As String = "USER_MHDMax"
    Public Const USERFIELD_ART_MHD_AUF_TAG_IM_MONAT As String = "USER_MHDaufTagImMonat"

    ''' <summary>
    ''' Error numbers passed to `context.Errors.AppendError`: 5004 for expiry-date failures, 5003
    ''' for batch-number failures.
    ''' </summary>
    Public Const Err_CalcVerfallsdatum As Integer = 5004
    Public Const Err_CraeteCharge As Integer = 5003

    ''' <summary>
    ''' Name and atom of the exclusive semaphore that all three batch-number generators acquire, so
    ''' that only one session at a time builds a number and checks whether it exists.
    ''' </summary>
    Public Const SEMA_NAME_CREATE_CHARGE As String = "generiere Chargennummer"
    Public Const SEMA_ATOM_CREATE_CHARGE As String = "0"

    ''' <summary>
    ''' Start value passed to `GetChargenTan` when a running-number counter is read.
    ''' </summary>
    Public Const CHARGE_START_TAN As Integer = 1
    ''' <summary>
    ''' Counter keys are built from these parts. A `Betriebsmittel` rule uses `"Charge_" &amp; "*"`;
    ''' other rules use `"Charge_LFD_"` plus the article number, with the period number inserted
    ''' before the tail for monthly counters.
    ''' </summary>
    Public Const TAN_PRAEFIX_CHARGE As String = "Charge_"
    Public Const TAN_PRAEFIX_CHARGE_LFD As String = "Charge_LFD_"
    Public Const TAN_SUFFIX_CHARGE As String = "*"

    Public Const CHARGE_GEMEINSAM As Integer = 2

#End Region

    ''' <summary>
    ''' Computes the expiry date from the article's shelf life, capped at its maximum, and moves it
    ''' onto a target day of the month. Example: created 2024-03-10, 6 "m", no target day:
    ''' 2024-09-10, then back one month because day 10 &lt; 15 gives 2024-08-10, then forward to the
    ''' month end 2024-08-31. Created 2024-03-20 with the same settings gives 2024-09-20, then
    ''' 2024-09-30.
    ''' </summary>
    Public Shared Sub CreateVerfallsdatumMonatsendeStichtag15(ByVal context As GarritixContextChargen)

        'Charge Verfallsdatum

        Dim verfallsdatum As DateTime = DateTime.MinValue
        Dim bErrorInCreate As Boolean
        Dim strWhereArtikel As String
        Dim strArtikelnr As String = String.Empty
        Dim dErstelltDatum As DateTime = DateTime.MinValue
        Dim shortZeiteinheit As Decimal
        Dim dGueltigBis As DateTime
        Dim shortTagIMMonat As Integer
        Dim dNew As DateTime

        Try

            ' An already cancelled context counts as an error, so the Finally block cancels again
            ' and appends the failure message.
            bErrorInCreate = context.Cancel
            strArtikelnr = context.ChargenItem.Artikelnummer
            dErstelltDatum = context.ChargenItem.ErstelltDatum
            verfallsdatum = context.ChargenItem.Verfallsdatum

            ' The incoming expiry date is discarded, so the stored value is always the one
            ' recomputed here, or `MinValue` on failure.
            verfallsdatum = DateTime.MinValue

            ' An invalid creation date falls back to the current time, which then drives both the
            ' shelf-life addition and the day-below-15 shift.
            If DateTimeHelper.IsValidDate(dErstelltDatum) = False Then dErstelltDatum = DateTime.Now

            strWhereArtikel = String.Format("Mandant = {0} AND Artikelnummer = {1}",
                                            context.Mandant.Id,
                                            SqlStrings.ToSqlString(strArtikelnr))

            ' Shelf-life amount, in the unit read from `USER_MHDME`; the fallback argument is 0.
            shortZeiteinheit = context.Mandant.MainDevice.Lookup.GetDecimal(USERFIELD_ART_MHD,
                                                                        "ELBELORArtikel",
                                                                        strWhereArtikel,
                                                                        0)

            ' Optional upper limit in the same unit; 0 or less disables the cap below.
            Dim shortMaxValue As Decimal = context.Mandant.MainDevice.Lookup.GetDecimal(USERFIELD_ART_MHD_MAX,
                                                                        "ELBELORArtikel",
                                                                        strWhereArtikel,
                                                                        0)


            Dim strMHDME As String = CStr(context.Mandant.MainDevice.Lookup.GetString(USERFIELD_ART_MHD_ME,
                                                      "ELBELORArtikel",
                                                      strWhereArtikel,
                                                      String.Empty))
            ' Only the VB `DateAdd`/`DateDiff` interval codes n, h, d, w and m are accepted; any
            ' other text records error 5004 and marks the run failed.
            If Not String.IsNullOrEmpty(strMHDME) Then
                Select Case strMHDME
                    Case "n"
                    Case "h"
                    Case "d"
                    Case "w"
                        ' VB `DateAdd` treats "w" as weekday, which adds days, while "ww" adds
                        ' weeks, so "w" is rewritten to count whole weeks.
                        strMHDME = "ww"
                    Case "m"
                    Case Else
                        Dim tstr2 As String = String.Format("ungültige Zeiteinheit '{0}'", strMHDME)
                        context.Errors.AppendError(Err_CalcVerfallsdatum,
                                                   String.Format("Achtung! Die Berechnung des Verfallsdatums ist fehlgeschlagen. {0}", tstr2),
                                                   String.Format("{0}::CreateVerfallsdatumMonatsendeStichtag15", Assembly.GetExecutingAssembly.FullName))
                        bErrorInCreate = True
                End Select
            Else
                ' An empty unit is reported with the same message as an unknown one, but under a
                ' different source tag.
                Dim tstr2 As String = String.Format("ungültige Zeiteinheit '{0}'", strMHDME)
                context.Errors.AppendError(Err_CalcVerfallsdatum,
                                           String.Format("Achtung! Die Berechnung des Verfallsdatums ist fehlgeschlagen. {0}", tstr2),
                                           String.Format("{0}::gdtChargeCalcMHD", Assembly.GetExecutingAssembly.FullName))
                bErrorInCreate = True
            End If

            Dim tmpInterval As Double = Convert.ToDouble(shortZeiteinheit)
            ' Expiry equals creation date plus the shelf-life amount in the chosen unit, e.g.
            ' 2024-03-10 plus 6 "m" gives 2024-09-10.
            dGueltigBis = DateAdd(strMHDME, tmpInterval, dErstelltDatum)
            'aendere auf max...

            If shortMaxValue > 0 Then
                ' The cap compares whole intervals: with unit "m", amount 24 and maximum 18,
                ' `DateDiff` yields 24 > 18, so expiry becomes creation plus 18 months.
                If DateDiff(strMHDME, dErstelltDatum, dGueltigBis) > shortMaxValue Then
                    dGueltigBis = DateAdd(strMHDME, shortMaxValue, dErstelltDatum)
                End If
            End If

            verfallsdatum = dGueltigBis

            ' 15 is the cut-off day: creation before the 15th moves the expiry back one month
            ' before the target-day search.
            shortTagIMMonat = 15

            ' `AddMonths` clamps to the month's length, so 2024-03-31 moved back one month becomes
            ' 2024-02-29.
            If dErstelltDatum.Day < 15 Then
                verfallsdatum = verfallsdatum.AddMonths(-1)
            End If

            If bErrorInCreate = False Then

                dNew = verfallsdatum

                strWhereArtikel = String.Format("Mandant = {0} AND Artikelnummer = {1}",
                                                context.Mandant.Id,
                                                SqlStrings.ToSqlString(strArtikelnr))

                ' Target day of month from the article; the fallback argument is 0, and any value
                ' of 0 or less becomes 31, meaning month end.
                shortTagIMMonat = context.Mandant.MainDevice.Lookup.GetInt16(USERFIELD_ART_MHD_AUF_TAG_IM_MONAT,
                                                                        "ELBELORArtikel",
                                                                        strWhereArtikel,
                                                                        0)

                If shortTagIMMonat <= 0 Then
                    shortTagIMMonat = 31
                End If

                If shortTagIMMonat > 0 Then
                    ' Walks forward one day at a time until the day matches the target, or until
                    ' both the target and the current day have reached the last day of the month.
                    ' Target 31 in April therefore stops on the 30th, and target 30 in February
                    ' stops on the 28th or 29th.
                    Do
                        If dNew.Day = shortTagIMMonat Then
                            Exit Do
                        End If

                        ' Month lengths are fixed per month, with only February taken from
                        ' `DaysInMonth`, so leap years end February on the 29th.
                        Dim lastDayInMonth As Short = 31
                        Select Case CShort(Month(dNew))
                            Case 2
                                lastDayInMonth = CShort(DateTime.DaysInMonth(dNew.Year, 2))
                            Case 1, 3, 5, 7, 8, 10, 12
                                lastDayInMonth = 31
                            Case 4, 6, 9, 11
                                lastDayInMonth = 30
                        End Select
                        ' Without this exit a target such as 31 could never match in a 30-day
                        ' month and the walk would run on into the next month.
                        If (shortTagIMMonat >= lastDayInMonth And dNew.Day >= lastDayInMonth) Then
                            Exit Do
                        End If
                        dNew = dNew.AddDays(1)
                    Loop
                    verfallsdatum = dNew
                End If

            End If

        Catch ex As Exception
            Tools.LogError(ex, context.Errors)
        Finally
            ' Runs on every path including exceptions: a flagged error or an untouched `MinValue`
            ' cancels the context with error 5004.
            If bErrorInCreate Or verfallsdatum = DateTime.MinValue Then
                context.Cancel = True
                context.Errors.AppendError(Err_CalcVerfallsdatum,
                                           "Achtung! Die Berechnung des Verfallsdatums ist fehlgeschlagen.")
            End If
            ' The context item always receives the computed date, even when the run was cancelled,
            ' in which case it is `MinValue` or the partial result.
            context.ChargenItem.Verfallsdatum = verfallsdatum
        End Try

    End Sub


    ''' <summary>
    ''' Context variant: sets the item's expiry date to the oldest expiry of batches withdrawn as
    ''' material for the item's production order (`FaBelID`).
    ''' </summary>
    Public Shared Sub CreateVerfallsdatumMHDausMaterialentnahmen(ByVal context As GarritixContextChargen)
        ' Verfallsdatum ältestes MHD aus Materialentnahmen

        Dim verfallsdatum As DateTime
        Try
            ' Without a production order there is nothing to look up; the Finally block still runs
            ' and writes the local default, which is `DateTime.MinValue`.
            If context.ChargenItem.FaBelID = 0 Then
                context.ChargenItem.Verfallsdatum = DateTime.MinValue
                Exit Sub
            End If
            ' A cancelled context also exits early; the Finally block then overwrites the item's
            ' expiry date with the unset local value.
            If context.Cancel = True Then Exit Sub

            verfallsdatum = LookupVerfallsdatumMhdAusMaterialentnahmen(context.Mandant, context.ChargenItem.FaBelID)
            ' Invalid results are normalised to `MinValue` so callers test a single sentinel.
            If Not DateTimeHelper.IsValidDate(verfallsdatum) Then verfallsdatum = DateTime.MinValue

        Catch ex As Exception
            Tools.LogError(ex, context.Errors)
        Finally
            context.ChargenItem.Verfallsdatum = verfallsdatum
        End Try
    End Sub

    ''' <summary>
    ''' Returns the earliest batch expiry date among feedback rows of `Typ` 2 for production order
    ''' `faBelId`, or `MinValue` when none is valid; exceptions propagate to the caller.
    ''' </summary>
    Public Shared Function LookupVerfallsdatumMhdAusMaterialentnahmen(man As Mandant,
                                                                      faBelId As Integer) As DateTime
        Dim verfallsdatum As DateTime = DateTime.MinValue
        Dim sb As New StringBuilder

        Try
            'SQL
            sb.Append("SELECT MIN(Verfallsdatum) AS MHD FROM ELBELORPpsRueckmeldungen WITH (ReadUncommitted)")
            sb.Append(" INNER JOIN ELBELORPpsRueckmeldungenChargen WITH (ReadUncommitted)")
            sb.Append(" ON ELBELORPpsRueckmeldungen.Mandant = ELBELORPpsRueckmeldungenChargen.Mandant")
            sb.Append(" AND ELBELORPpsRueckmeldungen.RueckmeldungID = ELBELORPpsRueckmeldungenChargen.RueckmeldungID")
            sb.Append(" INNER JOIN KHKchargen WITH (ReadUncommitted)")
            sb.Append(" ON KHKchargen.Mandant = ELBELORPpsRueckmeldungenChargen.Mandant")
            sb.Append(" AND KHKchargen.Charge = ELBELORPpsRueckmeldungenChargen.Charge")
            sb.Append(" AND KHKchargen.Artikel = ELBELORPpsRueckmeldungen.Artikelnummer")
            ' Client, order and cut-off date are passed as command parameters, not formatted into
            ' the SQL text.
            sb.Append(" WHERE ELBELORPpsRueckmeldungen.Typ = 2 AND ELBELORPpsRueckmeldungen.BelID = @BelID AND ELBELORPpsRueckmeldungen.Mandant = @Mandant")
            ' Batches whose expiry is not after OLE date 0 (1899-12-30) are excluded from the
            ' minimum, so empty placeholder dates do not win.
            sb.Append(" AND KHKchargen.Verfallsdatum > @Datum0")

            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
            cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
            cmd.AppendInParameter("BelID", GetType(Integer), faBelId)
            ' `FromOADate(0)` supplies that cut-off as a real `DateTime` parameter.
            cmd.AppendInParameter("Datum0", GetType(DateTime), DateTime.FromOADate(0))

            Using dre As IGenericReader = cmd.ExecuteReader
                If dre.Read Then
                    ' `MIN` yields at most one row, so a single `Read` is enough.
                    verfallsdatum = dre.GetDateTime("MHD")
                End If
            End Using

            ' Normalises whatever the reader returned to `MinValue` when it is not a valid date.
            If Not DateTimeHelper.IsValidDate(verfallsdatum) Then verfallsdatum = DateTime.MinValue
            Return verfallsdatum
        Catch ex As Exception
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Chargennummer generieren (TA)
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub gCreateChargennummerTA(ByVal context As GarritixContextChargen)
        ' Builds a TA-style batch number: context prefix, day of year as three digits, first digit
        ' of the year, last character of the machine number. Example: prefix "P", 2024-02-05,
        ' machine "M7" gives "P" + "036" + "2" + "7" = "P03627".
        Dim asi As New ApplicationStateInfo
        Dim strArtikelnr As String = String.Empty
        Dim lAuspraegungCode As Integer = 0
        Dim strChargennummer As String = String.Empty
        Dim strMaschinennr As String = String.Empty
        Dim dtErstelltDatum As DateTime = DateTime.MinValue

        Dim strTemp As String
        Dim lngTemp As Long

        Dim sempahore As Semaphore = Nothing

        Dim atomValue As String
        Dim mutexName As String

        Dim bChargeExist As Boolean

        Dim bErrorInCreate As Boolean
        Dim sPraefix As String

        bErrorInCreate = False
        sPraefix = String.Empty

        ' Inputs are read before the Try, so if the semaphore fails the Finally block writes back
        ' the batch number the item already had.
        strChargennummer = context.ChargenItem.Charge
        strArtikelnr = context.ChargenItem.Artikelnummer
        lAuspraegungCode = context.ChargenItem.AuspraegungID
        strMaschinennr = context.ChargenItem.MaschinenNr
        dtErstelltDatum = context.ChargenItem.ErstelltDatum

        sPraefix = context.Praefix

        Try
            atomValue = SEMA_ATOM_CREATE_CHARGE
            mutexName = SEMA_NAME_CREATE_CHARGE
            ' Exclusive lock shared with the other generators; it is released in Finally on every
            ' path.
            sempahore = context.Mandant.MultiUserServiceMain.AquireSemaphore(mutexName,
                                                                             atomValue,
                                                                             SemaphoreLockMode.Exclusive)

            ' If the lock cannot be obtained, no number is built; Finally then reports a failure
            ' only when the original number is empty.
            If sempahore.Failed Then
                Exit Sub
            End If

            If DateTimeHelper.IsValidDate(dtErstelltDatum) = False Then dtErstelltDatum = Date.Now

            strTemp = String.Empty

            ' The number is rebuilt from scratch here, so any incoming value is replaced.
            strChargennummer = sPraefix

            'XXXTage
            lngTemp = 0
            strTemp = ""
            ' Day of year ranges from 1 to 366, so `Right` keeps it whole and the loop left-pads
            ' to three digits, e.g. 36 becomes "036".
            lngTemp = dtErstelltDatum.DayOfYear
            strTemp = Right(lngTemp, 3)
            Do Until Len(strTemp) = 3
                strTemp = "0" & strTemp
            Loop
            strChargennummer = strChargennummer & strTemp
            ' First character of the four-digit year, e.g. "2" for 2024.
            strChargennummer = strChargennummer & dtErstelltDatum.Year.ToString.Substring(0, 1)
            'Maschinennummer ohne Buchstaben
            strTemp = Right(strMaschinennr, 1)
            ' An empty machine number yields "", which the loop turns into "0".
            Do Until Len(strTemp) = 1
                strTemp = "0" & strTemp
            Loop
            strChargennummer = strChargennummer & strTemp

            bChargeExist = False
            If Not String.IsNullOrEmpty(strChargennummer) Then

                ' Checked inside the lock, so the existence result cannot change between the check
                ' and this session's use of the number.
                bChargeExist = Basic.BasicFunctions.ChargeExist(context.Mandant,
                                                                strArtikelnr,
                                                                lAuspraegungCode,
                                                                strChargennummer)
                If bChargeExist Then

                    ' An existing number is not altered; the caller is told to reuse that batch
                    ' instead of creating it.
                    context.UseOldCharge = True

                Else


                End If
            End If

        Catch ex As Exception
            Tools.LogError(ex, context.Errors)
        Finally
            If Not sempahore Is Nothing Then
                sempahore.Dispose()
                sempahore = Nothing
            End If

            ' Failure is reported only through an empty number, after the semaphore has been
            ' released.
            If String.IsNullOrEmpty(strChargennummer) Or bErrorInCreate = True Then
                context.Cancel = True
                context.Errors.AppendError(Err_CraeteCharge,
                                           "Generieren der Chargennummer fehlgeschlagen! " & asi.GetDescriptionSummary,
                                           Assembly.GetExecutingAssembly.FullName & "::gCreateChargennummerTA")
            End If


            ' The item's batch number is always overwritten, either with the new value or with
            ' what was read before the Try.
            context.ChargenItem.Charge = strChargennummer

        End Try



    End Sub

    ''' <summary>
    ''' Chargennummer generieren (LJTU)
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    Public Shared Sub gCreateChargennummerLJTU(ByVal context As GarritixContextChargen)

        ' Builds an LJTU-style number: last two machine characters, last year digit, three-digit
        ' day of year, hour and minute. Example: machine "12", 2024-02-05 08:07 gives "12" + "4" +
        ' "036" + "08" + "07" = "1240360807".
        Dim sb As StringBuilder
        Dim strArtikelnr As String = String.Empty
        Dim lAuspraegungCode As Integer = 0
        Dim strChargennummer As String = String.Empty
        Dim strMaschinennr As String = String.Empty
        Dim dtErstelltDatum As DateTime = DateTime.MinValue

        Dim strTemp As String
        Dim lngTemp As Integer

        Dim sempahore As Semaphore = Nothing

        Dim atomValue As String
        Dim mutexName As String

        Dim bChargeExist As Boolean

        Try

            ' Read inside the Try, before the lock, so an early exit on a failed semaphore leaves
            ' the item's original number in place.
            strChargennummer = context.ChargenItem.Charge
            strArtikelnr = context.ChargenItem.Artikelnummer
            lAuspraegungCode = context.ChargenItem.AuspraegungID
            strMaschinennr = context.ChargenItem.MaschinenNr
            dtErstelltDatum = context.ChargenItem.ErstelltDatum

            atomValue = SEMA_ATOM_CREATE_CHARGE
            mutexName = SEMA_NAME_CREATE_CHARGE
            ' Same exclusive semaphore name and atom as the TA and placeholder generators, so the
            ' three never run concurrently.
            sempahore = context.Mandant.MultiUserServiceMain.AquireSemaphore(mutexName,
                                                                             atomValue,
                                                                             SemaphoreLockMode.Exclusive)

            If sempahore.Failed Then
                Exit Sub
            End If

            strTemp = String.Empty
            ' From here the number is built only from date and machine parts; no prefix is used.
            strChargennummer = String.Empty

            If DateTimeHelper.IsValidDate(dtErstelltDatum) = False Then dtErstelltDatum = Date.Now

            'Maschinennummer ohne Buchstaben
            strTemp = Right(strMaschinennr, 2)
            ' Machine numbers shorter than two characters are left-padded with zeros, e.g. "5"
            ' becomes "05".
            Do Until Len(strTemp) = 2
                strTemp = "0" & strTemp
            Loop
            strChargennummer = strChargennummer & strTemp
            ' `Right` of the year gives its last digit, e.g. 2024 gives "4", unlike the TA
            ' variant, which takes the first digit.
            strChargennummer = strChargennummer & Right(Year(dtErstelltDatum), 1)

            'XXXTage
            lngTemp = 0
            strTemp = ""
            lngTemp = dtErstelltDatum.DayOfYear
            ' Three-digit day of year, padded as in the TA variant.
            strTemp = Right(lngTemp, 3)
            Do Until Len(strTemp) = 3
                strTemp = "0" & strTemp
            Loop
            strChargennummer = strChargennummer & strTemp
            'Std.
            strTemp = Format(Hour(dtErstelltDatum), "00")
            ' Hour in 24-hour form, two digits; minutes follow the same pattern below.
            strChargennummer = strChargennummer & strTemp
            'Min.
            strTemp = Format(Minute(dtErstelltDatum), "00")
            strChargennummer = strChargennummer & strTemp

            bChargeExist = False
            ' As with TA, an existing batch is reused rather than renumbered.
            If Not String.IsNullOrEmpty(strChargennummer) Then
                sb = New StringBuilder
                bChargeExist = Basic.BasicFunctions.ChargeExist(context.Mandant,
                                                                strArtikelnr,
                                                                lAuspraegungCode,
                                                                strChargennummer)
                If bChargeExist Then
                    context.UseOldCharge = True
                Else

                End If
            End If
        Catch ex As Exception
            Tools.LogError(ex, context.Errors)
        Finally


            If Not sempahore Is Nothing Then
                sempahore.Dispose()
                sempahore = Nothing
            End If

            ' Unlike TA, only an empty number triggers the cancel and error 5003.
            If String.IsNullOrEmpty(strChargennummer) Then
                context.Cancel = True
                context.Errors.AppendError(Err_CraeteCharge,
                                           "Generieren der Chargennummer fehlgeschlagen! ",
                                           Assembly.GetExecutingAssembly.FullName & "::gCreateChargennummerTA")
            End If


            ' The result, or the original number after an early exit, is written back on every
            ' path.
            context.ChargenItem.Charge = strChargennummer
        End Try

    End Sub

    ''' <summary>
    ''' Expands the template in `method` into a batch number. The steps run in order: date and time
    ''' tokens, shift, order and machine tokens, running counters, bracketed NCalc formulas, prefix
    ''' and suffix, and finally the `{Zaehler}` uniqueness counters. Each later step sees the text
    ''' produced by the earlier ones.
    ''' </summary>
    Public Shared Sub gCreateChargennummerPlatzhalter(ByVal context As GarritixContextChargen, ByVal method As String)
        Dim sb As StringBuilder
        Dim strArtikelnr As String = String.Empty
        Dim lAuspraegungCode As Integer = 0
        Dim strChargennummer As String = String.Empty
        Dim strMaschinennr As String = String.Empty
        Dim lFA As Integer = 0
        Dim lngSchichtnr As Integer
        Dim dtErstelltDatum As DateTime = DateTime.MinValue
        Dim gl_Calendar As Globalization.Calendar = System.Globalization.CultureInfo.CurrentCulture.Calendar
        Dim lngTemp As Integer
        Dim strTemp As String

        Dim bChargeExist As Boolean
        Dim sempahore As Semaphore = Nothing
        Dim atomValue As String
        Dim mutexName As String
        Dim bManuelleEingabe As Boolean
        Dim sqlGeneric As New Text.StringBuilder
        Dim bErrorInCreate As Boolean
        Dim lChargennummerRegel As Integer
        Dim sPraefix As String = String.Empty
        Dim sSuffix As String = String.Empty
        Dim strTAN As String
        Dim lChargenTan As Integer
        Dim dateForCreate As Date

        ' Month letters for `{MonAlpha}`; there is no "I", so January is "A", August "H",
        ' September "J" and December "M".
        Dim ListMonate As New List(Of String) From {"A", "B", "C", "D", "E", "F", "G", "H", "J", "K", "L", "M"}
        Dim lStartPos As Integer
        Dim lEndPos As Integer
        Dim lLengthToChange As Integer
        Dim sReplace As String
        Dim sFormula As String

        Try

            bErrorInCreate = False

            Dim man As Mandant = context.Mandant

            strChargennummer = context.ChargenItem.Charge
            strArtikelnr = context.ChargenItem.Artikelnummer
            lAuspraegungCode = context.ChargenItem.AuspraegungID
            strMaschinennr = context.ChargenItem.MaschinenNr
            lFA = context.ChargenItem.FaBelID
            lngSchichtnr = context.ChargenItem.SchichtID
            dtErstelltDatum = context.ChargenItem.ErstelltDatum

            ' The client setting chooses the current time or the application date as the date for
            ' every token; any other value leaves the default `Date`.
            If man.PropertyManager.GetValue(abaPropertyIDs.dalnoViaNrDatumArt, 0) = abaEnumChargen.ChargennummerDatum.aktDatum Then
                dateForCreate = Date.Now()
            ElseIf man.PropertyManager.GetValue(abaPropertyIDs.dalnoViaNrDatumArt, 0) = abaEnumChargen.ChargennummerDatum.Prodart Then
                dateForCreate = Integration.BasicFunctions.AppDate
            End If

            ' For `Betriebsmittel` batches with takeover rule 4, the client-wide placeholder
            ' template replaces the `method` passed in.
            If context.ChargenRegel = abaEnumChargen.ChargennummerRegelnArtikel.Betriebsmittel And man.PropertyManager.GetValue(abaPropertyIDs.dalnoViaNrUebernahmeRegel) = 4 Then
                method = man.PropertyManager.GetValue(abaPropertyIDs.dalnoViaNrUebernahmeRegelPlatzhalter)
            End If


            sb = New StringBuilder
            sb.AppendFormat("Mandant = {0} AND Artikelnummer = {1}",
                context.Mandant.Id, SqlStrings.ToSqlString(strArtikelnr))

            sqlGeneric = New Text.StringBuilder
            ' Reads the article's numbering rule, prefix, suffix and manual-entry flag in one
            ' query; with no article row they keep their defaults.
            sqlGeneric.AppendFormat("SELECT {0}, {1}, {2}, {3} FROM {4} WITH (ReadUncommitted) WHERE {5}",
                                    TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_REGEL,
                                    TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_PRAEFIX,
                                    TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_SUFFIX,
                                    TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_MANUELLE_EINGABE,
                                    TABLE_ARTIKEL,
                                    sb.ToString)

            Using dre As IGenericReader = context.Mandant.MainDevice.GenericConnection.ExecuteReader(sqlGeneric.ToString)
                If dre.Read Then
                    lChargennummerRegel = dre.GetInt32(TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_REGEL)
                    sPraefix = dre.GetString(TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_PRAEFIX)
                    sSuffix = dre.GetString(TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_SUFFIX)
                    bManuelleEingabe = ConversionHelper.ToBoolean(dre.GetInt16(TABLE_ARTIKEL_USERFIELD_CHARGENNUMMER_MANUELLE_EINGABE))
                End If

            End Using

            atomValue = SEMA_ATOM_CREATE_CHARGE
            mutexName = SEMA_NAME_CREATE_CHARGE
            ' Lock taken after the article read and held through all counter and existence checks
            ' until Finally.
            sempahore = context.Mandant.MultiUserServiceMain.AquireSemaphore(mutexName,
                                                                             atomValue,
                                                                             SemaphoreLockMode.Exclusive)

            If sempahore.Failed Then
                Exit Sub
            End If

            ' An empty template builds nothing; Finally then writes back the incoming number and
            ' reports a failure only when that number is empty.
            If String.IsNullOrEmpty(method) Then
                Exit Sub
            End If

            strChargennummer = method

            ' `String.Replace` is case-sensitive and each token is closed by its brace, so the
            ' tokens do not overlap. For 2024, `{YYYY}` gives "2024", `{YY}` "24", `{Y}` "4" and
            ' `{--Y-}` "2".
            strChargennummer = strChargennummer.Replace("{YYYY}", dateForCreate.Year.ToString)
            strChargennummer = strChargennummer.Replace("{YY}", dateForCreate.Year.ToString.Substring(2))
            strChargennummer = strChargennummer.Replace("{Y}", dateForCreate.Year.ToString.Substring(3))
            strChargennummer = strChargennummer.Replace("{--Y-}", dateForCreate.Year.ToString.Substring(2, 1))

            ' Month names and abbreviations follow the current culture; `{MM}` is the two-digit
            ' month, distinct from `{mm}` for minutes.
            strChargennummer = strChargennummer.Replace("{MMMM}", dateForCreate.ToString("MMMM"))
            strChargennummer = strChargennummer.Replace("{MMM}", dateForCreate.ToString("MMM"))
            strChargennummer = strChargennummer.Replace("{MM}", dateForCreate.ToString("MM"))

            ' `{TTT}` is the full and `{TT}` the abbreviated weekday name, in the current culture.
            strChargennummer = strChargennummer.Replace("{TTT}", dateForCreate.ToString("dddd"))
            strChargennummer = strChargennummer.Replace("{TT}", dateForCreate.ToString("ddd"))
            ' Weekday number from the `DayOfWeek` enum, where Sunday is 0 and Monday is 1.
            strChargennummer = strChargennummer.Replace("{T}", CShort(dateForCreate.DayOfWeek).ToString("d"))

            strChargennummer = strChargennummer.Replace("{DD}", dateForCreate.ToString("dd"))
            ' Second digit of the two-digit day, e.g. day 05 gives "5" and day 17 gives "7".
            strChargennummer = strChargennummer.Replace("{D}", dateForCreate.ToString("dd").Substring(1, 1))

            ' Week number with weeks starting on Monday and week 1 being the first with at least
            ' four days in the new year; the Integer result is stored as text.
            strTemp = gl_Calendar.GetWeekOfYear(dateForCreate,
                                                       Globalization.CalendarWeekRule.FirstFourDayWeek,
                                                       DayOfWeek.Monday)

            ' Pads the week to two digits, e.g. week 6 becomes "06".
            Do Until strTemp.Length >= 2
                strTemp = String.Format("0{0}", strTemp)
            Loop
            strChargennummer = strChargennummer.Replace("{W}", strTemp)

            lngTemp = 0
            strTemp = ""
            lngTemp = dateForCreate.DayOfYear
            ' `{JJJ}` is the day of year, padded to three digits, e.g. 5 February gives "036".
            strTemp = Right(lngTemp, 3)
            Do Until Len(strTemp) >= 3
                strTemp = "0" & strTemp
            Loop
            strChargennummer = strChargennummer.Replace("{JJJ}", strTemp)

            ' `{hh}` uses the "HH" format, so hours are in 24-hour form.
            strChargennummer = strChargennummer.Replace("{hh}", dateForCreate.ToString("HH"))
            strChargennummer = strChargennummer.Replace("{mm}", dateForCreate.ToString("mm"))
            strChargennummer = strChargennummer.Replace("{ss}", dateForCreate.ToString("ss"))

            ' `{S}` becomes the last character of the shift number's text; if the shift cannot be
            ' loaded, the last character of `vbUndefinedShort`'s text is used.
            Dim sch As New Schicht

            Try
                Dim shortSchichtnr As Short = vbUndefinedShort

                If sch.bInit(context.Mandant, context.ChargenItem.SchichtID) Then
                    shortSchichtnr = sch.Schichtnummer
                End If

                If shortSchichtnr.ToString.Length > 0 Then
                    strChargennummer = strChargennummer.Replace("{S}", shortSchichtnr.ToString.Substring(shortSchichtnr.ToString.Length - 1))
                Else
                    strChargennummer = strChargennummer.Replace("{S}", "0")
                End If
            Catch ex As Exception
                Throw

            End Try
            sch = Nothing

            ' `{FA}` becomes the production order's BelID, or disappears when there is none.
            If lFA > 0 Then
                strChargennummer = strChargennummer.Replace("{FA}", lFA.ToString)
            Else
                strChargennummer = strChargennummer.Replace("{FA}", "")
            End If


            ' `{A}` and `{AA}` take the last one or two characters of the machine number,
            ' left-padded with zeros when it is shorter.
            strTemp = Right(strMaschinennr, 1)
            Do Until Len(strTemp) >= 1
                strTemp = "0" & strTemp
            Loop
            strChargennummer = strChargennummer.Replace("{A}", strTemp)
            strTemp = Right(strMaschinennr, 2)
            Do Until Len(strTemp) >= 2
                strTemp = "0" & strTemp
            Loop
            strChargennummer = strChargennummer.Replace("{AA}", strTemp)
            ' `{GJ2}` and `{GJ4}` take the last two or four characters of the client's financial
            ' year.
            strTemp = Right(Integration.BasicFunctions.ManJahr.ToString, 2)

            strChargennummer = strChargennummer.Replace("{GJ2}", strTemp)
            strTemp = Right(Integration.BasicFunctions.ManJahr.ToString, 4)
            strChargennummer = strChargennummer.Replace("{GJ4}", strTemp)

            ' `Month - 1` indexes the twelve-letter list, so every month from 1 to 12 maps to one
            ' letter.
            strChargennummer = strChargennummer.Replace("{MonAlpha}", ListMonate(dateForCreate.Month - 1))

            ' A single counter value is drawn here, before any replacement, so every `{lfdNr…}`
            ' token in the template receives the same number. `Betriebsmittel` batches share one
            ' counter; other rules count per article.
            If strChargennummer.Contains("{lfdNr") Then
                If lChargennummerRegel = abaEnumChargen.ChargennummerRegelnArtikel.Betriebsmittel Then
                    strTAN = TAN_PRAEFIX_CHARGE & TAN_SUFFIX_CHARGE
                Else
                    strTAN = TAN_PRAEFIX_CHARGE_LFD & strArtikelnr
                End If
                lChargenTan = Basic.BasicFunctions.GetChargenTan(context.Mandant, strTAN, CHARGE_START_TAN)

            End If

            ' Each pass handles the first `{lfdNrN}` token, where N is the width after the
            ' six-character "{lfdNr". `Replace` then removes every identical token, and the loop
            ' repeats for the other widths.
            Do While strChargennummer.Contains("{lfdNr")
                lStartPos = strChargennummer.IndexOf("{lfdNr") + 6
                lEndPos = strChargennummer.IndexOf("}", lStartPos)
                ' The width between "{lfdNr" and the next "}" must be a number that CInt accepts.
                ' CInt throws on anything else, and the token is replaced exactly as written.
                lLengthToChange = CInt(strChargennummer.Substring(lStartPos, lEndPos - lStartPos))
                ' `Right` keeps only the last N digits and the loop pads shorter values. Counter
                ' 123 with `{lfdNr5}` gives "00123", and counter 123456 with `{lfdNr4}` gives
                ' "3456".
                strTemp = Right(lChargenTan, lLengthToChange)

                Do Until Len(strTemp) >= lLengthToChange
                    strTemp = "0" & strTemp
                Loop
                strChargennummer = strChargennummer.Replace("{lfdNr" & strChargennummer.Substring(lStartPos, lEndPos - lStartPos) & "}", strTemp)
            Loop

            ' Monthly counters: the key includes the accounting period of the creation date, so
            ' numbering starts afresh in each period.
            If strChargennummer.Contains("{MonLfdNr") Then
                If lChargennummerRegel = abaEnumChargen.ChargennummerRegelnArtikel.Betriebsmittel Then
                    strTAN = TAN_PRAEFIX_CHARGE & man.PeriodenManager.Perioden.Date2Periode(dateForCreate).Value.ToString & "_" & TAN_SUFFIX_CHARGE
                Else
                    strTAN = TAN_PRAEFIX_CHARGE_LFD & man.PeriodenManager.Perioden.Date2Periode(dateForCreate).Value.ToString & "_" & strArtikelnr
                End If
                lChargenTan = Basic.BasicFunctions.GetChargenTan(context.Mandant, strTAN, CHARGE_START_TAN)

            End If

            ' Same width handling as `{lfdNr}`; the offset 9 is the length of "{MonLfdNr".
            Do While strChargennummer.Contains("{MonLfdNr")
                lStartPos = strChargennummer.IndexOf("{MonLfdNr") + 9
                lEndPos = strChargennummer.IndexOf("}", lStartPos)
                lLengthToChange = CInt(strChargennummer.Substring(lStartPos, lEndPos - lStartPos))
                strTemp = Right(lChargenTan, lLengthToChange)

                Do Until Len(strTemp) >= lLengthToChange
                    strTemp = "0" & strTemp
                Loop
                strChargennummer = strChargennummer.Replace("{MonLfdNr" & strChargennummer.Substring(lStartPos, lEndPos - lStartPos) & "}", strTemp)
            Loop

            'Formeln in der Chargengenerierung berechnen
            Do While strChargennummer.Contains("[") And strChargennummer.Contains("]")
                ' Takes the text between the first "[" and the first "]" as an NCalc expression
                ' and replaces the bracketed part with its result, e.g. "A[2*3]" becomes "A6"; the
                ' loop continues while both brackets remain.
                sFormula = strChargennummer.Substring(strChargennummer.IndexOf("[") + 1, strChargennummer.IndexOf("]") - strChargennummer.IndexOf("[") - 1)
                sReplace = "[" & sFormula & "]"
                strChargennummer = strChargennummer.Replace(sReplace.ToString, CType(New NCalc.Expression(sFormula).Evaluate(), String))
            Loop

            ' `Betriebsmittel` numbers get the client-wide default prefix and postfix; all other
            ' rules get the article's own prefix and suffix.
            If lChargennummerRegel = abaEnumChargen.ChargennummerRegelnArtikel.Betriebsmittel Then
                strChargennummer = context.Mandant.PropertyManager.GetValue(abaPropertyIDs.dalnoViaNrDefaultBeleg, "") & strChargennummer & context.Mandant.PropertyManager.GetValue(abaPropertyIDs.dalnoViaNrDefaultBelegPostfix, "")
            Else
                strChargennummer = String.Concat(sPraefix, strChargennummer, sSuffix)
            End If

            Dim hasZaehler As Boolean = False
            ' The plain `{Zaehler}` token is noted and removed before any check; the number
            ' without it is tested first.
            hasZaehler = strChargennummer.Contains("{Zaehler}")

            strChargennummer = strChargennummer.Replace("{Zaehler}", "")

            bChargeExist = False
            ' Counter lookup only runs when the template asked for `{Zaehler}`; otherwise an
            ' existing number is returned unchanged.
            If Not String.IsNullOrEmpty(strChargennummer) And hasZaehler = True Then
                sb = New StringBuilder
                sb.AppendFormat("(Mandant = {0})", context.Mandant.Id)
                sb.AppendFormat(" AND (Charge = {0})", SqlStrings.ToSqlString(strChargennummer))
                ' `Betriebsmittel` numbers must be unique across all articles of the client; other
                ' numbers only per article and characteristic.
                If lChargennummerRegel <> abaEnumChargen.ChargennummerRegelnArtikel.Betriebsmittel Then
                    sb.AppendFormat(" AND (Artikel = {0})", SqlStrings.ToSqlString(strArtikelnr))
                    sb.AppendFormat(" AND (AuspraegungID = {0})", lAuspraegungCode)
                End If

                bChargeExist = context.Mandant.MainDevice.Lookup.RowExists(TABLE_CHARGEN_COLUMN_CHARGE,
                                                                           TABLE_CHARGEN,
                                                                           sb.ToString)

                If bChargeExist Then
                    If hasZaehler = True Then
                        Dim i As Integer = 0
                        Dim strLocalChargeNumber As String = String.Empty
                        ' Appends ".1", ".2", … until a free number is found. If "240205" and
                        ' "240205.1" already exist, the result is "240205.2".
                        Do
                            i += 1
                            strLocalChargeNumber = String.Format("{0}.{1}", strChargennummer, i.ToString)
                            sb = New StringBuilder
                            sb.AppendFormat("(Mandant = {0})", context.Mandant.Id)
                            sb.AppendFormat(" AND (Charge = {0})", SqlStrings.ToSqlString(strLocalChargeNumber))
                            If lChargennummerRegel <> abaEnumChargen.ChargennummerRegelnArtikel.Betriebsmittel Then
                                sb.AppendFormat(" AND (Artikel = {0})", SqlStrings.ToSqlString(strArtikelnr))
                                sb.AppendFormat(" AND (AuspraegungID = {0})", lAuspraegungCode)
                            End If
                            If Not context.Mandant.MainDevice.Lookup.RowExists(TABLE_CHARGEN_COLUMN_CHARGE,
                                                                                TABLE_CHARGEN,
                                                                                sb.ToString) Then
                                Exit Do
                            End If
                        Loop

                        ' Set only after a taken base number was found and a free suffixed variant
                        ' chosen.
                        If Not String.IsNullOrEmpty(strLocalChargeNumber) Then
                            strChargennummer = strLocalChargeNumber
                        End If

                    Else

                    End If
                End If


            End If

            ' The width form `{ZaehlerN}` is handled separately; plain `{Zaehler}` tokens were
            ' already removed above.
            If strChargennummer.Contains("{Zaehler") Then

                lStartPos = strChargennummer.IndexOf("{Zaehler") + 8
                ' The closing brace is searched from the start of the text, so this assumes the
                ' earlier steps left no other "}" before the counter.
                lEndPos = strChargennummer.IndexOf("}")
                lLengthToChange = CInt(strChargennummer.Substring(lStartPos, lEndPos - lStartPos))

                Dim i As Integer = 0
                Dim strLocalChargeNumber As String = String.Empty
                bChargeExist = False
                Do
                    i += 1
                    ' Counter values may use at most N digits. With `{Zaehler2}`, values 01 to 99
                    ' are tried and 100 raises the exception.
                    If i.ToString.Length > lLengthToChange Then
                        context.Cancel = True
                        Throw New OfficeLineException("Der max. Wert Zähler wurde bereits erreicht!")
                    End If

                    strTemp = Right(i, lLengthToChange)
                    Do Until Len(strTemp) >= lLengthToChange
                        strTemp = "0" & strTemp
                    Loop
                    ' Each candidate replaces every identical token with the padded value and is
                    ' then checked in the batch table with the same scope rules as above.
                    strLocalChargeNumber = strChargennummer.Replace("{Zaehler" & strChargennummer.Substring(lStartPos, lEndPos - lStartPos) & "}", strTemp)
                    sb = New StringBuilder
                    sb.AppendFormat("(Mandant = {0})", context.Mandant.Id)
                    sb.AppendFormat(" AND (Charge = {0})", SqlStrings.ToSqlString(strLocalChargeNumber))

                    If lChargennummerRegel <> abaEnumChargen.ChargennummerRegelnArtikel.Betriebsmittel Then
                        sb.AppendFormat(" AND (Artikel = {0})", SqlStrings.ToSqlString(strArtikelnr))
                        sb.AppendFormat(" AND (AuspraegungID = {0})", lAuspraegungCode)
                    End If

                    If Not man.MainDevice.Lookup.RowExists(TABLE_CHARGEN_COLUMN_CHARGE,
                                                           TABLE_CHARGEN,
                                                           sb.ToString) Then
                        Exit Do
                    End If
                Loop
                ' `strTemp` still holds the first free counter value when the loop exits.
                strChargennummer = strChargennummer.Replace("{Zaehler" & strChargennummer.Substring(lStartPos, lEndPos - lStartPos) & "}", strTemp)
            End If


        Catch ex As Exception
            ' Clearing the number makes Finally report error 5003 and write an empty batch number.
            Tools.LogError(ex, context.Errors)
            strChargennummer = String.Empty
        Finally
            If Not sempahore Is Nothing Then
                sempahore.Dispose()
                sempahore = Nothing
            End If

            ' Any error, including a counter overflow or a formula error, leaves an empty number.
            ' Only an empty number is reported here.
            If String.IsNullOrEmpty(strChargennummer) Then
                context.Cancel = True
                context.Errors.AppendError(Err_CraeteCharge,
                                           "Generieren der Chargennummer fehlgeschlagen! ",
                                           String.Concat(Assembly.GetExecutingAssembly.FullName, "::gCreateChargennummerPlatzhalter"))

            End If

            ' The item's number is written on every path, including early exits, where it is the
            ' incoming value.
            context.ChargenItem.Charge = strChargennummer
        End Try

    End Sub

    ''' <summary>
    ''' Palette variant: for a palette holding exactly one article, fills in missing batch expiry
    ''' dates from the oldest withdrawn material, or from the calculated shelf life, and stores them
    ''' on the batch rows.
    ''' </summary>
    Public Shared Sub CreateVerfallsdatumMHDausMaterialentnahmen(man As Mandant,
                                                                 palette As IPalette)
        ' Verfallsdatum ältestes MHD aus Materialentnahmen

        If palette Is Nothing Then
            Exit Sub
        End If

        ' An empty palette is skipped before any lookup.
        If palette.Positionen.Count < 1 Then
            Exit Sub
        End If

        Dim paletteCountArt As Int16 = 0
        Dim paletteFirstpos As IPalettePosition = Nothing

        Try

            ' Counts positions with a positive base quantity and remembers the last one; zero or
            ' several such positions end the method below.
            For Each paletteMenge In palette.Positionen
                If paletteMenge.MengeBasis > 0 Then
                    paletteCountArt += 1
                    paletteFirstpos = paletteMenge
                End If
            Next


            Select Case paletteCountArt
                Case Is <= 0
                    Exit Sub
                Case Is > 1
                    Exit Sub
                Case Else
                    ' paletteFirstpos holds the single position with a positive quantity.
            End Select

            If paletteFirstpos Is Nothing Then
                Exit Sub
            End If


            ' Only articles marked with the special shelf-life rule are processed.
            If ArtikelMitMhdSonderregelMhdAusMaterialentnahmen(man,
                                                               paletteFirstpos.Artikelnummer) = False Then
                Exit Sub
            End If

            Dim faBelId As Integer = 0
            ' The palette's production order takes precedence; the position's target order is the
            ' fallback, and with neither nothing is written.
            faBelId = palette.ProdAuftragNummer

            If faBelId = 0 Then
                faBelId = paletteFirstpos.ZielFaBelID
            End If

            If faBelId = 0 Then
                'oder wieder: Lieferschein
                Exit Sub
            End If

            Dim strArtikel As String = paletteFirstpos.Artikelnummer
            Dim AuspraegungCode As Integer = paletteFirstpos.AuspraegungID
            If String.IsNullOrWhiteSpace(strArtikel) Then
                Exit Sub
            End If

            ' Each batch on the single position is handled on its own; batches that already have a
            ' valid expiry date are kept.
            For Each cEintrag In paletteFirstpos.Chargen


                Dim ce As ChargenEintrag = cEintrag.ToChargenEintrag()

                Dim verfallsdatum As DateTime = BasicFunctions.LookupChargeVerfallsdatum(man,
                                                                                         strArtikel,
                                                                                         AuspraegungCode,
                                                                                         ce.Charge)

                If DateTimeHelper.IsValidDate(verfallsdatum) Then Continue For

                ' The lookup depends only on the order, not on the batch, so every batch without a
                ' date gets the same withdrawal minimum.
                Dim mhdAusMaterialentnahme As DateTime = LookupVerfallsdatumMhdAusMaterialentnahmen(man,
                                                                                                    faBelId)


                ' Without withdrawal dates the shelf life is calculated from the palette's
                ' production date, or from today.
                If DateTimeHelper.IsValidDate(mhdAusMaterialentnahme) = False Then

                    Dim datumHerstellung As DateTime = palette.Herstellungsdatum
                    If DateTimeHelper.IsValidDate(datumHerstellung) = False Then
                        datumHerstellung = DateTime.Today
                    End If

                    mhdAusMaterialentnahme = CalculateMhd(man, strArtikel, datumHerstellung, faBelId)
                End If

                If DateTimeHelper.IsValidDate(mhdAusMaterialentnahme) Then
                    ' Only valid dates are stored; a `MinValue` from a blocked re-entrant
                    ' `CalculateMhd` leaves the batch untouched.
                    UpdateChargeVerfallsdatum(man, strArtikel, AuspraegungCode, cEintrag.Charge, mhdAusMaterialentnahme)
                End If
            Next

        Catch ex As Exception
            Throw

        End Try
    End Sub

    ''' <summary>
    ''' Feedback hook for delivery (`Ablieferung`) feedback. It gives delivered batches of a
    ''' special-rule article the oldest material expiry of the order, or a calculated shelf life. It
    ''' returns True on every path that does not throw.
    ''' </summary>
    Friend Shared Function CreateVerfallsdatumOnFertigmeldung(ByVal context As Pps.RueckmeldungEngine.GarritixContextParameterBag) As Boolean

        ' The feedback object is taken from the parameter bag under the key "Rueckmeldung".
        Dim rm As Pps.RueckmeldungEngine.Rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"),
                                                              Pps.RueckmeldungEngine.Rueckmeldung)
        Dim man As Mandant = context.Mandant

        Try

            ' Other feedback types and feedback without storage places pass through untouched.
            If rm.RueckmeldungTyp <> Pps.RueckmeldungEngine.eRueckmeldungTyp.Ablieferung Then
                Return True
            End If

            If rm.Lagerplaetze Is Nothing OrElse rm.Lagerplaetze.Count = 0 Then
                Return True
            End If

            If ArtikelMitMhdSonderregelMhdAusMaterialentnahmen(man, rm.Artikelnummer) = False Then
                Return True
            End If

            'Liste mit Einträgen der Returned Chargen erstellen
            Dim chargenList As IList(Of ChargenEintrag) = New List(Of ChargenEintrag)
            ' Collects batch entries from every storage place, skipping blank batch names and
            ' keeping only the first entry per batch name, compared case-insensitively.
            For Each chargenGroup As IList(Of ChargenEintrag) In rm.Lagerplaetze _
                                .Where(Function(p) p.ChargenCollection IsNot Nothing AndAlso p.ChargenCollection.Count > 0) _
                                .ToList _
                                .Select(Function(lp) lp.ChargenCollection.Where(Function(p) Not String.IsNullOrWhiteSpace(p.Charge)).ToList)

                For Each chargeReturn In chargenGroup
                    If chargenList.Any(Function(p) p.Charge.ToUpper = chargeReturn.Charge.ToUpper) Then
                        Continue For
                    End If
                    chargenList.Add(chargeReturn)
                Next
            Next

            ' Batches that already carry a valid expiry date are left as they are.
            For Each eintrag In chargenList

                Dim verfallsdatum As DateTime = BasicFunctions.LookupChargeVerfallsdatum(man,
                                                                                         rm.Artikelnummer,
                                                                                         rm.AuspraegungsHandle,
                                                                                         eintrag.Charge)

                If DateTimeHelper.IsValidDate(verfallsdatum) Then Continue For

                ' The feedback's `BelegHandle` is the production order passed to the withdrawal
                ' lookup.
                Dim mhdAusMaterialentnahme As DateTime = LookupVerfallsdatumMhdAusMaterialentnahmen(man, rm.BelegHandle)

                If DateTimeHelper.IsValidDate(mhdAusMaterialentnahme) = False Then

                    ' Base date for the calculated shelf life: feedback start, else end, else
                    ' creation date, else today.
                    Dim dt As DateTime = rm.DatumZeitStart
                    If DateTimeHelper.IsValidDate(dt) = False Then
                        dt = rm.DatumZeitEnde
                    End If
                    If DateTimeHelper.IsValidDate(dt) = False Then
                        dt = rm.DatumErstellt
                    End If
                    If DateTimeHelper.IsValidDate(dt) = False Then
                        dt = DateTime.Today
                    End If
                    ' Passes the order so `ChargeCalcMHD` can use it; re-entry returns `MinValue`
                    ' and is skipped below.
                    mhdAusMaterialentnahme = CalculateMhd(man, rm.Artikelnummer, dt, rm.BelegHandle)
                End If

                If DateTimeHelper.IsValidDate(mhdAusMaterialentnahme) Then
                    UpdateChargeVerfallsdatum(man, rm.Artikelnummer, rm.AuspraegungsHandle, eintrag.Charge, mhdAusMaterialentnahme)
                End If

            Next

            Return True

        Catch ex As Exception
            rm.Errors.AppendException(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Feedback hook for material withdrawals. Until the order has any delivery feedback, it lowers
    ''' the expiry date of the order's template batch (`USER_ChargePalVorlage`) to the oldest expiry
    ''' among the withdrawn batches. Example: withdrawn batches expiring 2025-03-01 and 2025-01-15,
    ''' template at 2025-02-01, gives 2025-01-15; a template at 2025-01-01 is left unchanged.
    ''' </summary>
    Friend Shared Function CreateVerfallsdatumOnMaterialentnahme(ByVal context As Pps.RueckmeldungEngine.GarritixContextParameterBag) As Boolean
        Dim rm As Pps.RueckmeldungEngine.Rueckmeldung = CType(context.Bag.ObjectValues("Rueckmeldung"),
                                                              Pps.RueckmeldungEngine.Rueckmeldung)
        Dim man As Mandant = context.Mandant

        Dim strArtikelSonderruege As String = ""
        Dim strAuspraegungSonderregel As Integer = 0
        Dim strChargeSonderregel As String = ""

        Try

            If rm.RueckmeldungTyp <> Pps.RueckmeldungEngine.eRueckmeldungTyp.Materialentnahme Then
                Return True
            End If

            If rm.Lagerplaetze Is Nothing OrElse rm.Lagerplaetze.Count = 0 Then
                Return True
            End If

            ' The special rule is tested on the order's finished article, not on the withdrawn
            ' material.
            strArtikelSonderruege = LookupFaFertigungsartikel(man, rm.BelegHandle)
            If String.IsNullOrWhiteSpace(strArtikelSonderruege) Then Return True
            If ArtikelMitMhdSonderregelMhdAusMaterialentnahmen(man, strArtikelSonderruege) = False Then
                Return True
            End If

            ' Variant of the finished article, used to address its template batch row.
            strAuspraegungSonderregel = LookupFaFertigungsartikelAuspraegungId(man, rm.BelegHandle)

            ' Once a delivery has been reported for the order, withdrawals no longer change the
            ' template batch.
            If LookupCountFaFertigungMeldungen(man, rm.BelegHandle) > 0 Then Return True

            ' Without a template batch on the order there is nothing to update.
            strChargeSonderregel = LookupFaFertigungsCharge(man, rm.BelegHandle)
            If String.IsNullOrWhiteSpace(strChargeSonderregel) Then Return True

            ' Current expiry of the template batch, used to decide whether the new date is
            ' earlier.
            Dim valueVerfallsdatumSonderregel As DateTime = BasicFunctions.LookupChargeVerfallsdatum(man,
                                                                                         strArtikelSonderruege,
                                                                                         strAuspraegungSonderregel,
                                                                                         strChargeSonderregel)


            'Liste mit Einträgen der Returned Chargen erstellen
            Dim chargenList As IList(Of ChargenEintrag) = New List(Of ChargenEintrag)
            For Each chargenGroup As IList(Of ChargenEintrag) In rm.Lagerplaetze _
                                .Where(Function(p) p.ChargenCollection IsNot Nothing AndAlso p.ChargenCollection.Count > 0) _
                                .ToList _
                                .Select(Function(lp) lp.ChargenCollection.Where(Function(p) Not String.IsNullOrWhiteSpace(p.Charge)).ToList)

                For Each chargeReturn In chargenGroup
                    If chargenList.Any(Function(p) p.Charge.ToUpper = chargeReturn.Charge.ToUpper) Then
                        Continue For
                    End If
                    chargenList.Add(chargeReturn)
                Next
            Next

            Dim mhdAusMaterialentnahme As DateTime = DateTime.MinValue

            ' Tracks the earliest valid expiry among the withdrawn batches of the feedback's
            ' material article; batches without a valid date are ignored.
            For Each eintrag In chargenList

                Dim verfallsdatum As DateTime = BasicFunctions.LookupChargeVerfallsdatum(man,
                                                                                         rm.Artikelnummer,
                                                                                         rm.AuspraegungsHandle,
                                                                                         eintrag.Charge)

                If DateTimeHelper.IsValidDate(verfallsdatum) = False Then Continue For

                If DateTimeHelper.IsValidDate(mhdAusMaterialentnahme) = False Then
                    mhdAusMaterialentnahme = verfallsdatum
                ElseIf mhdAusMaterialentnahme > verfallsdatum Then
                    mhdAusMaterialentnahme = verfallsdatum
                End If
            Next

            If DateTimeHelper.IsValidDate(mhdAusMaterialentnahme) = True Then
                ' The template batch is only ever moved to an earlier date, or set when it had no
                ' valid date.
                If DateTimeHelper.IsValidDate(valueVerfallsdatumSonderregel) = False OrElse mhdAusMaterialentnahme < valueVerfallsdatumSonderregel Then
                    UpdateChargeVerfallsdatum(man, strArtikelSonderruege, strAuspraegungSonderregel, strChargeSonderregel, mhdAusMaterialentnahme)
                End If
            End If

            Return True

        Catch ex As Exception
            rm.Errors.AppendException(ex)
            Throw
        End Try

    End Function

    ''' <summary>
    ''' True only when the article's `USER_MHDSonderregel` field equals the fixed rule text,
    ''' ignoring case; an empty or missing field gives False.
    ''' </summary>
    Public Shared Function ArtikelMitMhdSonderregelMhdAusMaterialentnahmen(man As Mandant,
                                                                           artikel As String) As Boolean
        Dim whareArtikel As String = String.Format("Mandant = {0} AND Artikelnummer = {1}",
                                                   man.Id,
                                                   SqlStrings.ToSqlString(artikel))

        Dim strMHDSonderregel As String = man.MainDevice.Lookup.GetString("USER_MHDSonderregel", "ELBELORArtikel", whareArtikel, "")

        ' Invariant-culture, case-insensitive comparison, so differences in case in the stored
        ' text still match.
        If String.Equals(strMHDSonderregel, "Verfallsdatum (ältestes MHD aus Materialentnahmen)", StringComparison.InvariantCultureIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes a new expiry date to one batch row, identified by client, article, variant and batch;
    ''' when no such batch exists, nothing is written.
    ''' </summary>
    Private Shared Sub UpdateChargeVerfallsdatum(man As Mandant,
                                                 artikel As String,
                                                 auspraegungId As Integer,
                                                 charge As String,
                                                 verfallsdatum As DateTime)

        ' Existence is checked first so an update is only issued for a batch that is present.
        If Basic.BasicFunctions.ChargeExist(man,
                                            artikel,
                                            auspraegungId,
                                            charge) = False Then

            Exit Sub
        End If

        ' Key values go into the SQL text through `SqlStrings.ToSqlString`; only the date is a
        ' command parameter.
        Dim whereCharge As String = String.Format("Mandant = {0} AND Artikel = {1} AND AuspraegungID = {2} AND Charge = {3}",
                                                  man.Id,
                                                  SqlStrings.ToSqlString(artikel),
                                                  auspraegungId,
                                                  SqlStrings.ToSqlString(charge))

        Dim sqlStringUpdate As New Text.StringBuilder

        Dim cmd As IGenericCommand

        ' Updates `ELBELORChargen` directly.
        sqlStringUpdate.Append("UPDATE ELBELORChargen SET Verfallsdatum = @Verfallsdatum")
        sqlStringUpdate.AppendFormat(" WHERE  {0} ", whereCharge)

        cmd = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlStringUpdate.ToString)

        cmd.AppendInParameter("Verfallsdatum", GetType(DateTime), verfallsdatum)
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Runs the standard shelf-life calculation for an article and order, guarded by the
    ''' `ParameterBag` flag "CalculateMhd". A nested call on the same client while the flag is set
    ''' returns `MinValue` at once, and the callers skip that value.
    ''' </summary>
    Private Shared Function CalculateMhd(man As Mandant,
                                         artikel As String,
                                         produktionsdatum As DateTime,
                                         faBelId As Integer) As DateTime

        Dim verfallsdatum As DateTime = DateTime.MinValue
        Dim bCalculated As Boolean = False

        Try

            ' The flag only counts once it exists in the bag and converts to True.
            If man.ParameterBag.ExistParameter("CalculateMhd") Then
                bCalculated = ConversionHelper.ToBoolean(man.ParameterBag.ShortValues("CalculateMhd"))
            End If
            If bCalculated Then
                Return verfallsdatum
            End If

            ' The flag is set before the call and reset to 0 both after it and when it throws, so
            ' a failed calculation does not block later ones.
            man.ParameterBag.ShortValues("CalculateMhd") = -1
            verfallsdatum = ChargenFunctions.ChargeCalcMHD(man,
                                                           artikel,
                                                           produktionsdatum,
                                                           DateTime.MinValue,
                                                           faBelId,
                                                           Nothing)
            man.ParameterBag.ShortValues("CalculateMhd") = 0
            Return verfallsdatum
        Catch ex As Exception
            ' Reset on failure before rethrowing.
            man.ParameterBag.ShortValues("CalculateMhd") = 0
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads the finished article of production order `faBelId` from `ELBELORPpsFaBelege`.
    ''' </summary>
    Private Shared Function LookupFaFertigungsartikel(man As Mandant, faBelId As Integer) As String

        Dim sbw As New StringBuilder
        sbw.AppendFormat("Mandant = {0} AND BelID = {1}",
                         man.Id,
                         faBelId
                         )
        Return man.MainDevice.GenericConnection.Lookup.GetString("Artikelnummer",
                                                                 "ELBELORPpsFaBelege",
                                                                 sbw.ToString())

    End Function

    ''' <summary>
    ''' Reads the `AuspraegungID` of the order's finished article from the same order row.
    ''' </summary>
    Private Shared Function LookupFaFertigungsartikelAuspraegungId(man As Mandant, faBelId As Integer) As Integer

        Dim sbw As New StringBuilder
        sbw.AppendFormat("Mandant = {0} AND BelID = {1}",
                         man.Id,
                         faBelId
                         )
        Return man.MainDevice.GenericConnection.Lookup.GetInt32("AuspraegungID",
                                                                "ELBELORPpsFaBelege",
                                                                 sbw.ToString())

    End Function

    ''' <summary>
    ''' Reads the order's template batch from the user field `USER_ChargePalVorlage`.
    ''' </summary>
    Private Shared Function LookupFaFertigungsCharge(man As Mandant, faBelId As Integer) As String
        Dim sbw As New StringBuilder
        sbw.AppendFormat("Mandant = {0} AND BelID = {1}",
                         man.Id,
                         faBelId
                         )
        Return man.MainDevice.GenericConnection.Lookup.GetString("USER_ChargePalVorlage",
                                                                 "ELBELORPpsFaBelege",
                                                                 sbw.ToString())

    End Function

    ''' <summary>
    ''' Counts the order's feedback rows of type `Ablieferung`; any count above 0 stops the
    ''' withdrawal hook.
    ''' </summary>
    Private Shared Function LookupCountFaFertigungMeldungen(man As Mandant, faBelId As Integer) As Integer

        Dim sbw As New StringBuilder
        sbw.AppendFormat("Mandant = {0} AND BelID = {1}",
                         man.Id,
                         faBelId
                         )
        ' The enum is cast to Short so the condition compares the stored numeric type.
        sbw.AppendFormat(" AND Typ = {0}",
                         CShort(Pps.RueckmeldungEngine.eRueckmeldungTyp.Ablieferung)
                         )
        Return man.MainDevice.GenericConnection.Lookup.RowCount("ELBELORPpsRueckmeldungen",
                                                                sbw.ToString())
    End Function
End Class
