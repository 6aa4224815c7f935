' Reverses the accounting postings of a document, copies MDE header data and user fields into that
' document, and builds and saves the document from MDE positions. deleteBelegFibu runs a series of
' checks before it calls DeletePelriroBeleg: the document's number against the number-range
' record, locked periods that hold its postings, and the lock on its own period. After that call
' succeeds it clears the document's accounting handles. Execute drives the build: InitBeleg, then
' MdeBelegVorbereiten, then AddPosition per MDE position, then SaveBeleg. Logging and the status
' update always run in its Finally block. Initialize decides success from the shared Errors
' collection, and Execute applies the same rule.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Partial Public Class MdeBuildAbfBelege
    Inherits MdeBuildBase


    ''' <summary>
    ''' Returns True or throws an OfficeLineException with code 25020; it never returns False. Each
    ''' check that refuses the reversal throws before DeletePelriroBeleg runs, so nothing is removed
    ''' until every check has passed.
    ''' </summary>
    Private Shared Function deleteBelegFibu(ByVal man As Mandant, ByVal abfBeleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As Boolean

        ' Comma-separated TANs of every accounting handle above zero, used in the IN (...)
        ' clauses. For example, FibuHandle 10, Wareneinsatz 0 and Warenbestand 12 give "10,12".
        Dim tanList As String = String.Empty


        ' Earliest posting period found by the period queries, in the form Jahr*1000 + Periode; 0
        ' means no row was found.
        Dim ErstePer As Integer = 0
        Dim aktPeriode As Integer = 0
        Dim neueBuchPeriode As Boolean = True

        Dim errMsg As String

        Try

            ' With none of these five handles above zero there is nothing to reverse, so the
            ' method returns True without touching the database.
            ' VKFibuHandleVAROhneLeistungFremdwaehrung is not tested here and is not added to
            ' tanList, but it is passed to DeletePelriroBeleg and reset later.
            If Not ((abfBeleg.FibuHandle > 0) Or (abfBeleg.VKFibuHandleWarenbestand > 0) Or
               (abfBeleg.VKFibuHandleWareneinsatz > 0) Or (abfBeleg.VKFibuHandleVerrechneteAnzahlung > 0) Or
               (abfBeleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung > 0)) Then
                Return True
            End If


            neueBuchPeriode = True
            ' With an empty Nummernkreis no number-range check is made and neueBuchPeriode stays
            ' True.
            If abfBeleg.Belegart.Nummernkreis <> "" Then

                Dim sb As System.Text.StringBuilder

                sb = New System.Text.StringBuilder()
                ' Reads the number recorded for this mandant, number range and document year; only
                ' the first row returned is used.
                sb.AppendFormat("SELECT BelegNummer FROM ELBELORBelegnachweise WHERE Mandant={0}", man.Id)
                sb.AppendFormat(" AND Nummernkreis={0}", CStr(Renlarex.Core.Tools.SqlStrings.ToSqlString(abfBeleg.Belegart.Nummernkreis)))
                sb.AppendFormat(" AND Jahr={0}", abfBeleg.Belegjahr)
                Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString())

                    If reader.Read() Then
                        ' neueBuchPeriode = True wenn Beleg als letzte Belegnummer verbucht wurde
                        neueBuchPeriode = abfBeleg.Belegnummer > reader.GetInt32("Belegnummer")
                    Else
                        ' kein Eintrag im Belegnachweis - daher als letzte Belegnummer verbucht
                        neueBuchPeriode = True
                    End If
                End Using



            End If

            ' Pruefen ob die Belegnummer einen neue Buchungsperiode auslößt.
            If neueBuchPeriode = False Then

                ' ErstePer is still 0 here, because the period queries only run further down.
                errMsg = My.Resources.errBelegDarfNichtMehrVeraendertWerden

                errMsg = String.Format(errMsg, ErstePer)
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, errMsg)

            End If


            ' Document period in the same Jahr*1000 + Periode form, used to look up whether the
            ' document's own period is locked.
            aktPeriode = abfBeleg.Periode


            If abfBeleg.FibuHandle > 0 Then
                tanList = abfBeleg.FibuHandle.ToString()
            End If

            If abfBeleg.VKFibuHandleWareneinsatz > 0 Then
                tanList = CStr(IIf(tanList = "", abfBeleg.VKFibuHandleWareneinsatz.ToString(), tanList & "," & abfBeleg.VKFibuHandleWareneinsatz.ToString()))
            End If

            If abfBeleg.VKFibuHandleWarenbestand > 0 Then
                tanList = CStr(IIf(tanList = "", abfBeleg.VKFibuHandleWarenbestand.ToString(), tanList & "," & abfBeleg.VKFibuHandleWarenbestand.ToString()))
            End If

            If abfBeleg.VKFibuHandleVerrechneteAnzahlung > 0 Then
                tanList = CStr(IIf(tanList = "", abfBeleg.VKFibuHandleVerrechneteAnzahlung.ToString(), tanList & "," & abfBeleg.VKFibuHandleVerrechneteAnzahlung.ToString()))
            End If

            If abfBeleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung > 0 Then
                tanList = CStr(IIf(tanList = "", abfBeleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung.ToString(), tanList & "," & abfBeleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung.ToString()))
            End If

            Dim mySql As New System.Text.StringBuilder
            ' Finds postings of this document that lie in a locked period (Gesperrt = -1). The
            ' join rebuilds the period key: with Jahr*1000 + Periode, period 5 of year Y becomes
            ' Y*1000 + 5. Ordering by period makes the first row the earliest such period.
            mySql.Append("SELECT KHKOPNebensatz.Periode AS BuchPer FROM KHKOPNebensatz WITH(ReadUncommitted) ")
            mySql.Append(" INNER JOIN ELBELORMandantenPerioden ON (KHKOPNebensatz.Periode = (ELBELORMandantenPerioden.Jahr*1000 + ELBELORMandantenPerioden.Periode) ")
            mySql.AppendFormat(" AND KHKOPNebensatz.Mandant = ELBELORMandantenPerioden.Mandant) WHERE KHKOPNebensatz.Tan IN ({0})", tanList)
            mySql.AppendFormat(" AND ELBELORMandantenPerioden.Gesperrt = -1 AND KHKOPNebensatz.Mandant= {0}  ORDER BY KHKOPNebensatz.Periode", man.Id)

            Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(mySql.ToString())

                If reader.Read() Then
                    ErstePer = CType(reader.GetInt32("BuchPer"), Integer)
                End If
            End Using


            ' Any posting in a locked period stops the reversal, and the message names the
            ' earliest of those periods.
            If ErstePer > 0 Then

                errMsg = My.Resources.ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0Verbucht
                errMsg = String.Format(errMsg, ErstePer)
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, errMsg)
            End If


            Dim fibusperr As Boolean = False
            ' The lock on the document's own period is only checked when
            ' SchnittstelleRechnungswesenRechnungsuebergabe is above zero; otherwise fibusperr
            ' stays False.
            If man.PropertyManager.PropertiesAllUsers.SchnittstelleRechnungswesenRechnungsuebergabe > 0 Then

                mySql = New System.Text.StringBuilder()

                mySql.Append("SELECT ELBELORMandantenPerioden.Gesperrt FROM ELBELORMandantenPerioden WITH(ReadUncommitted) WHERE ")
                mySql.AppendFormat("{0} =(ELBELORMandantenPerioden.Jahr*1000 + ELBELORMandantenPerioden.Periode) AND ELBELORMandantenPerioden.Mandant= {1}", aktPeriode, man.Id)

                Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(mySql.ToString())

                    If reader.Read() Then
                        fibusperr = reader.GetDBBoolean("Gesperrt")
                    End If
                End Using
            End If

            ' When the document's own period is locked, the reversal is always refused. The query
            ' below only supplies the earliest unlocked period holding postings for the message,
            ' and that value stays 0 if there is none.
            If fibusperr = True Then


                mySql = New System.Text.StringBuilder()

                mySql.Append("SELECT KHKOPNebensatz.Periode AS BuchPer FROM KHKOPNebensatz WITH(ReadUncommitted) ")
                mySql.Append(" INNER JOIN ELBELORMandantenPerioden ON (KHKOPNebensatz.Periode = (ELBELORMandantenPerioden.Jahr*1000 + ELBELORMandantenPerioden.Periode) ")
                mySql.AppendFormat(" AND KHKOPNebensatz.Mandant = ELBELORMandantenPerioden.Mandant) WHERE KHKOPNebensatz.Tan IN ({0})", tanList)
                mySql.AppendFormat(" AND ELBELORMandantenPerioden.Gesperrt = 0 AND KHKOPNebensatz.Mandant= {0}  ORDER BY KHKOPNebensatz.Periode", man.Id)

                Using reader As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(mySql.ToString())

                    If reader.Read() Then
                        ErstePer = CType(reader.GetInt32("BuchPer"), Integer)
                    End If
                End Using
                errMsg = My.Resources.ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0VerbuchtBelegPeriodeX1Gesperrt
                errMsg = String.Format(errMsg, ErstePer, aktPeriode)

                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, errMsg)

            End If

            ' Becomes True only when the KtoTyp lookup below returns 1; a missing row yields the
            ' default 0 and so False.
            Dim armk As Boolean = False
            '     Im Fall einer Einmal-Debitoren-Adresse darf die Adresse
            ' nicht gelöscht (heruntergesetzt) werden, wenn:
            ' - 1. Kontokorrent-Status = Einmalkunde
            '... oder...
            ' - 2. Adresse in Kontokorrent-Eintrag ist nicht A0-Konto

            Dim abaSql As System.Text.StringBuilder

            ' The lookup only runs when the document is not flagged as an A0 one-time customer and
            ' its invoice recipient differs from the A0 account.
            If abfBeleg.VKIstA0Einmalkunde = False And abfBeleg.A0Konto <> abfBeleg.VKRechnungsempfaenger Then

                abaSql = New System.Text.StringBuilder()
                abaSql.AppendFormat("Mandant = {0} AND KtoArt = 'D' AND Kto = {1}", man.Id, CStr(Renlarex.Core.Tools.SqlStrings.ToSqlString(abfBeleg.VKRechnungsempfaenger)))
                ' Reads KtoTyp of the invoice recipient's debtor account (KtoArt 'D') for this
                ' mandant.
                armk = (1 = man.MainDevice.GenericConnection.Lookup.GetInt16("KtoTyp", "ELBELORKontokorrent", abaSql.ToString(), 0))
            End If


            ' Stays 0 unless armk is True and KHKOPHauptsatz has an address for the main TAN. A
            ' value of 0 skips the address update after the reversal.
            Dim einmalAdresse As Integer = 0

            If armk = True Then
                abaSql = New System.Text.StringBuilder()
                abaSql.AppendFormat("Mandant = {0} AND TAN = {1}", man.Id, abfBeleg.FibuHandle)
                ' The one-time customer address must be read from KHKOPHauptsatz before
                ' DeletePelriroBeleg, because that call removes the postings it is looked up by.
                einmalAdresse = man.MainDevice.GenericConnection.Lookup.GetInt32("Adresse", "KHKOPHauptsatz", abaSql.ToString(), 0)

            End If

            ' Clearing first means any messages counted afterwards come from DeletePelriroBeleg
            ' alone.
            man.ApplicationStateInfo.Clear()

            ' The reversal counts as successful only when DeletePelriroBeleg returns True and has
            ' also left no entries in ApplicationStateInfo. Every other outcome throws with the
            ' collected message summary.
            If Renlarex.OfficeLine.Wawi.BelegBasic.BelegFunctions.DeletePelriroBeleg(man, abfBeleg.Erfassungsart, abfBeleg.Handle, abfBeleg.FibuHandle,
                                         abfBeleg.VKFibuHandleWareneinsatz, abfBeleg.VKFibuHandleWarenbestand, abfBeleg.VKFibuHandleVerrechneteAnzahlung,
                                         abfBeleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung, abfBeleg.VKFibuHandleVAROhneLeistungFremdwaehrung, False) Then

                If man.ApplicationStateInfo.Count > 0 Then
                    errMsg = man.ApplicationStateInfo.GetDescriptionSummary()
                    Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, errMsg)

                Else

                    ' Bei Einmalkunden wird auch die Kontokorrent-Zuordnung des
                    ' Beleges anderweitig gespeichert, da die Adresse nicht heruntergesetzt werden kann

                    If einmalAdresse > 0 Then

                        abaSql = New System.Text.StringBuilder()
                        abaSql.AppendFormat("Mandant = {0} AND BelID = {1}", man.Id, abfBeleg.Handle)

                        mySql = New System.Text.StringBuilder()
                        ' Saves the address on KHKVKBelege so that the link survives after the
                        ' postings that held it have been removed.
                        mySql.AppendFormat("UPDATE KHKVKBelege SET A0EinmalkundeAdrNr = {0}", einmalAdresse)
                        mySql.Append(" WHERE ")
                        mySql.Append(abaSql.ToString())

                        man.MainDevice.GenericConnection.ExecuteNonQuery(mySql.ToString())

                        abfBeleg.VKEinmalDebitorAdressNummer = einmalAdresse
                    End If

                    ' Only the in-memory document is cleared here, so that it no longer points at
                    ' the removed postings. This includes the foreign-currency handle that was not
                    ' part of tanList.
                    abfBeleg.FibuHandle = 0
                    abfBeleg.VKFibuHandleWarenbestand = 0
                    abfBeleg.VKFibuHandleWareneinsatz = 0
                    abfBeleg.VKFibuHandleVerrechneteAnzahlung = 0
                    abfBeleg.VKFibuHandleVerrechneteAnzahlungOhneLeistung = 0
                    abfBeleg.VKFibuHandleVAROhneLeistungFremdwaehrung = 0
                End If
            Else
                errMsg = man.ApplicationStateInfo.GetDescriptionSummary()
                Throw New Renlarex.OfficeLine.Shared.OfficeLineException(25020, errMsg)
            End If

            Return True

        Catch ex As Exception
            ' Throw without an argument rethrows the exception unchanged, with its stack trace.
            Throw
        End Try

    End Function


    ''' <summary>
    ''' Copies MDE header values into the document: first the reference number for Erfassungsart
    ''' 4100, then every user field whose name matches.
    ''' </summary>
    Private Sub UpdateUserFields()
        Try
            ' Item throws when USER_Referenznummer is not defined; the Catch swallows that, so the
            ' field-copy loop below still runs.
            If CInt(Me.Beleg.Erfassungsart) = 4100 Then
                Me.Beleg.EKLieferschein = Renlarex.Core.Tools.ConversionHelper.ToString(Me.MdeBeleg.UserProperties.Item("USER_Referenznummer").Value)
            End If
        Catch ex As Exception
            'Kein UserProperty definiert
        End Try
        ' Names are matched case-insensitively through ToLower. Exit For stops at the first
        ' matching document field, so each MDE field is written at most once.
        For Each Feld As UserDefinedField In Me.MdeBeleg.UserProperties
            For Each BelegF As UserDefinedField In Me.Beleg.UserProperties
                If BelegF.Name.ToLower() <> Feld.Name.ToLower() Then
                    Continue For
                End If
                Try
                    ' Blank MDE values never overwrite a document value. A Nothing value makes
                    ' ToString throw, and that field is then skipped by the empty Catch.
                    If Not String.IsNullOrWhiteSpace(Feld.Value.ToString()) Then
                        BelegF.Value = Feld.Value
                    End If
                Catch ex As Exception

                End Try
                Exit For
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sets the document date from the MDE date and, when the settings allow it, also moves the
    ''' delivery date to that date. It does nothing when _abfBeleg is Nothing or the MDE date is not
    ''' valid.
    ''' </summary>
    Private Sub UpdateBelegdatum()
        Try
            If _abfBeleg Is Nothing Then Exit Sub
            If Not Renlarex.Core.Tools.DateTimeHelper.IsValidDate(Me.MdeBeleg.Belegdatum) Then Exit Sub

            ' Only the date part is used, so a time of day from the MDE never reaches the
            ' document.
            Dim belegdatum As Date = Me.MdeBeleg.Belegdatum.Date


            ' Abhänging vom Belegtyp in Abhängigkeit von den Systemberechtigungen Belegdatum und Liefertermin synchronisieren? 
            Dim autoBelegdatumLiefertermin As Int16 = Renlarex.Core.Tools.ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200427))  '  1= Ja, 0=Nein

            Dim autoBelegdatumLieftermin_VK As Int16 = Renlarex.Core.Tools.ConversionHelper.ToInt16(Man.PropertyManager.GetValue(250200428))  '  1= Ja, 0=Nein

            Dim autoSyncLieftermin As Boolean


            ' Erfassungsart 4100 syncs when setting 250200427 is 1 and the type is marked as
            ' delivered, returned or stock posting. Erfassungsart 4000 uses setting 250200428, and
            ' returns do not count. Every other Erfassungsart never syncs.
            If CInt(Beleg.Erfassungsart) = 4100 Then

                If autoBelegdatumLiefertermin = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.GleichgewichtsStatistikRetour Or Beleg.Belegart.Lagerbuchung) Then

                    autoSyncLieftermin = True
                Else
                    autoSyncLieftermin = False
                End If
            ElseIf CInt(Beleg.Erfassungsart) = 4000 Then

                If autoBelegdatumLieftermin_VK = 1 And (Beleg.Belegart.GleichgewichtsStatistikGeliefert Or Beleg.Belegart.Lagerbuchung) Then

                    autoSyncLieftermin = True
                Else
                    autoSyncLieftermin = False
                End If

            Else
                autoSyncLieftermin = False
            End If


            ' The document date is updated whether or not the delivery date is synced.
            If Beleg.Belegdatum.Date <> belegdatum Then
                Beleg.Belegdatum = belegdatum
            End If
            If Not autoSyncLieftermin Then Exit Sub

            If Beleg.Liefertermin.Date <> belegdatum.Date Then
                Beleg.Liefertermin = belegdatum
                ' The delivery week is recomputed from the new delivery date as a DIN 1355
                ' calendar week, so the two values stay consistent.
                Beleg.Lieferwoche = Renlarex.Core.Tools.CalendarWeekDIN1355.FromDate(Beleg.Liefertermin).ToInt32()

                ' Position delivery dates are only refreshed when the document has positions.
                If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(Beleg.Liefertermin) And Beleg.Positionen.Count > 0 Then
                    RefreshLiefertermin(Man, Beleg)
                End If
            End If

        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Builds the document, adds every MDE position, saves it, and then records the result. The
    ''' Finally block runs on every path, including early Exit Sub and exceptions.
    ''' </summary>
    Public Overrides Sub Execute()
        Dim aktualisierenOK As Boolean
        Try
            Dim ausgabeAufBeleg As MdePositionen = Me.MdeBeleg.MdePositionen

            ' The progress meter gets one step per position plus five: initialisation, the final
            ' update and three spare steps.
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", ausgabeAufBeleg.Count + 5))

            Dim neuanlageBeleg As Object = Nothing
            Dim createdBeleg As Boolean

            createdBeleg = InitBeleg(neuanlageBeleg)

            ' When InitBeleg fails, the method exits with aktualisierenOK still False, and Finally
            ' records the failure.
            If Not createdBeleg Then
                Exit Sub
            End If
            MdeBelegVorbereiten()

            OnMeterUpdate(New TaskMeterUpdateEventArgs)
            Dim interrupt As Boolean = False

            For i As Integer = 0 To ausgabeAufBeleg.Count - 1
                ' A failed AddPosition or a cancel is only acted on at the start of the next pass.
                ' Exit Sub then skips SaveBeleg, and after the last position the If Not interrupt
                ' check does the same.
                If interrupt Then
                    Exit Sub

                End If

                Dim position As MdeBelegPosition = ausgabeAufBeleg.Item(i)

                If Not AddPosition(position, Nothing, Nothing, True) Then
                    interrupt = True
                End If

                Dim e2 As Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs = New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs
                OnMeterUpdate(e2)
                ' A cancel from the meter listener adds an error, so the run is logged as aborted.
                If e2.Cancel Then
                    Errors.AppendError(25020, "Verarbeitung abgebrochen")
                    interrupt = True

                End If
            Next

            If Not interrupt Then
                aktualisierenOK = SaveBeleg(AutoVerarbeiten, True)
            End If

            If Errors.Count > 0 Then
                ' Errors collected here are copied onto the MDE document so that they stay with
                ' it.
                Errors.CopyTo(MdeBeleg.Errors)
            End If


            OnMeterUpdate(New Renlarex.OfficeLine.Engine.TaskMeterUpdateEventArgs)

            ' The run counts as successful only when SaveBeleg succeeded and, as in Initialize,
            ' auto-processing has no entries at all, or otherwise there are no errors.
            aktualisierenOK = aktualisierenOK And If(AutoVerarbeiten, Errors.Count = 0, Errors.NumberOfErrors = 0)
        Catch ex As Exception

            ' The exception message goes to MdeBeleg.Errors, not to Errors. The log summary
            ' written in Finally therefore does not contain it.
            aktualisierenOK = False
            MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            ' Protokollieren
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, 0, 0, 0, MdeBeleg.Belegdatum, MdeBeleg.BelIdELBELOR, MdeBeleg.BelegnummerELBELOR, Errors.GetDescriptionSummary)

            ' The log is saved before the status is updated, so a result is written even when the
            ' status save fails.
            MdeProtokoll.Save()
            UpdateBelegStatus(aktualisierenOK, 0, "")

            SaveBelegStatus()

            OnMeterRemove(New System.EventArgs)
        End Try


    End Sub


