' For a sales document whose type has a lending effect, this code replaces the finance postings
' linked to each batch of the document's positions. It first removes the earlier postings of every
' current and deleted position, then opens one posting session and builds up to two transactions
' per batch (GP and Fraht). The transaction number returned by each posting is stored on the batch
' and written back through PartieDataProvider, which is where the removal step finds it again.
' Failures are caught and added to the document's error list under code 25020.
Imports Renlarex.OfficeLine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class PartieBookingManager
    ''' <summary>
    ''' Company context used for posting, account lookups and the shared ApplicationStateInfo that
    ''' the calls below read.
    ''' </summary>
    Private _man As Mandant
    Private _errors As ApplicationStateInfo

    Public Sub New(ByVal man As Mandant)
        _man = man
    End Sub

    ''' <summary>
    ''' Created on first access, so callers never receive Nothing.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If (_errors Is Nothing) Then
                _errors = New ApplicationStateInfo()
            End If
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' Buchungen durchführen
    ''' </summary>
    ''' <param name="beleg"></param>
    ''' <returns></returns>
    Public Function ProcessBuchungen(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg) As Boolean

        ' A value of None means the document type carries no lending effect; in that case nothing
        ' is removed or posted.
        Dim belegartVerleihWirkung = BasicFunctions.BelegartGetVerleihbewegungsArtKennung(_man, beleg.Kennzeichen)

        If belegartVerleihWirkung = abaEnum.VerleihWirkung.None Then
            Return True
        End If

        ' Any exception in this block is appended to the document's errors, and the function then
        ' ends without a Return, so it yields False.
        Try
            'create buchungstanstkode
            For Each delPos As BelegPosition In beleg.PositionenDeleted
                deleteBuchungen(delPos)
            Next
            For Each delPos In beleg.Positionen
                deleteBuchungen(delPos)
            Next
            Dim buchungsHandle As Integer
            ' A single session handle is shared by every transaction created in this run; its text
            ' carries the application date in dd.MM.yyyy form.
            Dim sitzung As New Pelriro.Buchungsautomat.Sitzung(_man)

            buchungsHandle = sitzung.GetCurrentHandle(beleg.Periode,
                                                  String.Format("Rückstellungen: {0}", Bfct.AppDate.ToString("dd.MM.yyyy")),
                                                  Date.Today,
                                                  CShort(1),
                                                  CShort(0),
                                                  _man.Benutzer.Name,
                                                  True,
                                                  False)

            For Each pos In beleg.Positionen
                Dim pc As ChargenEintragCollection
                pc = PartieDataProvider.GetPartieCollection(_man, pos)
                For Each partiepos As ChargenEintrag In pc
                    Dim s As Partie = PartieDataProvider.GetPartie(_man, pos, partiepos.Charge)

                    ' GP-Buchung anlegen und durchführen

                    Dim gpTransaction As Pelriro.Buchungsautomat.Transaktion
                    Dim fracthTransaction As Pelriro.Buchungsautomat.Transaktion
                    ' Either transaction is Nothing when that kind's accounts or unit price are
                    ' missing, and such a batch simply gets no posting of that kind.
                    gpTransaction = getTransaction(pos, buchungsHandle, s, "GP", belegartVerleihWirkung)
                    fracthTransaction = getTransaction(pos, buchungsHandle, s, "Fraht", belegartVerleihWirkung)

                    ' Cleared here so that a non-zero Count below can only come from the two
                    ' updates of this batch.
                    _man.ApplicationStateInfo.Clear()

                    If Not gpTransaction Is Nothing Then
                        s.FibuTanGP = gpTransaction.Update(True)
                    End If

                    If Not fracthTransaction Is Nothing Then
                        s.FibuTanFraht = fracthTransaction.Update(True)
                    End If

                    ' The numbers already obtained are saved before throwing, so a posting that
                    ' did succeed stays linked to the batch and can be removed later.
                    If _man.ApplicationStateInfo.Count > 0 Then
                        PartieDataProvider.UpdateFibuTans(_man, pos, s)
                        Throw New OfficeLineException(_man.ApplicationStateInfo.GetDescriptionSummary)
                    End If

                    PartieDataProvider.UpdateFibuTans(_man, pos, s)

                Next
            Next

            Return True

        Catch ex As Exception
            beleg.Errors.AppendError(25020, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Removes the Fraht posting and then the GP posting of each batch, zeroes their numbers and
    ''' saves them; a zero or negative number means no posting exists.
    ''' </summary>
    Private Sub deleteBuchungen(pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition)
        Dim pc As ChargenEintragCollection
        pc = PartieDataProvider.GetPartieCollection(_man, pos)

        For Each partiepos As ChargenEintrag In pc
            Dim part = PartieDataProvider.GetPartie(_man, pos, partiepos.Charge)

            If part.FibuTanFraht > 0 Then
                deleteBuchung(part.FibuTanFraht)
                part.FibuTanFraht = 0
            End If

            If part.FibuTanGP > 0 Then
                deleteBuchung(part.FibuTanGP)
                part.FibuTanGP = 0
            End If

            ' Not reached if deleteBuchung throws, so on failure the batch keeps its old numbers.
            PartieDataProvider.UpdateFibuTans(_man, pos, part)

        Next
    End Sub


    ''' <summary>
    ''' Public entry that only removes postings, for the current and the deleted positions, and
    ''' records any failure on the document instead of raising it.
    ''' </summary>
    Public Sub deleteBuchungen(beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
        Try
            For Each pos As BelegPosition In beleg.PositionenDeleted
                deleteBuchungen(pos)
            Next
            For Each pos In beleg.Positionen
                deleteBuchungen(pos)
            Next
        Catch ex As Exception
            beleg.Errors.AppendError(25020, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A deletable posting whose delete call returns False raises the current state summary. A
    ''' posting that is not deletable counts as handled only when the state info holds an item
    ''' numbered 1201; otherwise it also raises.
    ''' </summary>
    Private Sub deleteBuchung(transactionTan As Integer)
        Dim buchung As New Pelriro.Buchungsautomat.Transaktion(_man)
        If buchung.IsDeletable(transactionTan) Then
            If buchung.Delete(transactionTan) Then
                Return
            End If
            Throw New OfficeLineException(_man.ApplicationStateInfo.GetDescriptionSummary())
        Else
            For Each item As ApplicationStateInfoItem In _man.ApplicationStateInfo
                If item.Number = 1201 Then
                    Return
                End If
            Next
            Throw New OfficeLineException(_man.ApplicationStateInfo.GetDescriptionSummary())
        End If
    End Sub


    ''' <summary>
    ''' Builds an unsaved transaction for one batch, in mode GP or Fraht (any letter case); any
    ''' other mode raises ArgumentException. The caller saves it with Update.
    ''' </summary>
    Private Function getTransaction(pos As BelegPosition,
                                sitzungHandle As Integer,
                                partie As Partie, mode As String,
                                wirkung As abaEnum.VerleihWirkung) As Pelriro.Buchungsautomat.Transaktion

        If mode.ToUpper <> "GP" And mode.ToUpper <> "FRAHT" Then
            Throw New ArgumentException(String.Format("{0}: Only values ('GP', 'Fracht') are accepted", mode))
        End If

        If mode.ToUpper = "GP" Then

            If String.IsNullOrEmpty(partie.KontoGP) Or
                String.IsNullOrEmpty(partie.GegenKontoGP) Or
               partie.EinzelpreisGP = 0 Then
                Return Nothing
            End If

        Else

            If String.IsNullOrEmpty(partie.KontoFraht) Or
                    String.IsNullOrEmpty(partie.GegenKontoFraht) Or
                partie.EinzelpreisFraht = 0 Then
                Return Nothing
            End If

        End If

        Dim trans As New Pelriro.Buchungsautomat.Transaktion(_man)

        Dim buch As Pelriro.Buchungsautomat.Buchung
        trans.AddNew()

        buch = trans.Buchung
        ' The posting carries the document's period and the shared session handle.
        buch.Journal = CShort(1)
        buch.Periode = pos.Parent.Periode
        buch.SitzungsHandle = sitzungHandle

        If mode.ToUpper = "GP" Then

            ' For Verleihung the batch account is debited and the contra account credited; every
            ' other effect swaps the two, so the posting runs the opposite way.
            If wirkung = abaEnum.VerleihWirkung.Verleihung Then
                ' ToString("d") gives the enum's numeric value as text, which is then parsed to
                ' the Short that GetKonto takes.
                buch.KontoSoll = _man.KontenManager.GetKonto(partie.KontoGP, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
                buch.KontoHaben = _man.KontenManager.GetKonto(partie.GegenKontoGP, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
            Else
                buch.KontoSoll = _man.KontenManager.GetKonto(partie.GegenKontoGP, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
                buch.KontoHaben = _man.KontenManager.GetKonto(partie.KontoGP, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
            End If
            ' Quantity times unit price, rounded to two decimals, e.g. 3 × 12.3456 = 37.0368
            ' becomes 37.04.
            buch.BuchungsBetrag =
                    Math.Round(partie.Menge * partie.EinzelpreisGP, 2)

        Else

            If wirkung = abaEnum.VerleihWirkung.Verleihung Then
                buch.KontoSoll = _man.KontenManager.GetKonto(partie.KontoFraht, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
                buch.KontoHaben = _man.KontenManager.GetKonto(partie.GegenKontoFraht, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
            Else
                buch.KontoSoll = _man.KontenManager.GetKonto(partie.GegenKontoFraht, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
                buch.KontoHaben = _man.KontenManager.GetKonto(partie.KontoFraht, Short.Parse(KontoType.Finanzrechnung.ToString("d")))
            End If
            buch.BuchungsBetrag =
                    Math.Round(partie.Menge * partie.EinzelpreisFraht, 2)

        End If

        ' Document date comes from the header, while the posting date is the application date.
        buch.BelegDatum = pos.Parent.Belegdatum
        buch.BuchungsDatum = Bfct.AppDate
        buch.BelegNummer = pos.Parent.BelegnummerFormatiert
        buch.BuchungsText = String.Format("{0} {1}", pos.Artikelnummer, partie.ArtikelBez)
        buch.BuchungsBetragEW = buch.BuchungsBetrag

        ' One cost entry on the debit side carries the full amount.
        Dim kb As Pelriro.Buchungsautomat.Kostenbuchung = buch.KostenBuchungenSoll.Add()
        kb.Betrag = buch.BuchungsBetrag
        kb.BetragEW = buch.BuchungsBetragEW

        ' The cost centre is taken from the position, then from the document header, then from the
        ' period's fixed Kostenstelle account.
        If String.IsNullOrEmpty(pos.Kostenstelle) Then
            'Kopfstelle
            kb.KostenstellenNummer = pos.Parent.Kostenstelle
        Else
            kb.KostenstellenNummer = pos.Kostenstelle
        End If

        If String.IsNullOrEmpty(kb.KostenstellenNummer) Then
            kb.KostenstellenNummer = _man.FestkontenManager.GetFestkonto(Short.Parse(KontoType.Kostenstelle.ToString("d")), pos.Parent.Periode).Kontonummer
        End If

        ' The cost unit is resolved the same way: position, then header, then the period's fixed
        ' Kostentraeger account.
        If String.IsNullOrEmpty(pos.Kostentraeger) Then
            'Kopftr
            kb.KostentraegerNummer = pos.Parent.Kostentraeger
        Else
            kb.KostentraegerNummer = pos.Kostentraeger
        End If

        If String.IsNullOrEmpty(kb.KostentraegerNummer) Then
            kb.KostentraegerNummer = _man.FestkontenManager.GetFestkonto(Short.Parse(KontoType.Kostentraeger.ToString("d")), pos.Parent.Periode).Kontonummer
        End If

        buch.Attribut = 4202761

        buch = Nothing

        Return trans
    End Function

End Class
