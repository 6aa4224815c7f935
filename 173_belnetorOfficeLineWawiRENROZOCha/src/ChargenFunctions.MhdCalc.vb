' Computes a batch's best-before date from per-article settings, derives a production date back
' from a best-before date, and releases a batch from its locks. Both date functions first load the
' article's settings through ReadArtikelMHDConfiguration, which reads a single article row.
' ChargeCalcMHD then runs a chain of stages in which a later stage may override an earlier one,
' passes the result through a GARRITIX hook and may open an input dialog. The public status
' methods always throw. ChargeFreigebenSub works only through the batch data provider and the
' per-row status methods.
Option Explicit On
Option Strict On
Imports System
Imports System.Data
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Shared.Security

Imports belnetor.OfficeLine.Integration
Imports belnetor.RENROZO.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic

Partial Public Class ChargenFunctions


#Region "Calc"

    ''' <summary>
    ''' This works out a batch's best-before date in a fixed order: template date, duration with
    ''' cap, locked production order date, weekday or day-of-month shift, GARRITIX hook, manual entry. It
    ''' returns DateTime.MinValue when no date results.
    ''' </summary>
    Public Shared Function ChargeCalcMHD(ByVal man As Mandant, ByVal artikel As String,
                                    ByVal produktionsdatum As DateTime,
                                    Optional ByVal verfallsdatum As DateTime = #12:00:00 AM#,
                                    Optional ByVal faid As Integer = 0,
                                    Optional ByVal errors As ApplicationStateInfo = Nothing) As DateTime
        ' Holds the computed date; it stays DateTime.MinValue unless the duration step, the locked
        ' order date or a shift sets it. It is passed to the hook as the computed value, while
        ' verfallsdatum is what the function finally returns.
        Dim retval As DateTime = DateTime.MinValue
        Dim error0 As Boolean
        Dim ok As Boolean

        If Info.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("Artikelnummer")
        ' A local instance is created when none is passed, so the later AppendErrorWithSource and
        ' CopyTo calls always have a target.
        If errors Is Nothing Then errors = New ApplicationStateInfo
        error0 = False
        ok = False

        'Prüfung: Ungültiges bzw. Nullverfallsdatum --> Nothing übergeben
        If (Not DateTimeHelper.IsValidDate(verfallsdatum)) OrElse verfallsdatum = Date.MinValue Then verfallsdatum = Date.MinValue

        ' These are filled by ReadArtikelMHDConfiguration below. Before that call, an invalid
        ' production date is replaced by Now, so every DateAdd and DateDiff has a usable base.
        Dim mhdManuelleEingabe As Boolean
        Dim mhdEinheit As String = ""
        Dim mhdDauer As Decimal
        Dim mhdDauerMax As Decimal
        Dim mhdTag As Int16
        Dim mhdWochentag As Int16
        Dim mhdLocked As Boolean
        Dim mhdSonderregel As String = String.Empty
        Dim ddMHDmanuelAuslesen As Double = 0
        Dim dtMHDVorlage As DateTime = Nothing
        Dim vd As DateTime
        Dim d As Short
        Dim fab As String
        Dim letztesMhd As DateTime
        Dim msg As String


        ' Artikelbezogene Defaults
        If Not DateTimeHelper.IsValidDate(produktionsdatum) Then produktionsdatum = Now

        ' MHD-Konfiguration für den Artikel laden
        If Not ReadArtikelMHDConfiguration(man, artikel, mhdManuelleEingabe, mhdEinheit, mhdDauer, mhdDauerMax, mhdTag, mhdWochentag, mhdLocked, mhdSonderregel, dtMHDVorlage) Then
            ' Fehler, lesen der Daten
            error0 = True
        Else
            ' wenn ein Verfallsdatum gefunden wurde --> zurueckgeben
            If DateTimeHelper.IsValidDate(dtMHDVorlage) Then Return dtMHDVorlage
        End If

        ' Abbruch wenn A) alle Parameter leer sind und B) manuelle Eingabe nicht aktiv ist
        If (Info.IsNullOrEmpty(mhdDauer) And Info.IsNullOrEmpty(mhdEinheit) And Info.IsNullOrEmpty(mhdSonderregel) And Not mhdManuelleEingabe) Then
            ' Also reached when no article row exists. error0 skips the calculation and the manual
            ' dialog, but the GARRITIX hook still runs and can still supply a date.
            error0 = True

            ' Mehrwert anstatt Fehler
        ElseIf Not (Info.IsNullOrEmpty(mhdSonderregel)) Then
        End If

        ' ####################### Vorschauberechnung ############################
        ' Einfache Vorschau mit Artikeleinheit und Zeitangabe in Produktionsdatum
        ' Erzeugung des Verfallsdatums - Einheit und Sonderlösung (nur Anzahl der Einheit)
        If Not (error0) Then
            ' Maps the stored unit to a DateAdd/DateDiff interval string: n minutes, h hours, d
            ' days, m months. "w" becomes "ww" because VB's "w" interval counts weekdays (that is,
            ' days), while "ww" counts weeks.
            Select Case mhdEinheit
                Case "n"

                Case "h"

                Case "d"

                Case "w"
                    mhdEinheit = "ww"
                Case "m"

                Case Else
                    If Not mhdManuelleEingabe Then
                        msg = "ungültige Zeiteinheit '" & mhdEinheit & "'"
                        ' Error 5104 is recorded and Nothing is returned, which for DateTime is
                        ' DateTime.MinValue. The hook is not run in this case.
                        errors.AppendErrorWithSource(5104, String.Format(My.Resources.ErrCalcVerfallsdatumX0, msg),
                                                     System.Reflection.MethodBase.GetCurrentMethod().Name)
                        Return Nothing
                    Else
                        ' With manual entry, an unknown unit is cleared instead. This skips the
                        ' duration step, the cap and the maximum check after input.
                        mhdEinheit = ""
                    End If
            End Select

            ' The duration is converted to Double for DateAdd. An empty duration only stops the
            ' calculation when manual entry is off.
            ddMHDmanuelAuslesen = CType(mhdDauer, Double)
            If (Info.IsNullOrEmpty(ddMHDmanuelAuslesen)) And (Not mhdManuelleEingabe) Then error0 = True
        End If

        If Not (error0) Then
            ' Basis für Verfallsdatumberechnung

            If Not String.IsNullOrEmpty(mhdEinheit) Then
                ' Example of the cap: unit d, duration 400, maximum 365. DateDiff gives 400 > 365,
                ' so vd is recomputed as the production date plus 365 days. A maximum of 0
                ' disables the cap.
                vd = DateAdd(mhdEinheit, ddMHDmanuelAuslesen, produktionsdatum)
                If (mhdDauerMax > 0) Then
                    If DateDiff(mhdEinheit, produktionsdatum, vd) > mhdDauerMax Then
                        vd = DateAdd(mhdEinheit, CType(mhdDauerMax, Double), produktionsdatum)
                    End If
                End If
                ' .Date drops the time of day, so with h or n units only the calendar day of the
                ' result survives.
                retval = vd.Date
            End If
        End If


        ' ####################### Vorschauberechnung Ende #######################
        If Not error0 And Not ok Then
            fab = BasicFunctions.TableFertigungsauftraege(man, Nothing)

            ' This runs only when the article keeps the same best-before date across a production
            ' order and an order id is given. It looks up USER_FALetztesMHD of that order in the
            ' production order table.
            If mhdLocked And faid > 0 Then
                Dim wh As New StringBuilder
                wh.AppendFormat("Mandant = {0} AND BelID = {1}", man.Id, faid)
                letztesMhd = ConversionHelper.ToDateTime(man.MainDevice.Lookup.GetValue("USER_FALetztesMHD", fab, wh.ToString(), #12:00:00 AM#))
            End If

            ' A valid stored order date replaces the computed date, and ok skips both calendar
            ' shifts. letztesMhd keeps its default value when the lookup was skipped.
            If mhdLocked And DateTimeHelper.IsValidDate(letztesMhd) Then
                retval = letztesMhd
                ok = True
            End If

        End If


        If Not error0 And Not ok Then
            ' --------------- anpassung des Verfallsdatums (auf requested defaults) bzw. berechnung der Dateums nach sondarregel. monatsende mit wert zwischen 1-31 an Veral
            ' Tag Monat: Verschieben auf Letzten Tag in der Woche ( ist im richtigen Monat oder der kleiner Tag)

            If DateTimeHelper.IsValidDate(retval) Then
                ' The shift starts from the computed date if it is valid, otherwise from the
                ' caller's best-before date.
                vd = retval
            Else
                vd = verfallsdatum
            End If

            If mhdWochentag > 0 Then
                ' auf den naechsten Wochentag verschieben (bzw. kleinsten Tag im naechten Monat: Monatsueberlauf-Verhalten)
                Do
                    ' Moves forward one day at a time until the weekday number matches. Numbering
                    ' follows the system's first day of the week: if weeks start on Monday, value
                    ' 5 moves a Wednesday two days ahead to Friday.
                    If Weekday(vd, FirstDayOfWeek.System) = mhdWochentag Then Exit Do
                    vd = DateAdd(DateInterval.Day, 1, vd)
                Loop

                retval = vd
                ' Setting ok here means the day-of-month shift below never runs once a weekday is
                ' configured. The weekday rule takes precedence.
                ok = True
            End If
        End If


        If Not error0 And Not ok Then
            ' Tag Monat: Verschieben auf Letzes Tag im entsprechenden Monat (bzw. vorhergehenden Monat)
            ' anpassung des Verfallsdatums (auf requested defaults)

            If DateTimeHelper.IsValidDate(retval) Then
                vd = retval
            Else
                vd = verfallsdatum
            End If

            If mhdTag > 0 Then

                Do
                    ' Steps forward day by day to the configured day of the month. Example: day 31
                    ' from the 10th of February in a non-leap year stops at the 28th, because 31
                    ' >= 28 and the day reached 28. Day 15 from the 20th lands on the 15th of the
                    ' next month.
                    If vd.Day = mhdTag Then Exit Do

                    ' Prüfung ob "vd.Day" >= letzter Monatstag "d"; wenn ja weitergehen auf nächsten Monat-nr
                    d = 31
                    ' The month length is recomputed on every step, so the end-of-month stop
                    ' applies to whichever month vd has reached.
                    Select Case vd.Month
                        Case 1, 3, 5, 7, 8, 10, 12
                            d = 31
                        Case 4, 6, 9, 11
                            d = 30
                        Case 2
                            If Date.IsLeapYear(vd.Year) Then
                                d = 29
                            Else
                                d = 28
                            End If
                    End Select

                    ' hier ggf. andere Fälle einbauen !

                    If mhdTag >= d And vd.Day >= d Then Exit Do
                    vd = DateAdd(DateInterval.Day, 1, vd)

                Loop

                retval = vd
                ok = True
            End If

        End If


        If Info.IsNullOrEmpty(mhdSonderregel) Then
            ' Without a special rule, the caller's date is replaced by the computed one, even if
            ' that is DateTime.MinValue. With a rule, the caller's date goes to the hook
            ' unchanged.
            verfallsdatum = retval
        Else
            ' Verfallsdatum bereits berechnet.
        End If

        Dim datumStr As DateTime
        ' A fresh item with position 0 and an empty batch number carries the inputs to the
        ' GARRITIX list for best-before determination. The rule name goes in context.Method for
        ' the hook to act on.
        Dim item As New ChargenItem(man, artikel, 0, "")
        Dim context As New GarritixContextChargen(item)
        context.ChargenItem.Verfallsdatum = verfallsdatum
        context.VerfallsdatumBerechnet = retval
        context.Method = mhdSonderregel
        context.ChargenItem.FaBelID = faid
        context.ChargenItem.ErstelltDatum = produktionsdatum
        man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(abaEnum.abaGarritixListId.RVB_ChargenMHDErmittlung), context)
        If context.Errors.Count > 0 Then
            context.Errors.CopyTo(errors)
        End If
        ' A cancelled hook records error 5104 with resource text str1016 and returns
        ' DateTime.MinValue, so no dialog is shown.
        If context.Cancel Then
            msg = My.Resources.str1016
            errors.AppendErrorWithSource(5104, String.Format(My.Resources.ErrCalcVerfallsdatumX0, msg),
                                         System.Reflection.MethodBase.GetCurrentMethod().Name)
            Return Nothing
        End If
        ' The item's date was preset to verfallsdatum, so a hook that leaves it unchanged keeps
        ' the current value. A valid date set by the hook becomes the result.
        If DateTimeHelper.IsValidDate(context.ChargenItem.Verfallsdatum) Then
            verfallsdatum = context.ChargenItem.Verfallsdatum
            ok = True
        End If

        'Manuelle Eingabe notwendig
        If Not error0 Then
            If mhdManuelleEingabe Then
                ' Keeps the date from before the dialog so that Abort or a cancelled dialog can
                ' restore it.
                datumStr = verfallsdatum
                Do ' bei gültig
                    ' When the dialog reports success, verfallsdatum is checked against the
                    ' maximum. The check applies only when both a maximum and a unit exist;
                    ' otherwise the date is accepted as it is.
                    If ConversionHelper.ToBoolean(Bfct.InputVerfallsdatum(man, artikel, 0, "", verfallsdatum)) Then
                        ' mindestens haltbarkeitsdauer an Verfall einstellen
                        If mhdDauerMax > 0 AndAlso Not String.IsNullOrEmpty(mhdEinheit) Then
                            If DateDiff(mhdEinheit, produktionsdatum, verfallsdatum) > mhdDauerMax Then
                                vd = DateAdd(mhdEinheit, CType(mhdDauerMax, Double), produktionsdatum)
                                msg = String.Format(My.Resources.ErrMhdGroesserHaltbarkeitsdauerMaxMhdX0, vd.ToShortDateString())
                                ' The message shows the capped date. Abort restores the pre-dialog
                                ' date, Retry loops and reopens the dialog, and Ignore keeps the
                                ' entered date even though it exceeds the maximum.
                                Select Case Bfct.Message(msg, MessageBoxButtons.AbortRetryIgnore, "")
                                    Case DialogResult.Abort '
                                        verfallsdatum = datumStr
                                        Exit Do

                                    Case DialogResult.Retry '
                                        ' NOP

                                    Case DialogResult.Ignore '
                                        Exit Do
                                End Select
                            Else ' Intervall innerhalb des zugelassenen Bereiches
                                Exit Do
                            End If
                        Else
                            Exit Do
                        End If
                    Else ' wenn kein gültiges Datum eingegeben wurde (Eingabedialog beendet) -> retval nicht erlaubt bei manuelle Datumseingabe
                        ' A cancelled dialog falls back to the earlier date when one is valid.
                        ' Otherwise the result is DateTime.MinValue and message 1017 is recorded
                        ' as error 5104.
                        If DateTimeHelper.IsValidDate(datumStr) AndAlso datumStr <> DateTime.MinValue Then
                            verfallsdatum = datumStr
                        Else
                            verfallsdatum = DateTime.MinValue
                            Dim msgid As Short = CType(1017, Short) 'kein gültiges datum wurde eingegeben
                            msg = basNLSConst.LoadResString(msgid)
                            errors.AppendErrorWithSource(5104, String.Format(My.Resources.ErrCalcVerfallsdatumX0, msg),
                                                         System.Reflection.MethodBase.GetCurrentMethod().Name)
                        End If
                        error0 = True
                        Exit Do
                    End If
                Loop
                datumStr = Nothing
            End If
        End If  ' !Fehler0

        ' Gültigkeit rrüfen, setzen
        If DateTimeHelper.IsValidDate(verfallsdatum) Then
        Else
            ' Whatever path was taken, an invalid final date is normalised to DateTime.MinValue,
            ' so callers only need to test for that one value.
            verfallsdatum = DateTime.MinValue
        End If

        Return verfallsdatum
    End Function



    ''' <summary>
    ''' Derives a production date by subtracting the article's duration from a best-before date. The
    ''' template date, cap, locked order date, calendar shifts, hook and manual entry are not used,
    ''' so the result does not undo ChargeCalcMHD when a shift or the cap changed the date. Every
    ''' failure yields DateTime.MinValue rather than a recorded error.
    ''' </summary>
    Public Shared Function ChargeCalcProduktionsdatumFromMHD(ByVal man As Mandant, ByVal artikel As String,
                                    ByVal verfallsdatum As DateTime) As DateTime


        Dim retval As DateTime = DateTime.MinValue

        Try


            Dim error0 As Boolean

            Dim mhdSonderregel As String = String.Empty

            If Info.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")

            error0 = False

            ' Prüfung: Ungültiges bzw. Nullverfallsdatum --> Nothing übergeben
            If Not DateTimeHelper.IsValidDate(verfallsdatum) Then verfallsdatum = DateTime.MinValue

            Dim mhdManuelleEingabe As Boolean
            Dim mhdEinheit As String = ""
            Dim mhdDauer As Decimal
            Dim mhdDauerMax As Decimal
            Dim mhdTag As Int16
            Dim mhdWochentag As Int16
            Dim mhdLocked As Boolean
            Dim dtMHDVorlage As DateTime
            Dim ddMHDmanuelAuslesen As Double = 0
            Dim sError As String
            Dim vd As DateTime

            ' An invalid best-before date returns DateTime.MinValue before any database read.
            If Not DateTimeHelper.IsValidDate(verfallsdatum) Then Return retval


            ' MHD-Konfiguration für den Artikel laden
            If Not ReadArtikelMHDConfiguration(man, artikel, mhdManuelleEingabe, mhdEinheit, mhdDauer, mhdDauerMax, mhdTag, mhdWochentag, mhdLocked, mhdSonderregel, dtMHDVorlage) Then
                ' Fehler, lesen der Daten
                error0 = True
            End If

            ' Abbruch wenn alle Parameter leer sind
            If (Info.IsNullOrEmpty(mhdDauer) And Info.IsNullOrEmpty(mhdEinheit) And Info.IsNullOrEmpty(mhdSonderregel)) Then
                ' Unlike ChargeCalcMHD, the manual-entry flag does not prevent this abort.
                error0 = True
            End If


            If Not error0 Then
                ' Uses the same unit mapping as ChargeCalcMHD. Here an unknown unit only sets
                ' error0, which returns DateTime.MinValue.
                Select Case mhdEinheit
                    Case "n"

                    Case "h"

                    Case "d"

                    Case "w"
                        mhdEinheit = "ww"
                    Case "m"

                    Case Else
                        sError = "ungültige Zeiteinheit '" & mhdEinheit & "'"
                        error0 = True
                End Select

                ddMHDmanuelAuslesen = CType(mhdDauer, Double)
                If (Info.IsNullOrEmpty(ddMHDmanuelAuslesen)) Then error0 = True
            End If


            If Not error0 Then
                ' Example: unit ww with duration 3 gives the date three weeks before the
                ' best-before date, with the time of day removed.
                vd = DateAdd(mhdEinheit, ddMHDmanuelAuslesen * -1, verfallsdatum)
                retval = vd.Date
            End If

        Catch ex As Exception
            Throw

        End Try

        Return retval

    End Function


    ''' <summary>
    ''' Read the MHD-Setings from the DB
    ''' </summary>
    ''' <param name="man">The mandator</param>
    ''' <param name="artikel">The article</param>
    ''' <param name="mhdManuelleEingabe">Can MHD be entered manual?</param>
    ''' <param name="mhdEinheit">The MHDEinheit to be used</param>
    ''' <param name="mhdDauer">The number of mhd</param>
    ''' <param name="mhdTag">The day of the month to be used</param>
    ''' <param name="mhdWochentag">the week-day to be used</param>
    ''' <param name="mhdLocked">Is the mhd locked for mixing</param>
    ''' <param name="mhdSonderregel"> an optional special roule that schould be used as script to calculate the mhd</param>
    ''' <returns>true on success</returns>
    Private Shared Function ReadArtikelMHDConfiguration(ByVal man As Mandant, ByVal artikel As String,
                                                        ByRef mhdManuelleEingabe As Boolean,
                                                        ByRef mhdEinheit As String,
                                                        ByRef mhdDauer As Decimal,
                                                        ByRef mhdDauerMax As Decimal,
                                                        ByRef mhdTag As Int16,
                                                        ByRef mhdWochentag As Int16,
                                                        ByRef mhdLocked As Boolean,
                                                        ByRef mhdSonderregel As String,
                                                        ByRef dtMHDVorlage As DateTime) As Boolean
        ' Returns False when no article row matches. The ByRef outputs then keep whatever values
        ' the caller passed in.
        Dim retval As Boolean = False

        Try
            ' ConstSqlArticles
            Dim condArticle As New StringBuilder
            ' The article number is quoted through SqlStrings.ToSqlString, and the client id is
            ' inserted as a number.
            condArticle.AppendFormat("Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artikel))

            Dim sql As New StringBuilder
            sql.AppendFormat("SELECT {0}", "USER_MHD")
            sql.AppendFormat(", {0}", "USER_MHDMax")
            sql.AppendFormat(", {0}", "USER_MHDME")
            sql.AppendFormat(", {0}", "USER_MHDManuelleEingabe")
            sql.AppendFormat(", {0}", "USER_FAChargeOhneMHDWechsel")
            sql.AppendFormat(", {0}", "USER_MHDaufTagImMonat")
            sql.AppendFormat(", {0}", "USER_MHDaufWochentag")
            sql.AppendFormat(", {0}", "USER_MHDSonderregel")
            sql.AppendFormat(", {0}", "USER_MHDVorlage")
            ' The ReadUncommitted table hint reads without waiting on locks, so uncommitted
            ' changes to the article can be seen.
            sql.AppendFormat(" FROM ELBELORArtikel WITH(ReadUncommitted) WHERE {0}", condArticle.ToString())

            Using dr As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())
                ' Only the first matching row is used.
                If dr.Read() Then
                    ' USER_MHD and USER_MHDMax are read as Int32 and widened to Decimal, so
                    ' durations are whole numbers. USER_FAChargeOhneMHDWechsel supplies the locked
                    ' flag.
                    mhdDauer = ConversionHelper.ToDecimal(dr.GetInt32("USER_MHD"))
                    mhdDauerMax = ConversionHelper.ToDecimal(dr.GetInt32("USER_MHDMax"))
                    mhdEinheit = dr.GetString("USER_MHDME")
                    mhdManuelleEingabe = dr.GetDBBoolean("USER_MHDManuelleEingabe")
                    mhdLocked = dr.GetDBBoolean("USER_FAChargeOhneMHDWechsel")
                    mhdWochentag = dr.GetInt16("USER_MHDaufWochentag")
                    mhdTag = dr.GetInt16("USER_MHDaufTagImMonat")
                    mhdSonderregel = dr.GetString("USER_MHDSonderregel")
                    dtMHDVorlage = dr.GetDateTime("USER_MHDVorlage")

                    retval = True
                End If

            End Using
        Catch ex As Exception
            Throw
        End Try

        Return retval
    End Function


