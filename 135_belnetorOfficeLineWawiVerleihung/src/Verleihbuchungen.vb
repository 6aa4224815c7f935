' Books rental movements (issue to a recipient, return from a recipient) into the recipient stock
' tables and reverses them again. A caller creates a job header in abaVerleihbuchungenJobs with
' AbfVerleihbuchungJobInit, then adds movements with AbfVerleihbuchungJobAddItem. That method
' validates the movement, locks the recipient and the job by semaphore, changes stock through
' VerleihAusgabe or VerleihRuecknahme and VerleihbestandChange, and stores the row in
' abaVerleihbuchungen with Status 0 (booked), 1 (pending) or 2 (error) through VerleihbuchungAdd.
' Rows with Status>0 can be posted again later by AbfVerleihbuchungenJobProcess and
' AbfVerleihbuchungenVerleihProcess. Deleting runs through VerleihbuchungRollback, which applies
' the opposite stock change and removes the row; jobs linked through JobKomplement are reversed
' with their job. All SQL is filtered by Mandant, and one Verleihbuchung object carries input,
' flags, collections and messages between the helpers.
Option Explicit On

Imports System
Imports belnetor.OfficeLine.Wawi.Verleihung.Bfct
Imports Renlarex.MultiUser.OfficeLine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.Core
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
''' <summary>
''' Holds no per-instance data apart from two constants; every method works on the connection of the
''' Mandant passed in, and on the Verleihbuchung object that the helpers fill and read in turn.
''' </summary>
Public Class Verleihbuchungen


    Const _modul As String = "Verleihbuchungen"
    ''' <summary>
    ''' Because this is False, the check in AbfVerleihbuchungJobAddItem never stops a booking for an
    ''' article without the rental flag; set to True, such articles get message 1006 and the call
    ''' returns True without saving a row.
    ''' </summary>
    Const _buchung_NUR_FUER_ARTIKEL_MIT_VERLEIHKENNZEICHEN As Boolean = False

#Region "Öffentliche Methoden"

    'Ein "Verleih-Vorgang" kann durch ein Lieferschein- oder Rechnungs-Beleg entstehen: die Rechnungspositionen sind die Basis.
    'Es entstehen "Bewegungsdaten", die aber erst beim Drucken des Beleges in die Bestände (Bewegungs- und Bestandstabellen) geschrieben werden
    'Diese "Jobs" und "Bewegungen" werden in den Tabellen "abaVerleihbuchungen" und "abaVerleihbuchungenJobs" zwischengespeichert und
    'vor dem Drucken in die Bestände (Bewegungsjournal und Verleihbestand) übertragen
    'Einschränkung: nur die aktuellen Bewegungen werden in den Beständen berücksichtigt. Eine Historie kann auf dieser Basis nicht nachgeführt werden
    '
    '
    'Wird aus der aktuellen Rechnung / Lieferschein ein Auslehn-Job generiert, werden dessen Werte in den abaVerleihbuchungenJobs & abaVerleihbuchungen eingetragen
    'Gleichzeitig wird der Paramater "Verleihpositionen" = True in der Rechnung / Lieferschein gesetzt.

    ''' <summary>
    ''' Vergibt eine neue freie Job-Nr und initialisiert das Job-Objekt
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="bewegungsart"></param>
    ''' <param name="dtBewegungsdatum"></param>
    ''' <param name="referenz"></param>
    ''' <param name="memo"></param>
    ''' <param name="jobKomplement"></param>
    ''' <param name="errors"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AbfVerleihbuchungJobInit(ByVal man As Mandant, ByVal bewegungsart As Short, ByVal dtBewegungsdatum As Date, _
                         ByVal referenz As String, ByVal memo As String, _
                         ByVal jobKomplement As Integer, _
                         ByVal app As Integer, ByVal addIn As Object, ByVal errors As ApplicationStateInfo, _
                         Optional ByVal silent As Boolean = False) As Integer
        ' Declared outside the Try so the Finally block can dispose the recordset even when
        ' opening or updating it throws.
        Dim rs As IGenericRecordset = Nothing

        Try
            ' A failed license check leaves the function by Exit Function, so it returns 0;
            ' callers must treat 0 as "no job created".
            If Not LicenseProvider.bLicValid(man, app, addIn, True, errors) Then Exit Function

            Dim job As Verleihbewegungsart
            ' The movement type is resolved from its number; an unknown number also ends in a
            ' return value of 0 with nothing written.
            job = abaVerleihbewegungsarten.VerleihbewegungsArt(man, bewegungsart)

            If job Is Nothing Then Exit Function

            ' The type's standard text is used only when the caller passed no memo; ReplaceString
            ' fills it with the reference before it is stored.
            If String.IsNullOrEmpty(memo) And Not String.IsNullOrEmpty(job.Standardtext) Then
                memo = StringHelper.ReplaceString(job.Standardtext, referenz, "")
            End If
            If Not IsDate(dtBewegungsdatum) Then dtBewegungsdatum = Today

            'Cursor öffnen
            rs = man.MainDevice.GenericConnection.OpenRecordset("SELECT * FROM abaVerleihbuchungenJobs with (readuncommitted) WHERE 1=2", False)
            rs.AddNew()

            Dim jobNo As Integer

            ' GetTan hands out the next free number for this table and Mandant before the row
            ' exists, so the number is reserved even if the insert later fails.
            jobNo = man.MainDevice.GetTan("abaVerleihbuchungenJobs", man.Id)
            rs("Job") = jobNo                    'nächste freie Job-Nummer
            rs("Erfassungsdatum") = Today
            rs("Bewegungsdatum") = ConversionHelper.ToDateTime(dtBewegungsdatum)
            rs("BewegungsartKennung") = bewegungsart
            ' Empty memo and reference strings are stored as NULL rather than as empty text.
            rs("Memo") = ConversionHelper.EmptyStringToNull(memo)
            rs("Benutzer") = man.Benutzer.Name
            rs("Mandant") = man.Id
            rs("Referenz") = ConversionHelper.EmptyStringToNull(referenz)
            rs("JobKomplement") = jobKomplement
            ' A header is internal whenever it points at a complementary job: jobKomplement 0
            ' gives False, 57 gives True. VerleihbuchungRollback searches for counterpart
            ' movements only for non-internal jobs with Wirkung 3 or 4.
            rs("IstIntern") = (jobKomplement <> 0)

            rs.Update()
            rs.Close()

            DisposeRecordset(rs)

            ' The movement log is written only after Update has stored the header, so it always
            ' refers to an existing job number.
            abaBasicFunctions.AbfVerleihBewegungsProtokoll(man, jobNo, dtBewegungsdatum)

            Return jobNo
        Catch ex As Exception
            Throw ex
        Finally
            DisposeRecordset(rs)
        End Try
    End Function

    ''' <summary>
    ''' Fügt einem bestehenden Job eine neue Bewegungen hinzu
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="verleihbuchung"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AbfVerleihbuchungJobAddItem(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung) As Boolean
        ' error1 collects every failed validation; it only matters when CancelOnError is set, in
        ' which case the method leaves before locking or writing anything.
        Dim error1 As Boolean
        ' True only while this method's own transaction is open; the Finally block rolls back
        ' whenever it is still True, which covers every early Return and every exception after
        ' BeginTransaction.
        Dim transaction As Boolean
        Dim hasArtikel As Boolean
        ' Both semaphores are declared before the Try so that every exit path can release them in
        ' the Finally block.
        Dim semENode As Semaphore = Nothing
        Dim semJob As Semaphore = Nothing

        ' The output fields are reset first because callers such as AbfVerleihbuchungenJobProcess
        ' reuse one object for many rows; IDNeu stays 0 unless the movement ends up booked or was
        ' already booked.
        verleihbuchung.Meldungen = ""
        verleihbuchung.IDNeu = 0

        Try
            'Wenn es eine reine Protokoll-Buchung ist, ist nichts weiter zu tun
            If verleihbuchung.MengeBasis = 0 Then
                Return True
            End If

            ' Artikeldaten holen
            If Not ArtikelExists(man, verleihbuchung, hasArtikel) Then
                ' ArtikelExists has already written message 1003; clearing Online means the
                ' movement is still stored further down, as pending or error, instead of changing
                ' stock.
                error1 = True
                verleihbuchung.Online = False
            Else
                ' hasArtikel is True only for articles allowed for rental, and rental stock is
                ' kept per recipient, so such an article cannot be booked without a recipient.
                If hasArtikel And verleihbuchung.Empfaenger = "" Then
                    ' "Sie müssen für den Artikel einen Empfänger angeben."
                    VerleihbuchungMeldung(man, verleihbuchung, LoadResString(1004))
                    error1 = True
                    verleihbuchung.Online = False
                End If
            End If

            ' hasArtikel is False for articles not allowed for rental; whether that blocks the
            ' booking depends only on the constant declared at class level.
            If Not hasArtikel And _buchung_NUR_FUER_ARTIKEL_MIT_VERLEIHKENNZEICHEN Then
                ' "Die von Ihnen gewählte Artikelnummer ist kein Leihartikel"
                VerleihbuchungMeldung(man, verleihbuchung,
                                      StringHelper.ReplaceString(LoadResString(1006), verleihbuchung.Artikelnummer))
                Return True
            End If


            'Prüfen, ob die Bewegung schon in Datenbank vorhanden ist
            If verleihbuchung.ID <> 0 Then
                ' A movement that already has an ID is checked against the table; the lookup
                ' default 1 makes a missing row count as not booked. Status 0 means it was posted
                ' before, so the method returns True and reports the existing ID in IDNeu instead
                ' of posting it twice.
                error1 = ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("Status", _
                                                                                 "abaVerleihbuchungen", _
                                                                                 "ID=" & verleihbuchung.ID & " AND Mandant=" & CType(man.Id, Integer),
                                                                                 1)) = 0
                If error1 Then
                    verleihbuchung.IDNeu = verleihbuchung.ID
                    Return True
                End If
            End If


            'Serialnummern müssen separat auf Plausibilität geprüft werden
            If verleihbuchung.MitSerienNummer Then
                ' Serial-number articles need one serial per base unit: MengeBasis 3 with two
                ' serials fails with message 1020 and the movement goes offline.
                Dim anzSerienNummernEintraege As Integer

                anzSerienNummernEintraege = 0
                If verleihbuchung.SerienNummern IsNot Nothing Then
                    anzSerienNummernEintraege = verleihbuchung.SerienNummern.Count
                End If

                If anzSerienNummernEintraege <> verleihbuchung.MengeBasis Then
                    VerleihbuchungMeldung(man, verleihbuchung, StringHelper.ReplaceString(LoadResString(1020), verleihbuchung.Artikelnummer))
                    error1 = True
                    verleihbuchung.Online = False
                End If
            End If

            'Chargen mit Zuordnung von Menge, Vergleich der Gesamtmenge mit der Menge in der Rechnung
            If verleihbuchung.MitChargen Then

                ' Batch quantities must add up exactly to the base quantity: MengeBasis 5 with
                ' batches of 2 and 2 gives 4, which differs from 5, so message 1024 is shown and
                ' Online is cleared.
                Dim totalMenge As Decimal

                totalMenge = 0
                If verleihbuchung.Chargen IsNot Nothing Then

                    For Each item As ChargenEintrag In verleihbuchung.Chargen
                        totalMenge += item.Menge
                    Next
                End If

                If totalMenge <> verleihbuchung.MengeBasis Then
                    VerleihbuchungMeldung(man, verleihbuchung, StringHelper.ReplaceString(LoadResString(1024), verleihbuchung.Artikelnummer))
                    error1 = True
                    verleihbuchung.Online = False
                End If

            End If

            'Partie mit Zuordnung von Menge, Vergleich der Gesamtmenge mit der Menge in der Rechnung
            If verleihbuchung.MitPartie Then
                Dim totalMenge As Decimal

                totalMenge = 0

                ' Partie entries reuse the ChargenEintrag type, with the Partie name held in
                ' Charge; their quantities must sum to MengeBasis the same way as batches, e.g. 1
                ' + 2 = 3 for MengeBasis 3.
                For Each item As ChargenEintrag In verleihbuchung.PartieCollection
                    totalMenge += item.Menge
                Next

                If totalMenge <> verleihbuchung.MengeBasis Then
                    VerleihbuchungMeldung(man, verleihbuchung, String.Format(My.Resources.err_FalscheAnzahlPartie, verleihbuchung.Artikelnummer))
                    error1 = True
                    verleihbuchung.Online = False
                End If

            End If

            'Wenn der Anwender eine Online-Buchung wünscht und die Buchung abgebrochen werden soll, wenn eine
            'Verleihsperre erkannt wird, kann hier abgebrochen werden (_CancelOnError = True)
            If error1 And verleihbuchung.CancelOnError Then Exit Function

            ' Locks are taken only for a movement that will change stock: first the recipient,
            ' then the job. When the job lock fails, the recipient lock is released before
            ' returning False, and nothing has been written at that point.
            If verleihbuchung.Online Then
                'Empfänger sperren
                semENode = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1031), verleihbuchung.Empfaenger, SemaphoreLockMode.SingleUserAccess)

                If semENode.Failed Then
                    Return False
                End If

                'Job sperren
                semJob = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1032), verleihbuchung.Job, SemaphoreLockMode.SingleUserAccess)

                If semJob.Failed Then
                    semENode.Dispose()
                    Return False
                End If
            End If

            ' With UseOwnTransaction False the writes run in whatever transaction the caller
            ' holds, and commit or rollback are left to the caller.
            If verleihbuchung.UseOwnTransaction Then
                'Beginn Transaktion
                man.MainDevice.GenericConnection.BeginTransaction()
                transaction = True
            End If

            If verleihbuchung.Online Then
                ' Bewegungset derives Wirkung and Optionen from the job's Kennung; it must run
                ' before the Select below, which branches on Wirkung.
                Bewegungset(man, verleihbuchung)

                ' Only Wirkung 1 (issue) and 2 (return) can be posted here; any other value,
                ' including 0 for an unknown Kennung, returns False and the Finally block rolls
                ' back the own transaction.
                Select Case verleihbuchung.Wirkung
                    Case 1  'Ausgabe
                        'Bewegungsdaten übernehmen
                        VerleihAusgabe(man, verleihbuchung)
                    Case 2  'Rücknahme
                        'Bewegungsdaten übernehmen
                        VerleihRuecknahme(man, verleihbuchung)
                    Case Else
                        Return False
                End Select

                ' VerleihAusgabe and VerleihRuecknahme clear Online when a check fails; with
                ' CancelOnError the call ends here and rolls back, otherwise it goes on and stores
                ' the movement as not booked.
                If Not verleihbuchung.Online And verleihbuchung.CancelOnError Then Return False
            End If

            ' The movement row is written in every case that gets this far; VerleihbuchungAdd
            ' turns Online and Meldungen into Status 0, 1 or 2.
            VerleihbuchungAdd(man, verleihbuchung, verleihbuchung.Online, verleihbuchung.Wirkung)

            If verleihbuchung.Online Then
                ' IDNeu is filled only for a booked movement, so callers can tell posted rows from
                ' rows that were only saved.
                verleihbuchung.IDNeu = verleihbuchung.ID
            End If

            ' After a commit the flag is cleared so that the Finally block does not roll back work
            ' that is already committed.
            If transaction Then
                'Committ changes 
                man.MainDevice.GenericConnection.CommitTransaction()

                transaction = False
            End If

            If semENode IsNot Nothing Then semENode.Dispose()
            If semJob IsNot Nothing Then semJob.Dispose()

            Return True
        Catch ex As Exception
            Throw ex
        Finally
            If transaction Then
                'Rollback changes
                man.MainDevice.GenericConnection.RollbackTransaction()

                transaction = False
            End If

            If semENode IsNot Nothing Then semENode.Dispose()
            If semJob IsNot Nothing Then semJob.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Verbucht alle Bewegungen eines Jobs
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="job"></param>
    ''' <param name="msg"></param>
    ''' <remarks></remarks>
    Public Sub AbfVerleihbuchungenJobProcess(ByVal man As Mandant, ByVal job As Integer, ByVal msg As Message)
        ' One Verleihbuchung object is reused for every row of the job, so each row's collections
        ' are reset before they are filled again.
        Dim sql As String
        Dim sb As String
        Dim ok As Integer
        Dim [error] As Integer
        Dim verleihbuchung As New Verleihbuchung

        ' The job header provides the movement date, the movement type and the reference for all
        ' rows; if no header exists, these fields keep their defaults.
        sql = String.Format("SELECT * FROM abaVerleihbuchungenJobs with (readuncommitted) WHERE Job={0} AND Mandant={1}", job, man.Id)

        'Restliche Infos einlesen
        Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
            If rs.Read Then
                verleihbuchung.Job = job
                verleihbuchung.dtBewegungsdatum = ConversionHelper.ToDateTime(rs("Bewegungsdatum"))
                verleihbuchung.Kennung = ConversionHelper.ToInt16(rs("BewegungsartKennung"))
                ' CancelOnError False makes rows that fail again be stored with status pending or
                ' error instead of stopping the whole job.
                verleihbuchung.CancelOnError = False
                verleihbuchung.Referenz = ConversionHelper.ToString(rs("Referenz"))
            End If
        End Using

        ' Status>0 selects rows never posted to stock: 1 pending and 2 error; booked rows (Status
        ' 0) are left alone.
        sql = String.Format("SELECT * FROM abaVerleihbuchungen with (readuncommitted) WHERE Job={0} AND Mandant={1} AND Status>0", job, man.Id)

        Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
            ' The movement log is written only when at least one row will be posted again.
            If rs.HasRows Then abaBasicFunctions.AbfVerleihBewegungsProtokoll(man, job, verleihbuchung.dtBewegungsdatum)

            While rs.Read

                ' A non-zero ID makes AbfVerleihbuchungJobAddItem check the stored status; these
                ' rows have Status>0, so it goes on, and VerleihbuchungAdd later updates the same
                ' row instead of inserting a new one.
                verleihbuchung.ID = ConversionHelper.ToInt32(rs("ID"))
                ' Every row is forced online so that a new posting attempt is made regardless of
                ' how it was saved before.
                verleihbuchung.Online = True                                                                     'Zwingend
                verleihbuchung.Artikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
                verleihbuchung.Empfaenger = ConversionHelper.ToString(rs("Empfaenger"))
                verleihbuchung.MengeBasis = ConversionHelper.ToDecimal(rs("MengeBasis"))
                verleihbuchung.MitSerienNummer = ConversionHelper.ToBoolean(rs("Seriennummern"))

                '------ Serialnummern
                verleihbuchung.SerienNummern = Nothing
                If verleihbuchung.MitSerienNummer Then
                    ' A fresh collection is built for serial rows; for articles without serials
                    ' the property stays Nothing, which the checks in AddItem treat as zero
                    ' entries.
                    verleihbuchung.SerienNummern = New SeriennummernEintragCollection

                    sb = String.Format("SELECT Seriennummer FROM abaVerleihbuchungenSerienNr with (readuncommitted) WHERE Mandant={0} AND ID={1}", man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb)
                        While rs2.Read
                            Dim nr As New SeriennummernEintrag
                            nr.Seriennummer = ConversionHelper.ToString(rs2("Seriennummer"))
                            verleihbuchung.SerienNummern.Add(nr)
                        End While
                    End Using
                End If

                '------ Chargen
                verleihbuchung.MitChargen = ConversionHelper.ToBoolean(rs("Chargen"))

                ' The batch list is cleared rather than replaced, so entries from the previous row
                ' never reach this one.
                verleihbuchung.Chargen.Clear()

                If verleihbuchung.MitChargen Then

                    sb = String.Format("SELECT Menge,Charge FROM abaVerleihbuchungenChargen with (readuncommitted) WHERE Mandant={0} AND ID={1}", man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb)
                        While rs2.Read
                            Dim nr As New ChargenEintrag
                            nr.Charge = ConversionHelper.ToString(rs2("Charge"))
                            nr.Menge = ConversionHelper.ToDecimal(rs2("Menge"))
                            verleihbuchung.Chargen.Add(nr)
                        End While
                    End Using
                End If

                '------ Partie
                verleihbuchung.MitPartie = ConversionHelper.ToBoolean(rs("Partie"))

                ' Same reset for Partie entries, which live in their own collection of
                ' ChargenEintrag items.
                verleihbuchung.PartieCollection.Clear()

                If verleihbuchung.MitPartie Then

                    sb = String.Format("SELECT Menge,Partie FROM abaVerleihbuchungenPartie with (readuncommitted) WHERE Mandant={0} AND ID={1}",
                                       man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb)
                        While rs2.Read
                            Dim nr As New ChargenEintrag
                            nr.Menge = ConversionHelper.ToDecimal(rs2("Menge"))
                            nr.Charge = ConversionHelper.ToString(rs2("Partie"))  'Strukturen mit Chargen wurden übernommen
                            verleihbuchung.PartieCollection.Add(nr)
                        End While
                    End Using
                End If

                ' A row counts as ok only when AddItem returned True and the movement is still
                ' online; a row that was only stored again as pending or error counts as an error,
                ' as does a False return.
                If AbfVerleihbuchungJobAddItem(man, verleihbuchung) Then
                    If verleihbuchung.Online Then
                        ok += 1
                    Else
                        [error] += 1
                    End If
                Else
                    [error] += 1
                End If
            End While
        End Using

        If msg IsNot Nothing Then
            ' Message 1017 gets the total, booked and failed counts in $1, $2 and $3: 3 rows with
            ' 2 booked give "3", "2" and "1".
            sb = LoadResString(1017)
            sb = StringHelper.ReplaceString(sb, CStr(ok + [error]), "$1")
            sb = StringHelper.ReplaceString(sb, CStr(ok), "$2")
            sb = StringHelper.ReplaceString(sb, CStr([error]), "$3")

            msg.DoMessageBoxText(sb)
        End If
    End Sub

    Public Sub AbfVerleihbuchungenVerleihProcess(ByVal man As Mandant, ByVal empfaenger As String, ByVal msg As Message)

        Dim sqlWhere As New System.Text.StringBuilder
        Dim sql As String
        Dim rowCount As Integer

        ' Only rows not yet posted (Status>0) of this Mandant are considered; an empty recipient
        ' leaves the filter open to all recipients.
        sqlWhere.AppendFormat("Mandant={0} AND Status>0 ", man.Id)

        If Not String.IsNullOrEmpty(empfaenger) Then

            ' ToSqlString turns the recipient into an SQL string literal before it is placed in
            ' the filter.
            sqlWhere.AppendFormat("AND Empfaenger={0}", SqlStrings.ToSqlString(empfaenger))

        End If

        ' The progress meter is set up only when there is a message object and at least one
        ' matching row; otherwise msg is set to Nothing, so no meter update or removal happens
        ' below.
        If msg IsNot Nothing Then
            rowCount = man.MainDevice.GenericConnection.Lookup.RowCount("abaVerleihbuchungen", sqlWhere.ToString)
            If rowCount > 0 Then
                msg.DoMeterInit(LoadResString(1023), rowCount)
            Else
                msg = Nothing
            End If
        End If

        ' GROUP BY Job returns each job once, so a job with several open rows is processed in one
        ' call; passing Nothing as msg suppresses the per-job summary box.
        sql = String.Format("SELECT Job FROM abaVerleihbuchungen WHERE {0} GROUP BY Job", sqlWhere.ToString)

        'Jobs einlesen
        Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
            While rs.Read
                AbfVerleihbuchungenJobProcess(man, ConversionHelper.ToInt32(rs("Job")), Nothing)
                If msg IsNot Nothing Then msg.DoMeterUpdate()
            End While
        End Using

        If msg IsNot Nothing Then msg.DoMeterRemove()

    End Sub

    ''' <summary>
    ''' Löscht einen Job inkl. Bewegungen
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="job"></param>
    ''' <param name="useOwnTransaction"></param>
    ''' <param name="errors"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AbfVerleihbuchungJobDelete(ByVal man As Mandant, ByVal job As Integer, ByVal useOwnTransaction As Boolean, _
             ByVal errors As ApplicationStateInfo) As Boolean
        Dim joborig As New Verleihbuchung
        Dim transaction As Boolean

        Try
            'Jobnummer verifizieren
            joborig.Job = job

            ' A job number that does not exist counts as already deleted and returns True before
            ' any transaction is opened.
            If Not VerleihbuchungJobGet(man, joborig) Then Return True

            If useOwnTransaction Then
                'Beginn Transaktion
                man.MainDevice.GenericConnection.BeginTransaction()
                transaction = True
            End If

            ' VerleihbuchungJobDelete reverses the booked rows, deletes the open rows and removes
            ' the job headers; it returns False when a lock fails, a reversal fails or an
            ' exception occurs inside it.
            If VerleihbuchungJobDelete(man, joborig) Then

                'Committ changes 
                If useOwnTransaction Then
                    man.MainDevice.GenericConnection.CommitTransaction()
                End If

                Return True
            Else
                'Rollback changes
                If useOwnTransaction Then
                    man.MainDevice.GenericConnection.RollbackTransaction()
                End If

                ' The error is recorded under number 25020 with the last message of the movement;
                ' the function then falls through to the end and returns False.
                errors.AppendError(25020, joborig.Meldungen)

            End If

        Catch ex As Exception
            Dim str As String = String.Empty

            ' A rollback is issued only if this method began the transaction; otherwise the
            ' caller's transaction is left as it is.
            If transaction Then
                'Rollback changes
                man.MainDevice.GenericConnection.RollbackTransaction()
            End If

            ' In debug mode the stack trace is added to the recorded error text; otherwise only
            ' the exception message is kept.
            If Renlarex.Settings.OfficeLine.ConfigurationService.CommonSettings.IsDebugMode Then
                str = String.Format("Message: {0} | StackTrace: {1}", ex.Message, ex.StackTrace)
            Else
                str = ex.Message
            End If

            errors.AppendError(25020, str)
        End Try
    End Function

    ''' <summary>
    ''' Löscht eine Bewegung aus einem Job. Optional können die ursprünglichen Daten zurückgegeben werden.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="verleihbuchung"></param>
    ''' <param name="restoreData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AbfVerleihbuchungJobDeleteItem(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung, ByVal restoreData As Boolean) As Boolean

        Dim rs As IGenericRecordset = Nothing
        Dim menge As Decimal
        Dim sql As String
        Dim semJob As Semaphore = Nothing
        Dim semENode As Semaphore = Nothing

        ' Loads the job header (Kennung, reference, IstIntern, date) into the object;
        ' VerleihbuchungRollback depends on these values. An unknown job returns False without
        ' locking anything.
        If Not VerleihbuchungJobGet(man, verleihbuchung) Then
            Exit Function
        End If

        Try
            ' Only the job is locked at first; the recipient lock is needed only when a booked row
            ' has to change stock.
            semJob = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1032), ConversionHelper.ToString(verleihbuchung.Job), SemaphoreLockMode.SingleUserAccess)

            If semJob.Failed Then
                Return False
            End If

            sql = String.Format("SELECT * FROM abaVerleihbuchungen with (readuncommitted) WHERE Mandant={0} AND ID={1}", man.Id, verleihbuchung.ID)

            rs = man.MainDevice.GenericConnection.OpenRecordset(sql, False)

            'Bewegungsdaten einlesen
            If Not rs.EOF Then
                verleihbuchung.MitSerienNummer = ConversionHelper.ToBoolean(rs("Seriennummern"))
                verleihbuchung.SerienNummern.Clear()
                ' Serial rows are loaded so that the reversal removes exactly the serials this
                ' movement added to the recipient stock.
                If verleihbuchung.MitSerienNummer Then
                    verleihbuchung.SerienNummern = New SeriennummernEintragCollection

                    sql = String.Format("SELECT Seriennummer FROM abaVerleihbuchungenSerienNr with (readuncommitted) WHERE Mandant={0} AND ID={1}",
                                        man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                        While rs2.Read
                            Dim nr As New SeriennummernEintrag
                            nr.Seriennummer = ConversionHelper.ToString(rs2("Seriennummer"))
                            verleihbuchung.SerienNummern.Add(nr)
                        End While
                    End Using
                End If

                verleihbuchung.MitChargen = ConversionHelper.ToBoolean(rs("Chargen"))
                ' Batches go into a new collection, so nothing from an earlier use of the object
                ' is reversed by mistake.
                verleihbuchung.Chargen = New ChargenEintragCollection

                If verleihbuchung.MitChargen Then

                    sql = String.Format("SELECT Menge,Charge FROM abaVerleihbuchungenChargen with (readuncommitted) WHERE Mandant={0} AND ID={1}", man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                        While rs2.Read
                            Dim nr As New ChargenEintrag
                            nr.Charge = ConversionHelper.ToString(rs2("Charge"))
                            nr.Menge = ConversionHelper.ToDecimal(rs2("Menge"))
                            verleihbuchung.Chargen.Add(nr)
                        End While
                    End Using
                End If

                verleihbuchung.MitPartie = ConversionHelper.ToBoolean(rs("Partie"))

                verleihbuchung.PartieCollection.Clear()

                If verleihbuchung.MitPartie Then
                    sql = String.Format("SELECT Menge,Partie FROM abaVerleihbuchungenPartie with (readuncommitted) WHERE Mandant={0} AND ID={1}",
                                        man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                        While rs2.Read
                            Dim nr As New ChargenEintrag
                            nr.Menge = ConversionHelper.ToDecimal(rs2("Menge"))
                            nr.Charge = ConversionHelper.ToString(rs2("Partie"))  'Strukturen mit Chargen wurden übernommen
                            verleihbuchung.PartieCollection.Add(nr)
                        End While
                    End Using
                End If

                ' With restoreData the article, recipient, quantity and stock snapshot are copied
                ' back to the caller, for example to edit the movement and add it again.
                If restoreData Then
                    'Als Rückgabe der ungebuchten Daten
                    verleihbuchung.Artikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
                    verleihbuchung.Empfaenger = ConversionHelper.ToString(rs("Empfaenger"))
                    verleihbuchung.MengeBasis = ConversionHelper.ToDecimal(rs("MengeBasis"))
                    ' The quantity is kept in a local because the reversal overwrites MengeBasis.
                    menge = verleihbuchung.MengeBasis
                    verleihbuchung.BestandBasis = ConversionHelper.ToDecimal(rs("BestandBasis"))
                End If

                ' Status 0 means the movement changed stock and must be reversed; Status 1 and 2
                ' never touched stock, so deleting the row is enough.
                Select Case ConversionHelper.ToInt32(rs("Status"))
                    Case 0 'OK
                        'Empfänger sperren
                        semENode = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1031), verleihbuchung.Empfaenger, SemaphoreLockMode.SingleUserAccess)

                        ' If the recipient cannot be locked, every resource taken so far is
                        ' released and False is returned before any stock change.
                        If semENode.Failed Then
                            semJob.Dispose()
                            rs.Close()
                            rs.Dispose()

                            Return False
                        End If

                        'Bewegung komplett rückgängig machen
                        VerleihbuchungRollback(man, rs, verleihbuchung)

                        ' MengeBasis is set back to the value saved above; when restoreData is
                        ' False that local stays 0, so MengeBasis ends up 0.
                        verleihbuchung.MengeBasis = menge

                        'Semaphore freigeben
                        semENode.Dispose()

                    ' Pending and error rows are removed through the open recordset without
                    ' touching any stock table.
                    Case Else 'Pending
                        'Einfach löschen
                        rs.Delete()
                End Select
            End If

            rs.Close()
            rs.Dispose()
            ' ID 0 tells the caller that the row no longer exists, so adding the object again
            ' creates a new movement.
            verleihbuchung.ID = 0

            semJob.Dispose()

            Return True
        Catch ex As Exception
            Throw ex
        Finally
            ' The helpers release the locks and the recordset on every path, including exceptions.
            DisposeSema(semJob)
            DisposeSema(semENode)
            DisposeRecordset(rs)
        End Try
    End Function

    Public Function AbfVerleihbuchungJobListDelete(ByVal man As Mandant, ByVal jobList As String) As Boolean

        Dim joborig As New Verleihbuchung
        Dim job As Integer
        Dim i As Integer

        ' An empty list means there is nothing to delete and counts as success.
        If jobList = "" Then Return True

        ' Any runtime error from here on jumps to Label1, which rolls back the whole list; the
        ' function then returns False.
        On Error GoTo Label1

        ' All jobs in the list are deleted in one transaction, so either every job is removed or
        ' none is.
        man.MainDevice.GenericConnection.BeginTransaction()

        ' The list is walked by 1-based position, using Expression.Count for the number of entries
        ' and Expression.Parse for each one.
        For i = 1 To Expression.Count(jobList, "")
            job = ConversionHelper.ToInt32(Expression.Parse(jobList, ConversionHelper.ToInt16(i), ""))

            ' Entries that convert to 0 are skipped without error.
            If job <> 0 Then
                joborig.Job = job


                ' Job numbers that do not exist are skipped; VerleihbuchungJobGet also resets
                ' joborig.Job to 0 for them.
                If VerleihbuchungJobGet(man, joborig) Then

                    ' The first job that cannot be deleted rolls back the deletions already made
                    ' for earlier jobs and returns False.
                    If Not VerleihbuchungJobDelete(man, joborig) Then
                        man.MainDevice.GenericConnection.RollbackTransaction()
                        Exit Function
                    End If
                End If
            End If
        Next i

        man.MainDevice.GenericConnection.CommitTransaction()

        Return True

' Error target for On Error GoTo: undoes every change in the list; the return value stays False.
Label1:
        man.MainDevice.GenericConnection.RollbackTransaction()
    End Function

#End Region

#Region "Private Methoden"

    ''' <summary>
    ''' Returns True when the article exists for this Mandant, fills the obligation flags and, for
    ''' new movements, the stock snapshot. verleihfuehrung is only ever set to True here, so the
    ''' caller must pass it in as False.
    ''' </summary>
    Private Function ArtikelExists(ByVal man As Mandant, _
                        ByVal verleihbuchung As Verleihbuchung, _
                        ByRef verleihfuehrung As Boolean) As Boolean
        Dim rs As IGenericReader
        Dim sql As New System.Text.StringBuilder
        Dim bestand As Decimal
        Dim found As Boolean = False

        ' Reads the article row with the rental flag and the serial, batch and Partie obligations
        ' that decide which detail data the movement needs.
        sql.Append("SELECT Artikelnummer, USER_IstVerleihartikel, DezimalstellenLager,Dezimalstellenbasis, Nachweispflicht,Chargenpflicht, USER_VerleihungPartiepflicht FROM ELBELORArtikel with (readuncommitted) ")
        sql.AppendFormat(" WHERE Artikelnummer={0} AND Mandant={1}", SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), man.Id)

        rs = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

        Try
            ' One row per article is expected; with several rows, the flags of the last one are
            ' kept.
            While rs.Read
                'Bestand lesen
                If verleihbuchung.ID = 0 Then
                    sql.Length = 0
                    sql.AppendFormat("Mandant={0}", man.Id)
                    sql.AppendFormat(" AND Artikelnummer={0}", SqlStrings.ToSqlString(verleihbuchung.Artikelnummer))
                    sql.AppendFormat(" AND Empfaenger={0}", SqlStrings.ToSqlString(verleihbuchung.Empfaenger))

                    ' When the recipient holds none of the article yet, the lookup default makes
                    ' the snapshot 0.
                    bestand = ConversionHelper.ToDecimal(man.MainDevice.Lookup.GetValue("Bestand", "abaVerleihbestaende", sql.ToString, 0))

                    'Bestand in Verleihbuchung übernehmen für spätere Verleihprüfung
                    verleihbuchung.BestandBasis = bestand
                End If

                'Typen von Artikel prüfen, sofern nicht alle zugelassen sind (-1)
                If ConversionHelper.ToInt16(man.PropertyManager.GetValue(250200083)) <> -1 Then
                    ' The rental flag counts only when the setting does not allow all article
                    ' types.
                    If ConversionHelper.ToInt16(rs("USER_IstVerleihartikel")) Then
                        verleihfuehrung = True
                    End If
                Else
                    'Ok, alle Artikeltypen sind zugelassen
                    verleihfuehrung = True
                End If

                ' Bit 1 of Nachweispflicht marks serial numbers and bit 1 of Chargenpflicht marks
                ' batches; these values replace whatever flags the caller set.
                verleihbuchung.MitSerienNummer = BitOperations.IsTrue(ConversionHelper.ToInt16(rs("NachweisPflicht")), 1)
                verleihbuchung.MitChargen = BitOperations.IsTrue(ConversionHelper.ToInt16(rs("Chargenpflicht")), 1)
                verleihbuchung.MitPartie = ConversionHelper.ToBoolean(rs("USER_VerleihungPartiepflicht"))

                found = True
            End While
        Finally
            ' The reader is disposed even when reading a column throws.
            If rs IsNot Nothing Then rs.Dispose()
        End Try

        ' A missing article gets message 1003, and the caller sees False.
        If Not found Then
            'Der gewünschte Artikel ist nicht definiert
            VerleihbuchungMeldung(man, verleihbuchung, StringHelper.ReplaceString(LoadResString(1003), verleihbuchung.Artikelnummer))
        End If

        Return found
    End Function

    ''' <summary>
    ''' Eine Fehlermeldung wird in das Bewegungs-Dataset und eine Meldung als MessageBox an den User ausgegeben
    ''' </summary>
    ''' <param name="man">Aktuelle OfficeLine-Engine</param>
    ''' <param name="verleihbuchung">EIne Bewegung aus dem Jobstack</param>
    ''' <param name="message">Nachrichten-Text</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub VerleihbuchungMeldung(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung, ByVal message As String)

        ' A Message object is created when none exists, so the following check always passes and
        ' every message is shown to the user.
        If verleihbuchung.Msg Is Nothing Then verleihbuchung.Msg = New Message
        If verleihbuchung.Msg IsNot Nothing Then verleihbuchung.Msg.DoMessageBoxText(message)

        'remember false in datarow (will be saved to "abaVerleihbuchungen" by caller
        verleihbuchung.Meldungen = message
    End Sub
    ''' <summary>
    ''' Prüft, ob die Bewegungsart vom System fest oder vom User manuell eingestellt wurde und 
    ''' legt Wirkung + verleihfuehrung-Options-Flag fest
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="verleihbuchung"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub Bewegungset(ByVal man As Mandant, _
                            ByVal verleihbuchung As Verleihbuchung)
        Dim job As Verleihbewegungsart

        ' Wirkung and Optionen come from the movement type stored on the job.
        job = abaVerleihbewegungsarten.VerleihbewegungsArt(man, verleihbuchung.Kennung)

        If job IsNot Nothing Then
            verleihbuchung.Wirkung = job.Wirkung
            verleihbuchung.Optionen = job.Optionen
        Else
            ' An unknown movement type gives Wirkung 0, which AbfVerleihbuchungJobAddItem rejects
            ' and VerleihbuchungRollback handles as a return.
            verleihbuchung.Wirkung = 0
            verleihbuchung.Optionen = 0
        End If
    End Sub

    ''' <summary>
    ''' Ausgabe / Verbuchung für Empfänger und Artikelnummer
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="verleihbuchung"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub VerleihAusgabe(ByVal man As Mandant, _
                               ByVal verleihbuchung As Verleihbuchung)

        Dim sql As New System.Text.StringBuilder
        Dim bestand As Decimal
        Dim sperrgrund As Short
        Dim letzteBewegung As Date

        ' Only the VerleihBebuchbar result picks the branch; when it is False the movement is
        ' taken offline and the message for sperrgrund is shown.
        If VerleihBebuchbar(man, verleihbuchung.Empfaenger, sperrgrund, _
                            verleihbuchung.Kennung, CType(verleihbuchung.dtBewegungsdatum.Year, Short)) Then
            ' check SerialNumber against existing entries first

            If Not CheckSerienNummerNew(man, verleihbuchung) Then
                VerleihbuchungMeldung(man, verleihbuchung,
                                      StringHelper.ReplaceString(LoadResString(1022), verleihbuchung.Artikelnummer))
                verleihbuchung.Online = False
            End If

            sql.Length = 0
            sql.Append("SELECT Bestand,LetzteBewegung FROM abaVerleihbestaende with (readuncommitted) ")
            sql.AppendFormat(" WHERE Empfaenger={0} AND Mandant={1} AND Artikelnummer={2}",
                             SqlStrings.ToSqlString(verleihbuchung.Empfaenger), man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer))

            Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                ' An existing stock row provides the quantity and the date of the last movement;
                ' otherwise both locals keep their defaults, 0 and the default Date.
                If rs.Read Then
                    bestand = ConversionHelper.ToDecimal(rs("Bestand"))
                    letzteBewegung = ConversionHelper.ToDateTime(rs("LetzteBewegung"))
                Else
                    'Verleihbestand erfassen
                    sql.Length = 0
                    ' The new stock row records the obligation flags; CShort turns True into -1
                    ' and False into 0.
                    sql.Append("INSERT INTO abaVerleihbestaende(Mandant,Artikelnummer,Empfaenger, Seriennummern, Chargen, Partie) ")
                    sql.AppendFormat(" VALUES ({0}, {1}, {2}, {3}, {4}, {5})", man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), _
                                     SqlStrings.ToSqlString(verleihbuchung.Empfaenger), CShort(verleihbuchung.MitSerienNummer), _
                                     CShort(verleihbuchung.MitChargen), CShort(verleihbuchung.MitPartie))

                    man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                End If
            End Using

            'Wie verbuche ich diese Ausgabe? Wirkung: 1 Ausgabe
            VerleihbestandChange(man, verleihbuchung.MengeBasis, 1, verleihbuchung, bestand, letzteBewegung)
        Else
            verleihbuchung.Online = False
            VerleihSperrmeldung(man, verleihbuchung, sperrgrund)
        End If
    End Sub

    ''' <summary>
    ''' Rücknahme / Verbuchung für Empfänger und Artikelnummer
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="verleihbuchung"></param>
    ''' <remarks>
    ''' </remarks>
    Private Sub VerleihRuecknahme(ByVal man As Mandant, _
                                  ByVal verleihbuchung As Verleihbuchung,
                                  Optional rollback As Boolean = False)

        Dim bestand As Decimal
        Dim bestandNew As Decimal
        Dim sperrgrund As Short
        Dim letzteBewegung As Date

        If VerleihBebuchbar(man, verleihbuchung.Empfaenger, sperrgrund, verleihbuchung.Kennung, CType(verleihbuchung.dtBewegungsdatum.Year, Short)) Then

            ' The recipient must hold at least the requested amount of each batch; otherwise
            ' message 1025 is shown and Online is cleared.
            If Not CheckChargen(man, verleihbuchung) Then

                VerleihbuchungMeldung(man, verleihbuchung, StringHelper.ReplaceString(LoadResString(1025), verleihbuchung.Artikelnummer))
                verleihbuchung.Online = False

            End If

            ' Same check for Partie quantities; a shortfall reuses the Partie count message.
            If Not CheckPartie(man, verleihbuchung) Then

                VerleihbuchungMeldung(man, verleihbuchung, String.Format(My.Resources.err_FalscheAnzahlPartie, verleihbuchung.Artikelnummer))
                verleihbuchung.Online = False

            End If

            Dim sql = New System.Text.StringBuilder

            sql.AppendFormat("SELECT Bestand,LetzteBewegung FROM abaVerleihbestaende with (readuncommitted) WHERE Empfaenger={0}",
                             SqlStrings.ToSqlString(verleihbuchung.Empfaenger))
            sql.AppendFormat(" AND Mandant={0}", man.Id)
            sql.AppendFormat(" AND Artikelnummer={0}", SqlStrings.ToSqlString(verleihbuchung.Artikelnummer))

            Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                ' When the recipient has no stock row, an empty one is inserted so that the later
                ' UPDATE has a target; bestand stays 0.
                If Not rs.Read Then
                    sql.Length = 0
                    sql.Append("INSERT INTO abaVerleihbestaende(Mandant,Artikelnummer,Empfaenger) ")
                    sql.AppendFormat(" VALUES ({0}, {1}, {2})", man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), _
                                     SqlStrings.ToSqlString(verleihbuchung.Empfaenger))

                    man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                Else
                    bestand = ConversionHelper.ToDecimal(rs("Bestand"))
                    letzteBewegung = ConversionHelper.ToDateTime(rs("LetzteBewegung"))
                End If
            End Using

            ' The new total is computed only to check it: stock 3 with a return of 5 gives -2.
            bestandNew = bestand - verleihbuchung.MengeBasis

            If bestandNew < 0 Then
                ' Setting 250200081 controls negative stock: 1 only warns and the return is still
                ' posted, 2 shows the message and blocks the return; any other value allows it
                ' silently.
                Select Case ConversionHelper.ToInt32(man.PropertyManager.GetValue(250200081))
                    Case 1
                        VerleihbuchungMeldung(man, verleihbuchung, StringHelper.ReplaceString(LoadResString(1005), verleihbuchung.Artikelnummer))
                    Case 2
                        VerleihbuchungMeldung(man, verleihbuchung, StringHelper.ReplaceString(LoadResString(1005), verleihbuchung.Artikelnummer))
                        verleihbuchung.Online = False
                End Select
            End If

            'Wie verbuche ich diese Ausgabe?
            If verleihbuchung.Online Then
                ' Stock changes only while the movement is still online, so any failed check above
                ' leaves all stock tables as they were.
                VerleihbestandChange(man, verleihbuchung.MengeBasis, -1, verleihbuchung, bestand, letzteBewegung)
            End If
        Else
            verleihbuchung.Online = False
            VerleihSperrmeldung(man, verleihbuchung, sperrgrund)
        End If
    End Sub

    ''' <summary>
    ''' Writes the movement row as an insert or update in one SQL batch, then rewrites its serial,
    ''' batch and Partie detail rows.
    ''' </summary>
    Private Sub VerleihbuchungAdd(ByVal man As Mandant, _
        ByVal verleihbuchung As Verleihbuchung, ByVal online As Boolean, ByVal wirkung As Short)
        Dim sql As New System.Text.StringBuilder
        Dim sqlf As New System.Text.StringBuilder
        Dim sqlv As New System.Text.StringBuilder

        ' A new movement gets the next free ID here; it stays in the object, and
        ' AbfVerleihbuchungJobAddItem copies it to IDNeu.
        If verleihbuchung.ID = 0 Then
            verleihbuchung.ID = man.MainDevice.GetTan("abaVerleihbuchungen", man.Id)                          'nächste freie ID
        End If

        ' IF NOT EXISTS ... ELSE lets one statement insert a new row or update the existing one
        ' with the same Mandant and ID.
        sql.AppendFormat("IF NOT EXISTS(SELECT 1 FROM abaVerleihbuchungen with (readuncommitted) WHERE Mandant = {0} AND ID = {1})", man.Id, verleihbuchung.ID)

        sql.Append(" BEGIN ")

        sqlf.Append("(ID, Mandant, Job, Artikelnummer, Empfaenger, Mengebasis, Bestandbasis, Seriennummern, Chargen, Partie, Meldung, Wirkung, Status, MittlererEK)")
        sqlv.AppendFormat("({0}, {1}, {2}, {3}", verleihbuchung.ID, man.Id, verleihbuchung.Job, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer))
        sqlv.AppendFormat(", {0}", SqlStrings.ToSqlString(verleihbuchung.Empfaenger))
        ' Str always writes a period as decimal separator, with a leading space for non-negative
        ' values (2.5 becomes " 2.5"), so the SQL literal does not depend on regional settings.
        sqlv.AppendFormat(", {0}", Str(verleihbuchung.MengeBasis))
        sqlv.AppendFormat(", {0}", Str(verleihbuchung.BestandBasis))
        sqlv.AppendFormat(", {0}", ConversionHelper.ToInt16(verleihbuchung.MitSerienNummer))
        sqlv.AppendFormat(", {0}", ConversionHelper.ToInt16(verleihbuchung.MitChargen))
        sqlv.AppendFormat(", {0}", ConversionHelper.ToInt16(verleihbuchung.MitPartie))
        sqlv.AppendFormat(", {0}", SqlStrings.ToSqlString(verleihbuchung.Meldungen))
        ' Wirkung is written only when the row is inserted; the UPDATE branch below leaves the
        ' stored Wirkung unchanged.
        sqlv.AppendFormat(", {0}", ConversionHelper.ToInt16(wirkung))
        ' Status codes: online gives 0 (booked); offline without a message gives 1 (pending);
        ' offline with a message gives 2 (error).
        If online Then
            'Online: Status = OK
            sqlv.AppendFormat(", {0}", 0)
        Else
            If verleihbuchung.Meldungen = "" Then
                sqlv.AppendFormat(", {0}", 1)   'Status = Pending
            Else
                sqlv.AppendFormat(", {0}", 2)     'Status = Error
            End If
        End If
        sqlv.AppendFormat(", {0})", Str(verleihbuchung.MittlererEK))

        sql.AppendFormat("INSERT INTO abaVerleihbuchungen {0} VALUES {1}", sqlf.ToString(), sqlv.ToString())

        sql.Append(" END ")

        'Vorhanden: Änderung
        sql.Append(" ELSE ")

        sql.Append(" BEGIN ")

        sql.Append(" UPDATE abaVerleihbuchungen SET ")
        sql.AppendFormat(" Job = {0}", verleihbuchung.Job)
        sql.AppendFormat(", Artikelnummer = {0}", SqlStrings.ToSqlString(verleihbuchung.Artikelnummer))
        sql.AppendFormat(", Empfaenger = {0}", SqlStrings.ToSqlString(verleihbuchung.Empfaenger))
        sql.AppendFormat(", MengeBasis = {0}", Str(verleihbuchung.MengeBasis))
        sql.AppendFormat(", BestandBasis = {0}", Str(verleihbuchung.BestandBasis))
        sql.AppendFormat(", Seriennummern = {0}", ConversionHelper.ToInt16(verleihbuchung.MitSerienNummer))
        sql.AppendFormat(", Chargen = {0}", ConversionHelper.ToInt16(verleihbuchung.MitChargen))
        sql.AppendFormat(", Partie = {0}", ConversionHelper.ToInt16(verleihbuchung.MitPartie))
        sql.AppendFormat(", Meldung = {0}", SqlStrings.ToSqlString(verleihbuchung.Meldungen))
        If online Then
            'Online: Status = OK
            sql.AppendFormat(", Status = {0}", 0)
        Else
            If verleihbuchung.Meldungen = "" Then
                sql.AppendFormat(", Status = {0}", 1)     'Status = Pending
            Else
                sql.AppendFormat(", Status = {0}", 2)    'Status = Error
            End If
        End If
        sql.AppendFormat(", MittlererEK = {0}", Str(verleihbuchung.MittlererEK))
        sql.AppendFormat(" WHERE Mandant = {0} AND ID = {1}", man.Id, verleihbuchung.ID)

        sql.Append(" END ")

        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

        ' Detail rows are replaced, not merged: all rows for the ID are deleted and the current
        ' list is inserted, so saving the same ID again does not create duplicates.
        If verleihbuchung.MitSerienNummer Then
            If verleihbuchung.ID <> 0 Then
                sql.Length = 0
                sql.AppendFormat("DELETE FROM abaVerleihbuchungenSerienNr WHERE Mandant={0} AND ID = {1}", man.Id, verleihbuchung.ID)

                man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            End If

            If verleihbuchung.SerienNummern IsNot Nothing Then

                For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern
                    sql.Length = 0
                    sql.Append("INSERT INTO abaVerleihbuchungenSerienNr (Mandant, ID, Seriennummer) ")
                    sql.AppendFormat(" VALUES ({0}, {1}, {2})",
                                        man.Id, verleihbuchung.ID, SqlStrings.ToSqlString(item.Seriennummer))

                    man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                Next
            End If
        End If

        ' Batches are replaced the same way, each with its own quantity.
        If verleihbuchung.MitChargen Then
            If verleihbuchung.ID <> 0 Then
                sql.Length = 0
                sql.AppendFormat("DELETE FROM abaVerleihbuchungenChargen WHERE Mandant = {0} AND ID = {1}", man.Id, verleihbuchung.ID)

                man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            End If

            If verleihbuchung.Chargen IsNot Nothing Then

                For Each item As ChargenEintrag In verleihbuchung.Chargen
                    sql.Length = 0
                    sql.Append("INSERT INTO abaVerleihbuchungenChargen (Mandant, ID, Charge, Menge) ")
                    sql.AppendFormat(" VALUES ({0}, {1}, {2}, {3})",
                                        man.Id, verleihbuchung.ID, SqlStrings.ToSqlString(item.Charge), Str(item.Menge))

                    man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                Next
            End If
        End If

        'Partie
        If verleihbuchung.MitPartie Then
            If verleihbuchung.ID <> 0 Then
                sql.Length = 0
                sql.AppendFormat("DELETE FROM abaVerleihbuchungenPartie WHERE Mandant = {0} AND ID = {1}", man.Id, verleihbuchung.ID)

                man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            End If

            ' Each Partie is stored with its quantity, and SavePartieStamm may add the Partie to
            ' the master data.
            For Each item As ChargenEintrag In verleihbuchung.PartieCollection
                sql.Length = 0
                sql.Append("INSERT INTO abaVerleihbuchungenPartie (Mandant, ID, Partie, Menge) ")
                sql.AppendFormat(" VALUES ({0}, {1}, {2}, {3})", man.Id, verleihbuchung.ID, SqlStrings.ToSqlString(item.Charge), Str(item.Menge))

                man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                'Eventuell neue Partie in Stammdaten anlegen
                PartieDataProvider.SavePartieStamm(man, verleihbuchung.Artikelnummer, item.Charge)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Prüft, ob eine Verleihung möglich ist
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="empfaenger"></param>
    ''' <param name="sperrgrund"></param>
    ''' <param name="kennung"></param>
    ''' <param name="jahr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function VerleihBebuchbar(ByVal man As Mandant, _
                                      ByVal empfaenger As String, _
                                      ByVal sperrgrund As Short, _
                                      ByVal kennung As Short, _
                                      ByVal jahr As Short) As Boolean

        ' The result depends only on the sperrgrund argument, True exactly when it is 0;
        ' empfaenger, kennung and jahr are not read.
        Return sperrgrund = 0
    End Function

    Private Sub VerleihSperrmeldung(ByVal man As Mandant, _
                                    ByVal verleihbuchung As Verleihbuchung, _
                                    ByVal sperrgrund As Short)

        Dim msg As String = String.Empty

        ' Reasons 1 to 4 map to messages 1012 to 1015; any other value leaves the text empty
        ' before the recipient is filled in.
        Select Case sperrgrund
            Case 1
                msg = LoadResString(1012)
            Case 2
                msg = LoadResString(1013)
            Case 3
                msg = LoadResString(1014)
            Case 4
                msg = LoadResString(1015)
        End Select

        ' The recipient is filled into the message text, which is then shown and stored as the
        ' movement's message.
        msg = StringHelper.ReplaceString(msg, verleihbuchung.Empfaenger)
        VerleihbuchungMeldung(man, verleihbuchung, msg)
    End Sub

    ''' <summary>
    ''' Applies one movement to a recipient's stock: first the serial, batch and Partie detail
    ''' tables, then the total in abaVerleihbestaende. direction 1 adds and -1 removes; bestandAlt
    ''' and letzteBewegung are the values the caller read just before.
    ''' </summary>
    Private Sub VerleihbestandChange(ByVal man As Mandant, _
                                     ByVal menge As Decimal, _
                                     ByVal direction As Short, _
                                     ByVal verleihbuchung As Verleihbuchung, _
                                     ByVal bestandAlt As Decimal, _
                                     ByVal letzteBewegung As Date)


        Dim bestand As Decimal
        Dim bestandDel As Boolean
        Dim dt As Date
        Dim sql As New System.Text.StringBuilder

        If verleihbuchung.MitSerienNummer Then
            If verleihbuchung.SerienNummern IsNot Nothing Then
                If direction = -1 Then
                    ' More than 50 serials are deleted one statement each; up to 50 are removed
                    ' with a single IN list. 50 serials give one DELETE, 51 give 51.
                    If verleihbuchung.SerienNummern.Count > 50 Then
                        For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern
                            sql.Length = 0
                            sql.Append("DELETE FROM abaVerleihbestaendeSerienNr")
                            sql.AppendFormat(" WHERE Mandant = {0} AND Empfaenger = {1} AND Artikelnummer = {2} " & _
                                             " AND Seriennummer = {3}", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                             SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Seriennummer))

                            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                        Next
                    Else
                        Dim delete As New System.Text.StringBuilder
                        ' cant delete more than 50 in once.
                        '
                        For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern
                            If delete.Length > 0 Then
                                delete.Append(", ")
                            End If
                            delete.Append(SqlStrings.ToSqlString(item.Seriennummer))
                        Next
                        sql.Length = 0
                        sql.Append("DELETE FROM abaVerleihbestaendeSerienNr")
                        sql.AppendFormat(" WHERE Mandant = {0} AND Empfaenger = {1} AND Artikelnummer = {2} " & _
                                         " AND Seriennummer IN ({3})", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                         SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), delete.ToString)

                        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                    End If


                Else
                    ' Issuing inserts one stock row per serial for this recipient and article.
                    For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern
                        sql.Length = 0
                        sql.Append("INSERT INTO abaVerleihbestaendeSerienNr (Mandant, Empfaenger, Artikelnummer, Seriennummer)")
                        sql.AppendFormat(" VALUES ({0}, {1}, {2}, {3})", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                         SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Seriennummer))

                        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                    Next

                End If
            End If
        End If

        If verleihbuchung.MitChargen Then
            If verleihbuchung.Chargen IsNot Nothing Then
                If direction = -1 Then
                    'Verleihung ist der Gegenbuchung
                    For Each item As ChargenEintrag In verleihbuchung.Chargen
                        Dim chargenMenge As Decimal
                        Dim sql2 As New System.Text.StringBuilder

                        sql2.AppendFormat(" Mandant = {0} AND Empfaenger = {1} AND Artikelnummer = {2} " & _
                                         " AND Charge = {3}", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                         SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Charge))

                        chargenMenge = man.MainDevice.GenericConnection.Lookup.GetDecimal("Menge", "abaVerleihbestaendeChargen", sql2.ToString)

                        ' Returning reduces the stored batch amount: 5 minus 2 leaves 3 and the
                        ' row is updated; 2 minus 2 leaves 0 and the row is deleted, as is any row
                        ' that would go below 0.
                        chargenMenge = chargenMenge - item.Menge
                        If chargenMenge > 0 Then
                            sql.Length = 0

                            sql.AppendFormat("UPDATE abaVerleihbestaendeChargen SET Menge = {0} WHERE {1}", Str(chargenMenge), sql2.ToString)

                            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                        Else
                            sql.Length = 0
                            sql.AppendFormat("DELETE FROM abaVerleihbestaendeChargen WHERE {0}", sql2.ToString)

                            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                        End If

                    Next
                Else
                    'Empfänger erhält neue Chargen
                    For Each item As ChargenEintrag In verleihbuchung.Chargen
                        Dim chargenMenge As Decimal
                        Dim sql2 As New System.Text.StringBuilder

                        sql2.AppendFormat(" Mandant = {0} AND Empfaenger = {1} AND Artikelnummer = {2} " & _
                                         " AND Charge = {3}", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                         SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Charge))

                        chargenMenge = man.MainDevice.GenericConnection.Lookup.GetDecimal("Menge", "abaVerleihbestaendeChargen", sql2.ToString)

                        chargenMenge = chargenMenge + item.Menge
                        ' chargenMenge exceeds item.Menge only when a positive amount was stored:
                        ' stored 3 plus 2 gives 5 > 2, so the row is updated to 5; with nothing
                        ' stored, 0 plus 2 equals 2, so a new row is inserted.
                        If chargenMenge > item.Menge Then
                            'Menge zusammenfassen
                            sql.Length = 0
                            sql.AppendFormat("UPDATE abaVerleihbestaendeChargen SET Menge = {0} WHERE {1}", Str(chargenMenge), sql2.ToString)

                            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                        Else
                            'Neuen Eintrag erstellen
                            sql.Length = 0
                            sql.Append("INSERT INTO abaVerleihbestaendeChargen (Mandant, Empfaenger, Artikelnummer, Charge, Menge)")
                            sql.AppendFormat(" VALUES ({0}, {1}, {2}, {3}, {4})", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                             SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Charge), Str(item.Menge))

                            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                        End If

                    Next

                End If
            End If
        End If

        'Partie
        If verleihbuchung.MitPartie Then
            If direction = -1 Then
                'Verleihung ist der Gegenbuchung
                For Each item As ChargenEintrag In verleihbuchung.PartieCollection
                    Dim partieMenge As Decimal
                    Dim sql2 As New System.Text.StringBuilder

                    sql2.AppendFormat(" Mandant = {0} AND Empfaenger = {1} AND Artikelnummer = {2} " & _
                                     " AND Partie = {3}", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                     SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Charge))

                    partieMenge = man.MainDevice.GenericConnection.Lookup.GetDecimal("Menge", "abaVerleihbestaendePartie", sql2.ToString)

                    partieMenge = partieMenge - item.Menge

                    ' Same rule as for batches: a remaining Partie amount above 0 is updated,
                    ' otherwise the Partie row is deleted.
                    If partieMenge > 0 Then
                        sql.Length = 0

                        sql.AppendFormat("UPDATE abaVerleihbestaendePartie SET Menge = {0} WHERE {1}", Str(partieMenge), sql2.ToString)

                        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                    Else
                        sql.Length = 0
                        sql.AppendFormat("DELETE FROM abaVerleihbestaendePartie WHERE {0}", sql2.ToString)

                        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                    End If
                Next
            Else
                'Empfänger erhält neue Partie
                For Each item As ChargenEintrag In verleihbuchung.PartieCollection

                    Dim partieMenge As Decimal
                    Dim sql2 As New System.Text.StringBuilder

                    sql2.AppendFormat(" Mandant = {0} AND Empfaenger = {1} AND Artikelnummer = {2} " & _
                                     " AND Partie = {3}", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                     SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Charge))

                    partieMenge = man.MainDevice.GenericConnection.Lookup.GetDecimal("Menge", "abaVerleihbestaendePartie", sql2.ToString)

                    partieMenge = partieMenge + item.Menge

                    ' A positive stored Partie amount is raised; otherwise a new row is inserted
                    ' with the movement's MittlererEK, and SavePartieStamm may add the Partie to
                    ' the master data.
                    If partieMenge > item.Menge Then
                        'Menge zusammenfassen
                        sql.Length = 0
                        sql.AppendFormat("UPDATE abaVerleihbestaendePartie SET Menge = {0} WHERE {1}", Str(partieMenge), sql2.ToString)

                        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
                    Else
                        'Neuen Eintrag erstellen
                        sql.Length = 0
                        sql.Append("INSERT INTO abaVerleihbestaendePartie (Mandant, Empfaenger, Artikelnummer, Partie, Menge, MittlererEK)")
                        sql.AppendFormat(" VALUES ({0}, {1}, {2}, {3}, {4}, {5})", man.Id, SqlStrings.ToSqlString(verleihbuchung.Empfaenger), _
                                         SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Charge), Str(item.Menge), _
                                         Str(verleihbuchung.MittlererEK))

                        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)

                        'Eventuell neue Partie in Stammdaten anlegen
                        PartieDataProvider.SavePartieStamm(man, verleihbuchung.Artikelnummer, item.Charge)
                    End If
                Next
            End If
        End If

        ' From here on, a runtime error in any statement is skipped and execution goes on with the
        ' next one, so a failing total update does not reach the caller.
        On Error Resume Next

        If direction = -1 Then
            ' Stock 5 with a return of 2 gives 3; the same quantity issued gives 7.
            bestand = bestandAlt - menge
        Else
            bestand = bestandAlt + menge
        End If

        ' A total of exactly 0 removes the stock row completely; a negative total is kept as an
        ' update.
        If bestand = 0 Then
            bestandDel = True
        End If


        If bestandDel Then
            'Record löschen
            sql.Length = 0
            sql.Append("DELETE FROM abaVerleihbestaende ")
            sql.AppendFormat(" WHERE Empfaenger={0}", SqlStrings.ToSqlString(verleihbuchung.Empfaenger))
            sql.AppendFormat(" AND Mandant={0}", man.Id)
            sql.AppendFormat(" AND Artikelnummer={0}", SqlStrings.ToSqlString(verleihbuchung.Artikelnummer))

            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
        Else
            dt = verleihbuchung.dtBewegungsdatum
            If Not IsDate(dt) Then dt = Today

            'Update
            sql.Length = 0
            sql.AppendFormat("UPDATE abaVerleihbestaende SET Bestand={0}", Str(bestand))

            'Aktuellste Bewegung über das Vormerkdatum detektieren! Dies erlaubt ein zeitgerechte Kontrolle
            'über die Verleih-Historie (eine Bewegung rückgängig machen)
            If Not IsDate(letzteBewegung) Then
                'Erstmalige Bewegung
                sql.AppendFormat(", LetzteBewegung={0}", DateTimeHelper.DateToAdo(dt))
            Else
                ' LetzteBewegung only moves forward: stored day 10 and a movement on day 12 give a
                ' difference of 2 and the date is updated; a movement on the same day or earlier
                ' leaves it unchanged.
                If DateDiff(DateInterval.Day, letzteBewegung, dt) > 0 Then
                    sql.AppendFormat(", LetzteBewegung={0}", DateTimeHelper.DateToAdo(dt))
                End If
            End If

            sql.AppendFormat(" WHERE Empfaenger={0}", SqlStrings.ToSqlString(verleihbuchung.Empfaenger))
            sql.AppendFormat(" AND Mandant={0}", man.Id)
            sql.AppendFormat(" AND Artikelnummer={0}", SqlStrings.ToSqlString(verleihbuchung.Artikelnummer))

            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Fills the job fields into the object and returns True; for an unknown job it sets Job to 0
    ''' and returns False.
    ''' </summary>
    Private Function VerleihbuchungJobGet(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung) As Boolean

        Dim sql = String.Format(
            "SELECT * FROM abaVerleihbuchungenJobs with (readuncommitted) WHERE Mandant={0} AND Job={1}",
                       man.Id, verleihbuchung.Job)

        Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
            If rs.Read Then
                verleihbuchung.Kennung = ConversionHelper.ToInt16(rs("BewegungsartKennung"))
                verleihbuchung.Referenz = ConversionHelper.ToString(rs("Referenz"))
                verleihbuchung.IstIntern = ConversionHelper.ToBoolean(rs("IstIntern"))
                verleihbuchung.dtBewegungsdatum = ConversionHelper.ToDateTime(rs("Bewegungsdatum"))
                Return True
            Else
                verleihbuchung.Job = 0
            End If
        End Using
    End Function

    ''' <summary>
    ''' Removes a whole job: open rows are deleted, booked rows are reversed one by one, jobs linked
    ''' through JobKomplement are reversed too, and finally the headers are deleted; the caller
    ''' supplies the transaction.
    ''' </summary>
    Private Function VerleihbuchungJobDelete(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung) As Boolean
        Dim rs As IGenericRecordset = Nothing
        Dim job As Integer
        Dim sqlstr As String
        Dim oldID As String = String.Empty
        Dim semJob As Semaphore = Nothing
        Dim semENode As Semaphore = Nothing

        Try
            semJob = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1032), job, SemaphoreLockMode.SingleUserAccess)

            If semJob.Failed Then
                Return False
            End If

            ' The movement log is written before any rows are removed.
            abaBasicFunctions.AbfVerleihBewegungsProtokoll(man, verleihbuchung.Job, verleihbuchung.dtBewegungsdatum)

            'Jobnummer verifizieren
            job = verleihbuchung.Job

            'Detail lösch
            sqlstr = String.Format(
                    "DELETE FROM abaVerleihbuchungen WHERE Status>0 AND Job={0} AND Mandant={1}",
                    job, man.Id)

            ' Rows with Status>0 never changed stock, so they are deleted outright; only the
            ' Status 0 rows loaded next need a reversal.
            man.MainDevice.GenericConnection.ExecuteNonQuery(sqlstr)

            sqlstr = String.Format(
                    "SELECT * FROM abaVerleihbuchungen with (readuncommitted) WHERE Status=0 AND Job={0} AND Mandant={1}",
                    job, man.Id)

            rs = man.MainDevice.GenericConnection.OpenRecordset(sqlstr, False)

            While Not rs.EOF
                verleihbuchung.ID = ConversionHelper.ToInt32(rs("ID"))
                verleihbuchung.MitSerienNummer = ConversionHelper.ToBoolean(rs("Seriennummern"))
                ' A new serial collection per row keeps earlier rows' serials out of this
                ' reversal.
                verleihbuchung.SerienNummern = New SeriennummernEintragCollection

                If verleihbuchung.MitSerienNummer Then

                    sqlstr = String.Format(
                        "SELECT Seriennummer FROM abaVerleihbuchungenSerienNr with (readuncommitted) WHERE Mandant={0} AND ID={1}", man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlstr)
                        While rs2.Read
                            Dim nr As New SeriennummernEintrag()
                            nr.Seriennummer = ConversionHelper.ToString(rs2("Seriennummer"))
                            verleihbuchung.SerienNummern.Add(nr)
                        End While
                    End Using
                End If

                verleihbuchung.MitChargen = ConversionHelper.ToBoolean(rs("Chargen"))
                verleihbuchung.Chargen = New ChargenEintragCollection

                If verleihbuchung.MitChargen Then
                    sqlstr = String.Format(
                        "SELECT Menge,Charge FROM abaVerleihbuchungenChargen with (readuncommitted) WHERE Mandant={0} AND ID={1}", man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlstr)
                        While rs2.Read
                            Dim nr As New ChargenEintrag()
                            nr.Menge = ConversionHelper.ToDecimal(rs2("Menge"))
                            nr.Charge = ConversionHelper.ToString(rs2("Charge"))
                            verleihbuchung.Chargen.Add(nr)
                        End While
                    End Using
                End If

                verleihbuchung.MitPartie = ConversionHelper.ToBoolean(rs("Partie"))

                If verleihbuchung.MitPartie Then
                    sqlstr = String.Format(
                        "SELECT Menge,Partie FROM abaVerleihbuchungenPartie with (readuncommitted) WHERE Mandant={0} AND ID={1}",
                        man.Id, verleihbuchung.ID)

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlstr)
                        While rs2.Read
                            Dim nr As New ChargenEintrag()
                            nr.Menge = ConversionHelper.ToDecimal(rs2("Menge"))
                            nr.Charge = ConversionHelper.ToString(rs2("Partie"))
                            verleihbuchung.PartieCollection.Add(nr)
                        End While
                    End Using
                End If

                ' The recipient lock is requested only when the recipient changes from the
                ' previous row, so rows of the same recipient that follow each other share one
                ' lock request.
                If oldID <> ConversionHelper.ToString(rs("Empfaenger")) Then
                    semENode = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1031), ConversionHelper.ToString(rs("Empfaenger")), SemaphoreLockMode.SingleUserAccess)

                    If semENode.Failed Then
                        semJob.Dispose()

                        Return False
                    End If

                    oldID = ConversionHelper.ToString(rs("Empfaenger"))
                End If

                verleihbuchung.Online = True
                VerleihbuchungRollback(man, rs, verleihbuchung)

                ' A reversal that fails its stock checks clears Online; the function then returns
                ' False, the Finally block releases locks and recordset, and the caller rolls
                ' back.
                If Not verleihbuchung.Online Then Exit Function

                ' The job number is set back to the deleted job after each reversal.
                verleihbuchung.Job = job

                rs.MoveNext()
            End While

            rs.Close()
            rs.Dispose()

            If semENode IsNot Nothing Then
                semENode.Dispose()
            End If

            If semJob IsNot Nothing Then
                semJob.Dispose()
            End If

            'Sicherheitshalber komplementäre Job-Einrträge löschen
            '-----------------------------------------------------
            sqlstr = String.Format(
                    "SELECT * FROM abaVerleihbuchungenJobs with (readuncommitted) WHERE Mandant={0} AND JobKomplement={1}",
                    man.Id, verleihbuchung.Job)

            ' Jobs whose JobKomplement points at this job are processed next, so their booked rows
            ' are reversed together with it.
            Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sqlstr)
                While rs2.Read
                    semJob = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1032), verleihbuchung.Job, SemaphoreLockMode.SingleUserAccess)

                    If semJob.Failed Then
                        Return False
                    End If

                    verleihbuchung.Job = ConversionHelper.ToInt32(rs2("Job"))
                    verleihbuchung.Kennung = ConversionHelper.ToInt16(rs2("BewegungsartKennung"))
                    verleihbuchung.Referenz = ConversionHelper.ToString(rs2("Referenz"))
                    verleihbuchung.IstIntern = ConversionHelper.ToBoolean(rs2("IstIntern"))

                    ' The recordset of the previous loop is disposed before being reopened for the
                    ' linked job's booked rows.
                    DisposeRecordset(rs)

                    sqlstr = String.Format(
                        "SELECT * FROM abaVerleihbuchungen with (readuncommitted) WHERE Status=0 AND Job={0} AND Mandant={1}",
                        verleihbuchung.Job, man.Id)

                    rs = man.MainDevice.GenericConnection.OpenRecordset(sqlstr, False)

                    While Not rs.EOF
                        ' The reversal runs with the number of the job being deleted, which
                        ' VerleihbuchungRollback uses to look up linked jobs.
                        verleihbuchung.Job = job

                        semENode = man.MultiUserServiceMain.AquireSemaphore(LoadResString(1031), ConversionHelper.ToString(rs("Empfaenger")), SemaphoreLockMode.SingleUserAccess)

                        If semENode.Failed Then
                            semJob.Dispose()

                            Return False
                        End If

                        verleihbuchung.Online = True
                        VerleihbuchungRollback(man, rs, verleihbuchung)

                        If Not verleihbuchung.Online Then Exit Function

                        If semENode IsNot Nothing Then
                            semENode.Dispose()
                        End If

                        rs.MoveNext()
                    End While

                    DisposeRecordset(rs)

                    'Semaphore freigeben
                    DisposeSema(semJob)
                End While
            End Using

            'Job löschen
            '-----------
            sqlstr = String.Format(
                    "DELETE FROM abaVerleihbuchungenJobs WHERE Mandant={0} AND (Job={1} OR JobKomplement={1})",
                    man.Id, job)

            ' One statement removes the job header and all headers linked to it through
            ' JobKomplement.
            man.MainDevice.GenericConnection.ExecuteNonQuery(sqlstr)

            ' Reached only when every booked row was reversed; an exception goes to the empty
            ' Catch, and the function then returns False.
            Return True
        Catch
        Finally
            'Semaphore freigeben
            DisposeSema(semJob)
            DisposeSema(semENode)

            DisposeRecordset(rs)
        End Try
    End Function

    ''' <summary>
    ''' Macht eine gebuchte Bewegung im Verleihbestand rückgängig und löscht sie aus der Verleihbuchungen-Tabelle.
    ''' </summary>
    ''' <param name="man"></param>
    ''' <param name="rs"></param>
    ''' <param name="verleihbuchung"></param>
    ''' <remarks>
    ''' Die Umkehrung erfolgt aufgrund der WIRKUNG der Bewegung.
    ''' </remarks>
    Private Sub VerleihbuchungRollback(ByVal man As Mandant, _
                                       ByVal rs As IGenericRecordset, _
                                       ByVal verleihbuchung As Verleihbuchung)

        ' The movement is reloaded from its row, replacing the article, quantity and recipient the
        ' object held before.
        verleihbuchung.Artikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
        verleihbuchung.MengeBasis = ConversionHelper.ToDecimal(rs("MengeBasis"))
        verleihbuchung.Empfaenger = ConversionHelper.ToString(rs("Empfaenger"))

        verleihbuchung.Online = True
        ' Clearing Msg makes any message during the reversal create a new Message object.
        verleihbuchung.Msg = Nothing

        ' Marks the object as a deletion and records the row's ID.
        verleihbuchung.Delete = True
        verleihbuchung.IDOld = ConversionHelper.ToInt32(rs("ID"))

        ' The row ID is kept in a local because the stock helpers below may change fields of the
        ' object.
        Dim delBew As Integer = ConversionHelper.ToInt32(rs("ID"))
        Dim job As Integer = verleihbuchung.Job

        'Bewegung einlesen
        Bewegungset(man, verleihbuchung)

        ' For a non-internal job with Wirkung 4, the matching movement in the original job is
        ' deleted first. The original job is the header whose JobKomplement is this job and whose
        ' Referenz is this recipient; inside it, the movement with the same article, this job's
        ' reference as recipient and the absolute quantity is looked up.
        If verleihbuchung.Wirkung = 4 And verleihbuchung.IstIntern = False Then
            'Rücknahme, die sich auf den eigenen Job bezieht (Auszeichnung eines kompletten Jobs, Positionen werden nachträglich hinzugefügt)
            'Dieser Originalauszeichnungs-Job soll vom Protokoll gelöscht werden, sobald die Gegenposten wieder gelöscht werden

            Dim sql As String
            sql = "JobKomplement = " & job.ToString
            sql = sql & " AND Referenz=" & SqlStrings.ToSqlString(verleihbuchung.Empfaenger)
            sql = sql & " AND Mandant=" & CType(man.Id, Integer)
            Dim originalJob As Integer
            'Original-JOb holen
            originalJob = ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("Job", "abaVerleihbuchungenJobs", sql, 0))

            'Job holen
            sql = "Job = " & originalJob.ToString & " AND Artikelnummer=" & SqlStrings.ToSqlString(verleihbuchung.Artikelnummer)
            sql = sql & " AND Mandant=" & CType(man.Id, Integer)
            sql = sql & " AND Empfaenger=" & SqlStrings.ToSqlString(verleihbuchung.Referenz)
            ' The match uses the absolute quantity, so a movement stored as -4 finds a counterpart
            ' of 4.
            sql = sql & " AND MengeBasis=" & System.Math.Abs(verleihbuchung.MengeBasis)

            Dim originalBewegung As Integer
            originalBewegung = ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("ID", "abaVerleihbuchungen", sql, 0))

            Dim verleihbuchung2 As New Verleihbuchung
            verleihbuchung2.Job = originalJob
            verleihbuchung2.ID = originalBewegung

            ' The counterpart is removed through the public delete, which itself reverses stock if
            ' that movement was booked; False means no data is copied back.
            AbfVerleihbuchungJobDeleteItem(man, verleihbuchung2, False)
        End If

        ' The reversal is the opposite posting: Wirkung 1, 3 and 6 take stock back from the
        ' recipient, every other Wirkung issues it again.
        Select Case verleihbuchung.Wirkung
            Case 1, 3, 6            'Ausgabe, Umbuchung, Entschädigung
                'Rücknahme der Vergangenheit
                VerleihRuecknahme(man, verleihbuchung, True)
            Case Else   'Rücknahme
                VerleihAusgabe(man, verleihbuchung)
        End Select


        Dim sql1 As String

        sql1 = "DELETE FROM abaVerleihbuchungen WHERE ID=" & delBew.ToString & _
                "   AND Mandant=" & CType(man.Id, Integer)
        ' The movement row is deleted only after its stock effect has been reversed.
        man.MainDevice.GenericConnection.ExecuteNonQuery(sql1)


        ' For Umbuchung (Wirkung 3) the counterpart in the original job is removed after this row
        ' is gone, using the same lookup as for Wirkung 4.
        If verleihbuchung.Wirkung = 3 And verleihbuchung.IstIntern = False Then
            'Umbuchung, die sich auf den Referenz-Job bezieht (Auszeichnung eines kompletten Jobs, Positionen werden nachträglich hinzugefügt)
            'Dieser Originalauszeichnungs-Job soll vom Protokoll gelöscht werden, sobald die Gegenposten wieder gelöscht werden

            Dim sql As String
            sql = "JobKomplement = " & job.ToString
            sql = sql & " AND Referenz=" & SqlStrings.ToSqlString(verleihbuchung.Empfaenger)
            sql = sql & " AND Mandant=" & CType(man.Id, Integer)
            Dim originalJob As Integer
            'Original-JOb holen
            originalJob = ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("Job", "abaVerleihbuchungenJobs", sql, 0))

            'Job holen
            sql = "Job = " & originalJob.ToString & _
                    " AND Artikelnummer=" & SqlStrings.ToSqlString(verleihbuchung.Artikelnummer)
            sql = sql & " AND Mandant=" & CType(man.Id, Integer)
            sql = sql & " AND Empfaenger=" & SqlStrings.ToSqlString(verleihbuchung.Referenz)
            sql = sql & " AND MengeBasis=" & System.Math.Abs(verleihbuchung.MengeBasis)
            Dim originalBewegung As Integer

            originalBewegung = ConversionHelper.ToInt32(man.MainDevice.Lookup.GetValue("ID", "abaVerleihbuchungen", sql, 0))

            Dim verleihbuchung2 As New Verleihbuchung
            verleihbuchung2.Job = originalJob
            verleihbuchung2.ID = originalBewegung

            AbfVerleihbuchungJobDeleteItem(man, verleihbuchung2, False)
        End If
    End Sub

    Private Function CheckSerienNummer(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung) As Boolean

        Dim sql As String
        Dim anzObj As Integer
        Dim dbObj As Integer
        Dim retVal As Boolean = True

        ' Without serial obligation the empty branch falls through to return True.
        If verleihbuchung.MitSerienNummer = False Then
        Else
            If verleihbuchung.SerienNummern IsNot Nothing Then
                anzObj = verleihbuchung.SerienNummern.Count
            End If

            If anzObj = 0 Then
                Return retVal
            End If

            'check SerialNumber against existing entries first

            If verleihbuchung.SerienNummern.Count > 50 Then
                ' More than 50 serials are looked up one by one across all recipients of the
                ' article; the first hit sets the result to False.
                For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern

                    sql = String.Format("SELECT SerienNummer FROM abaVerleihbestaendeSerienNr with (readuncommitted) WHERE Mandant={0} AND Artikelnummer={1} AND Seriennummer={2}",
                                        man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Seriennummer))

                    Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                        If rs2.Read() Then
                            retVal = False
                            Exit For
                        End If
                    End Using
                Next
            Else
                Dim sb As New System.Text.StringBuilder

                For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern
                    If sb.Length > 0 Then sb.Append(",")
                    sb.Append(SqlStrings.ToSqlString(item.Seriennummer))

                Next

                sql = String.Format("SELECT COUNT(SerienNummer) AS AnzNr FROM abaVerleihbestaendeSerienNr with (readuncommitted) WHERE Mandant={0} AND Artikelnummer={1} AND Empfaenger={2} AND Seriennummer IN ({3})",
                                    New Object() {man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(verleihbuchung.Empfaenger), sb.ToString()})

                Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                    If rs2.Read Then
                        anzObj = ConversionHelper.ToInt32(rs2("AnzNr"))
                    End If
                End Using

                If anzObj <> dbObj Then
                    retVal = False
                End If
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Accepts a list of serials only when none repeats and none is already held for the article by
    ''' any recipient; no obligation or an empty list passes.
    ''' </summary>
    Private Function CheckSerienNummerNew(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung) As Boolean

        Dim sql As String
        Dim anzObj As Integer
        Dim dbObj As Integer
        Dim retVal As Boolean = True

        If verleihbuchung.MitSerienNummer = False Then
            Return retVal
        End If

        If verleihbuchung.SerienNummern IsNot Nothing Then anzObj = verleihbuchung.SerienNummern.Count

        If anzObj = 0 Then Return retVal

        'check SerialNumber against existing entries first
        Dim sb As New System.Text.StringBuilder

        ' Each serial is compared with the whole list, counting itself once: for A, B, A the first
        ' A is found twice and the check fails at once.
        For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern
            dbObj = 0
            For Each item2 As SeriennummernEintrag In verleihbuchung.SerienNummern
                If item.Seriennummer = item2.Seriennummer Then
                    dbObj += 1
                    If dbObj > 1 Then
                        retVal = False
                        Return retVal
                    End If
                End If
            Next
        Next
        ' Fewer than 50 serials are checked one by one; there is no recipient filter, so a serial
        ' held by any recipient for this article fails the check.
        If verleihbuchung.SerienNummern.Count < 50 Then
            For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern

                sql = String.Format("Mandant={0} AND Artikelnummer={1} AND Seriennummer={2}",
                                    man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(item.Seriennummer))
                If man.MainDevice.GenericConnection.Lookup.RowExists("SerienNummer", "abaVerleihbestaendeSerienNr", sql) Then
                    retVal = False
                    Exit For
                End If
            Next
        Else
            ' 50 or more serials are counted with a single IN query, and any count above 0 fails:
            ' 49 serials use 49 lookups, 50 use one query.
            For Each item As SeriennummernEintrag In verleihbuchung.SerienNummern

                If sb.Length > 0 Then sb.Append(",")
                sb.Append(SqlStrings.ToSqlString(item.Seriennummer))

            Next

            sql = String.Format("SELECT COUNT(SerienNummer) AS AnzNr FROM abaVerleihbestaendeSerienNr with (readuncommitted) " &
                                " WHERE Mandant={0} AND Artikelnummer={1} AND Seriennummer IN ({2})", man.Id,
                                SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), sb.ToString())

            Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                If rs2.Read Then dbObj = ConversionHelper.ToInt32(rs2("AnzNr"))
            End Using

            If dbObj > 0 Then
                retVal = False
            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Returns True when every requested batch is covered by the recipient's stored amount; no
    ''' obligation or an empty list passes.
    ''' </summary>
    Private Function CheckChargen(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung) As Boolean
        Dim sql As String
        Dim anzObj As Integer

        If verleihbuchung.MitChargen = False Then
            Return True
        End If

        If verleihbuchung.Chargen IsNot Nothing Then anzObj = verleihbuchung.Chargen.Count

        If anzObj = 0 Then Return True

        For Each item As ChargenEintrag In verleihbuchung.Chargen
            sql = String.Format("SELECT Menge FROM abaVerleihbestaendeChargen with (readuncommitted) WHERE Mandant={0} AND Artikelnummer={1} AND Empfaenger={2} AND Charge={3}",
                                man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(verleihbuchung.Empfaenger), SqlStrings.ToSqlString(item.Charge))

            Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                If rs2.Read Then
                    ' Stored 3 against a request of 4 fails; stored 4 or more passes.
                    If ConversionHelper.ToDecimal(rs2("Menge")) < item.Menge Then
                        Return False
                    End If
                Else
                    ' A batch the recipient does not hold passes only when its requested amount is
                    ' 0 or less.
                    If item.Menge > 0 Then
                        Return False
                    End If
                End If
            End Using
        Next

        Return True
    End Function

    ''' <summary>
    ''' Same rule as CheckChargen, applied to the Partie stock of this recipient and article.
    ''' </summary>
    Private Function CheckPartie(ByVal man As Mandant, ByVal verleihbuchung As Verleihbuchung) As Boolean

        If verleihbuchung.MitPartie = False Then
            Return True
        End If

        ' An empty Partie list passes without any database query.
        If verleihbuchung.PartieCollection.Count = 0 Then Return True

        For Each item As ChargenEintrag In verleihbuchung.PartieCollection
            Dim sql = String.Format(
                "SELECT Menge FROM abaVerleihbestaendePartie with (readuncommitted) WHERE Mandant={0} AND Artikelnummer={1} AND Empfaenger={2} AND Partie={3}",
                                man.Id, SqlStrings.ToSqlString(verleihbuchung.Artikelnummer), SqlStrings.ToSqlString(verleihbuchung.Empfaenger),
                                SqlStrings.ToSqlString(item.Charge))

            Using rs2 As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sql)
                ' A missing Partie row fails only for a positive requested amount; an existing row
                ' must hold at least the requested amount.
                If Not rs2.Read Then
                    If item.Menge > 0 Then
                        Return False
                    End If
                Else
                    If ConversionHelper.ToDecimal(rs2("Menge")) < item.Menge Then
                        Return False
                    End If
                End If
            End Using
        Next

        Return True
    End Function

#End Region

End Class