End Class

Partial Public MustInherit Class MdeBuildBase
    Inherits MdeBuildBaseCore

    ''' <summary>
    ''' Module name constant of the class.
    ''' </summary>
    Private Const _modulname As String = "MdeBuildBase"


    ''' <summary>
    ''' Set by Initialize through its backing field. It is True when the MDE document type does not
    ''' use position references.
    ''' </summary>
    Public Property IgnoreReferenzBelPosId() As Boolean

    Public Property ReferenzBelId() As Integer

    ''' <summary>
    ''' Returns 0 when no pallet manager exists.
    ''' </summary>
    Public ReadOnly Property PalettenDruckJobId() As Integer
        Get
            If PalettenManager Is Nothing Then Return 0
            Return PalettenManager.PalettenDruckJobId
        End Get
    End Property


    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.[Engine].Mandant,
                                         ByVal belegjahr As Short,
                                         ByVal mdeBeleg As MdeBeleg,
                                         ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo,
                                         ByVal autoVerarbeiten As Boolean) As Boolean
        ' The base initialisation must run first, because the checks below use the Errors it sets
        ' up.
        MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        _ignoreReferenzBelPosId = Not MdeBelegarten.MdeBelegartMitPositionsReferenzen(man, mdeBeleg.MdeBelegKennzeichen)

        ' With auto-processing, any entry in Errors makes initialisation fail. Otherwise only
        ' NumberOfErrors must be zero, so entries it does not count are allowed.
        If autoVerarbeiten Then
            Return Me.Errors.Count = 0
        Else
            Return Me.Errors.NumberOfErrors = 0
        End If

    End Function

End Class