#End Region 'Calc


#Region "Charge Status Changess"

    Public Shared Sub ChargeFreigeben(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal validateLicense As Boolean, ByVal useOwnTrans As Boolean, ByVal mitPaletten As Boolean, ByVal rekursiv As Boolean, ByRef countUpdated As Integer, ByRef errors As ApplicationStateInfo)
        ' Always throws OfficeLineException pointing to the RVB methods; no parameter is read. The
        ' two methods below behave the same way.
        Throw New OfficeLineException("USE RVB.New Methods")
    End Sub


    Public Shared Sub ChargeSperrgrundAendern(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal freigabe As Boolean, ByVal sperrgrund As Integer, ByVal sperrgrundBezeichnung As String, ByVal massnahme As String, ByVal kommentar As String, ByVal sendEmail As Boolean, ByVal validateLicense As Boolean, ByVal useOwnTrans As Boolean, ByVal mitPaletten As Boolean, ByVal rekursiv As Boolean, ByRef countUpdated As Integer, ByRef errors As ApplicationStateInfo)
        Throw New OfficeLineException("USE RVB.New Methods")
    End Sub


    Public Shared Sub ChargeSonderfreigabeAendern(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal aktiv As Boolean, ByVal sonderfreigabe As Integer, ByVal sonderfreigabeBezeichnung As String, ByVal validateLicense As Boolean, ByVal useOwnTrans As Boolean, ByVal mitPaletten As Boolean, ByVal rekursiv As Boolean, ByRef countUpdated As Integer, ByVal errors As ApplicationStateInfo)
        Throw New OfficeLineException("USE RVB.New Methods")
    End Sub


    ''' <summary>
    ''' Releases a batch. It remembers the old status, clears lock reasons and then special releases
    ''' row by row, reruns the release commands when the status allows, optionally releases the
    ''' batch's pallets, and finally resets the open-item status. Each step adds its updates to
    ''' countUpdated.
    ''' </summary>
    Private Shared Sub ChargeFreigebenSub(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String, ByVal mitPaletten As Boolean, ByRef countUpdated As Integer, ByVal errors As ApplicationStateInfo)
        Dim objUser As String = man.Benutzer.Name
        Dim objDate As Date = Date.Now
        Dim r As Renlarex.OfficeLine.Data.IGenericReader = Nothing
        Dim countInner As Integer = 0
        Dim countUpdateInner As Integer = 0

        If Info.IsNullOrEmpty(artikel) Then Throw New ArgumentNullException("artikel")
        If Info.IsNullOrEmpty(charge) Then Throw New ArgumentNullException("charge")

        ' Status merken
        Dim oldstate As abaEnum.abaFREIGABE_STATUS
        ' Read before anything changes, so the comparison after clearing can tell whether the
        ' status itself moved.
        oldstate = ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)

        Try

            Dim hasSperrgruende As Boolean = False

            '--- Schleife: Gesperrte Sperrgründe löschen
            countInner = 0
            r = ChargenFreigabeDataProvider.getChargenSperrgruendeReader(man, artikel, auspraegungId, charge)
            ' hasSperrgruende is later passed to ChargeFreigebenCommand. It is set when a reader
            ' reports rows and cleared after each processed row.
            If r.HasRows Then hasSperrgruende = True
            While r.Read()

                countUpdateInner = 0
                ChargeSperrgrundAendern(man, artikel, auspraegungId, charge, True, CType(r.GetInt32("Sperrgrund"), Integer), "", "", "", False, False, False, mitPaletten, False, countUpdateInner, errors)
                countInner = countInner + countUpdateInner
                hasSperrgruende = False
            End While
            ' The reader is disposed before r is reused for the special releases, so only one
            ' reader is open at a time.
            Bfct.DisposeReader(r)
            countUpdated = countUpdated + countInner

            '--- Schleife: Gesperrte Sonderfreigaben löschen
            countInner = 0
            r = ChargenFreigabeDataProvider.getChargenSonderfreigabenReader(man, artikel, auspraegungId, charge)
            If r.HasRows Then hasSperrgruende = True
            While r.Read()
                countUpdateInner = 0
                ChargeSonderfreigabeAendern(man, artikel, auspraegungId, charge, False, CType(r.GetInt32("Sonderfreigabe"), Integer), "", False, False, mitPaletten, False, countUpdateInner, errors)
                countInner = countInner + countUpdateInner
                hasSperrgruende = False
            End While
            Bfct.DisposeReader(r)
            countUpdated = countUpdated + countInner

            ' Status merken
            Dim newstate As abaEnum.abaFREIGABE_STATUS = ChargenFreigabeDataProvider.getChargenFreigabeStatus(man, artikel, auspraegungId, charge)
            ' Release commands run unless the batch is still locked with the same status as
            ' before. Example: locked before and still locked afterwards skips them; locked before
            ' and now a different status runs them.
            If newstate <> abaEnum.abaFREIGABE_STATUS.gesperrt Or (newstate = abaEnum.abaFREIGABE_STATUS.gesperrt And newstate <> oldstate) Then

                Dim ccmds As List(Of IGenericCommand) = ChargenFreigabeDataProvider.ChargeFreigebenCommand(man, artikel, auspraegungId, charge, objDate, mitPaletten, hasSperrgruende)
                ' Each command runs ExecuteNonQuery in list order.
                ccmds.ForEach(Function(c) c.ExecuteNonQuery())
                ' Counts at least one update once the commands have run.
                If countUpdated = 0 Then countUpdated = countUpdated + 1
            End If

            If mitPaletten Then
                'Schleife: Zugehörige Paletten freigeben
                countInner = 0
                Dim rp As IGenericReader = Nothing
                ' If the pallet reader cannot be created, rp is disposed and the error is
                ' rethrown.
                Try
                    rp = ChargenFreigabeDataProvider.ChargeGetPalettenReader(man, artikel, auspraegungId, charge)
                Catch ex As Exception
                    Bfct.DisposeReader(rp)
                    Throw
                End Try

                ' Each pallet is released through PaletteFreigeben using its Versandeinheit and
                ' Belegjahr, and its count is added. After the pallets,
                ' SetStatusOffenerPostenReverse resets the open-item status.
                While rp.Read()
                    countUpdateInner = 0
                    PaletteFreigeben(man, True, False, errors, CType(rp.GetValue("Versandeinheit"), String), CType(rp.GetInt16("Belegjahr"), Short), "", False, countUpdateInner)
                    countInner = countInner + countUpdateInner
                End While
                Bfct.DisposeReader(rp)
                countUpdated = countUpdated + countInner
            End If

            'hinweistext neu setzen, 
            BasicFunctions.SetStatusOffenerPostenReverse(man, artikel, auspraegungId, charge)

        Catch ex As Exception
            ' Disposes the last reader assigned to r and rethrows. The pallet reader rp is handled
            ' only by its own catch.
            Bfct.DisposeReader(r)
            Throw

        End Try

    End Sub

#End Region 'Charge Status Changess

End Class
