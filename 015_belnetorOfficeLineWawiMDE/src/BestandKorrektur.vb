' Corrects stock for an MDE document by booking the stock of each article, variant and bin out
' ("EV") and then booking the counted reference quantities back in ("ZV"), with the matching
' pallets attached to each booking. Execute fixes the order: prepare the document and pallets,
' build one withdrawal per distinct article:variant:bin, book out the remaining positions of mixed
' pallets, build receipts per position reference, then save everything through one LagerJob. The
' nested caches hold state shared by all these steps for a single run: bookings per key, article
' helpers, a stock snapshot that shrinks as withdrawals are planned, and pallet keys that prevent
' double handling. Protocol and document status are written in every case, even after an
' exception.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Shared.Utilities
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Chargen
Imports belnetor.OfficeLine.Integration.Utilities
Imports belnetor.OfficeLine.Integration.Extensions.LagerPosition

Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports System.Text
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports belnetor.OfficeLine.Integration.ArtikelHelperOL
Imports belnetor.OfficeLine.Integration.CHARGENFACTORY
Imports System.Collections.ObjectModel

Public Class BestandKorrektur
    Inherits MdeBuildBaseCore
    ''' <summary>
    ''' Withdrawal bookings keyed "artikel:auspraegung:platz"; a non-empty list for a key means that
    ''' bin's stock has already been prepared, which is how prepareBestandEntnahme skips repeated
    ''' positions.
    ''' </summary>
    Private _lagerplatzBuchungenEntnahme As LagerbuchungenCache
    ''' <summary>
    ''' Receipt bookings with the same key scheme; with _zusammenfassen the first booking in a list
    ''' absorbs later references for the same bin.
    ''' </summary>
    Private _lagerplatzBuchungenZugang As LagerbuchungenCache
    ''' <summary>
    ''' Keys of in-stock pallets that hold more than one position; their other positions are booked
    ''' out afterwards by prepareEntnahmeMischpalettenNichtGescanntePalettenPos.
    ''' </summary>
    Private _palKeysEntnahmeMischpaletten As PalKeysCache
    ''' <summary>
    ''' In-stock pallets whose positions were already booked out while preparing receipts, so a
    ''' pallet scanned under several references is withdrawn only once.
    ''' </summary>
    Private _palKeysEntnahmeBeforeZugang As PalKeysCache
    Private _artikelHelpers As ArtikelHelperCache
    ''' <summary>
    ''' Stock per article, variant and bin that addOrGetEntnahmeLagerBuchung reduces after each
    ''' withdrawal, so later pallet positions cannot withdraw more than is left.
    ''' </summary>
    Private _lagerBestandCache As LagerPositionenBestandCache
    Private _behConfigEntnahme As belnetor.OfficeLine.Integration.Paletten.BehaviorConfiguration
    Private _behConfigZugang As belnetor.OfficeLine.Integration.Paletten.BehaviorConfiguration
    ''' <summary>
    ''' When True, repeated bookings for the same key are added into the first booking instead of
    ''' creating a new one.
    ''' </summary>
    Private _zusammenfassen As Boolean

#Region "Constants"
    Const LAGERBEWEGUNGSART_ENTNAHME As String = "EV" 'EV
    Const LAGERBEWEGUNGSART_ZUGANG As String = "ZV" 'ZV
#End Region

    Public Overrides Function Initialize(ByVal man As Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        _lagerplatzBuchungenEntnahme = New LagerbuchungenCache
        _lagerplatzBuchungenZugang = New LagerbuchungenCache
        _artikelHelpers = New ArtikelHelperCache(man)

        ' Both configurations are built once here and pushed onto the pallet manager only around
        ' the matching pallet step: Zugang for receipts, Entnahme for withdrawals.
        _behConfigZugang = PalettenIntegrationFactory.CreateBehaviourConfig(man, TrackingEventType.Einlagerung, LAGERBEWEGUNGSART_ZUGANG, Me.Errors, "")
        _behConfigEntnahme = PalettenIntegrationFactory.CreateBehaviourConfig(man, TrackingEventType.Einlagerung, LAGERBEWEGUNGSART_ENTNAHME, Me.Errors, "")
        _palKeysEntnahmeMischpaletten = New PalKeysCache
        _palKeysEntnahmeBeforeZugang = New PalKeysCache
        _lagerBestandCache = New LagerPositionenBestandCache

        ' The parameter string comes from the abaMdeBelegarten row with this document's
        ' Kennzeichen; Expression.GetParameter then extracts the Zusammenfassen value from it.
        Dim parameters As String = ConversionHelper.ToString(man.MainDevice.GenericConnection.Lookup.GetValue("Command", "abaMdeBelegarten", String.Format("Kennzeichen = {0}", SqlStrings.ToSqlString(mdeBeleg.MdeBelegKennzeichen))))
        _zusammenfassen = ConversionHelper.ToBoolean(Expression.GetParameter(parameters, "Zusammenfassen"))

    End Function

    Public Overrides Sub Execute()
        Dim success As Boolean
        Dim ok As Integer = 0
        Dim failed As Integer = 0

        Try
            OnMeterInit(New TaskMeterInitEventArgs("Beleg verarbeiten...", 5))

            ' The helper prepares the document and its pallets; the prepared document replaces
            ' MdeBeleg, so every later loop works on its positions.
            Dim helper As New MdeBelegHelper()
            helper.Initialize(Man, MdeBeleg, AutoVerarbeiten)
            helper.InitializePaletten()
            MdeBeleg = helper.VorbereiteterMdeBeleg

            If PalettenManager IsNot Nothing Then
                PalettenManager.IgnoreGARRITIX = True
            End If

            OnMeterUpdate(New TaskMeterUpdateEventArgs())

            ' Withdrawals are planned for all positions before any receipt, so each bin's stock is
            ' booked out first; positions sharing article, variant and bin yield one withdrawal
            ' only.
            For Each pos As MdeBelegPosition In MdeBeleg.MdePositionen
                prepareBestandEntnahme(pos.Artikelnummer, pos.AuspraegungID, pos.LagerplatzID)
            Next


            ' Must run after all withdrawals so that every mixed pallet found on the bins has been
            ' collected.
            prepareEntnahmeMischpalettenNichtGescanntePalettenPos()

            For Each pos As MdeBelegPosition In MdeBeleg.MdePositionen
                prepareZugang(pos)
            Next

            ' ok and failed are filled by reference during saving and reach the protocol in the
            ' Finally block even when an exception follows.
            save(ok, failed)

            If Errors.Count > 0 Then
                Errors.CopyTo(MdeBeleg.Errors)
            End If

            OnMeterUpdate(New TaskMeterUpdateEventArgs())

            ' Success requires no errors; with automatic processing a warning also fails the
            ' document, e.g. AutoVerarbeiten = True with one warning gives False, while manual
            ' processing with the same warning gives True.
            success = (Not AutoVerarbeiten Or Errors.NumberOfWarnings = 0) And Errors.NumberOfErrors = 0
        Catch ex As Exception
            success = False
            ' The exception text is recorded on the document's own error list under code 25020,
            ' which is also where an unmatched pallet reference from addPalettenZugang ends up.
            MdeBeleg.Errors.AppendError(25020, ex.Message)
        Finally
            ' Runs in every case, so the protocol, the document status and the progress meter
            ' reflect the outcome even after an exception.
            MdeProtokoll.AddItem(MdeBeleg, String.Empty, 0, 0, ok, failed, 0, MdeBeleg.Belegdatum, 0, "", Errors.GetDescriptionSummary)
            MdeProtokoll.Save()

            UpdateBelegStatus(success, 0, "")
            SaveBelegStatus()

            OnMeterRemove(New EventArgs)
        End Try
    End Sub

    ''' <summary>
    ''' Collects all planned bookings into one list, withdrawals ahead of receipts, and saves them
    ''' through a new LagerJob whose text names the document ID.
    ''' </summary>
    Private Sub save(ByRef ok As Integer, ByRef failed As Integer)
        Dim rung As String = String.Format("MdeBeleg {0} Bestandskorrektur", MdeBeleg.MdeBelID)
        Dim lagerJob As LagerJob = belnetor.OfficeLine.Integration.LagerHelper.GetNewLagerJob(Man, MdeBeleg.Belegdatum, MdeBeleg.Belegjahr, rung)

        Dim buchungsliste As New List(Of belnetorLagerplatzBuchung)
        For Each lagerplatzBuchungen As List(Of belnetorLagerplatzBuchung) In _lagerplatzBuchungenEntnahme.Values

            buchungsliste.AddRange(lagerplatzBuchungen)
        Next

        For Each lagerplatzBuchungen As List(Of belnetorLagerplatzBuchung) In _lagerplatzBuchungenZugang.Values

            buchungsliste.AddRange(lagerplatzBuchungen)
        Next

        Dim transactionOpen As Boolean = False
        Try
            If transactionOpen Then Man.MainDevice.GenericConnection.BeginTransaction()

            ' A failed job save stops here with the job's error summary before any booking is
            ' written.
            If Not lagerJob.SaveJob() Then
                Throw New Exception(lagerJob.Errors.GetDescriptionSummary)
            End If

            belnetor.OfficeLine.Integration.LagerHelper.SaveBuchungen(Man, lagerJob, buchungsliste, Errors, TrotzWarnungSpeichern, ok, failed)

            ' Pallet changes are executed and the commit issued only when no booking failed; with
            ' one or more failures neither happens.
            If failed = 0 Then
                If PalettenManager IsNot Nothing Then
                    PalettenManager.ExecuteBeforeOL()
                    PalettenManager.ExecuteAfterOL()
                End If
                Man.MainDevice.GenericConnection.CommitTransaction()
                transactionOpen = False
            End If
        Catch ex As Exception
            Throw
        Finally
            If transactionOpen Then Man.MainDevice.GenericConnection.RollbackTransaction()
        End Try

    End Sub

    ''' <summary>
    ''' Creates at most one withdrawal per article, variant and bin, using the stock position that
    ''' LagerHelper returns for that bin, then attaches that bin's pallets.
    ''' </summary>
    Private Sub prepareBestandEntnahme(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer)

        ' GetLagerplatzBuchungen adds an empty list for a new key, so the Add further down fills
        ' that same list.
        If _lagerplatzBuchungenEntnahme.GetLagerplatzBuchungen(artikel, auspraegungId, platzId).Count > 0 Then
            Return
        End If

        Dim ah As ArtikelHelperOL = _artikelHelpers.GetArtikelHelper(artikel, auspraegungId)
        Dim lagerposBestand As LagerPositionWithArtikel = belnetor.OfficeLine.Integration.LagerHelper.GetLagerPosBestand(Man, ah, platzId)

        Dim lagerplatzBuhung As belnetorLagerplatzBuchung = Nothing
        lagerplatzBuhung = belnetor.OfficeLine.Integration.LagerHelper.CreateLagerPlatzBuchung(Man, ah, lagerposBestand, LAGERBEWEGUNGSART_ENTNAHME, "", platzId, 0)
        _lagerplatzBuchungenEntnahme.GetLagerplatzBuchungen(artikel, auspraegungId, platzId).Add(lagerplatzBuhung)

        prepareBestandEntnahmePaletten(lagerplatzBuhung)
    End Sub

    ''' <summary>
    ''' Attaches to the withdrawal every in-stock pallet position on the booking's source bin that
    ''' holds the same article and variant with a positive base quantity, while the Entnahme
    ''' behaviour is active.
    ''' </summary>
    Private Sub prepareBestandEntnahmePaletten(ByVal lagerPlatzBuhung As belnetorLagerplatzBuchung)
        If PalettenManager Is Nothing Then
            Return
        End If

        Dim behPushed As Boolean = False
        Try
            PalettenManager.PushBehaviorConfig(_behConfigEntnahme)
            behPushed = True

            Dim sql As New StringBuilder
            ' The query reads with readuncommitted and filters on istInBestand = -1, the stored
            ' form of True.
            sql.Append("select p.Versandeinheit, p.BelegJahr, pp.StId from abaPaletten p with (readuncommitted) ")
            sql.Append(" inner join abaPalettenPos pp with (readuncommitted)")
            sql.Append(" " & vbTab & "on p.Mandant = pp.Mandant")
            sql.Append(" " & vbTab & "and p.Versandeinheit = pp.Versandeinheit")
            sql.Append(" " & vbTab & "and p.Belegjahr = pp.Belegjahr")
            sql.AppendFormat(" where p.Mandant = {0} AND p.istInBestand = -1 AND p.LagerplatzID = {1}", Man.Id, lagerPlatzBuhung.HerkunftsLagerPlatz.PlatzHandle)
            sql.AppendFormat(" and pp.Artikelnummer = {0} and pp.AuspraegungId = {1} and pp.MengeBasis > 0", SqlStrings.ToSqlString(lagerPlatzBuhung.Artikelnummer), lagerPlatzBuhung.AuspraegungsHandle)

            Using reader As IGenericReader = Man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)
                While reader.Read
                    Dim pal As IPalette = PalettenManager.GetPalette(ConversionHelper.ToString(reader("Versandeinheit")), ConversionHelper.ToInt16(reader("BelegJahr")))

                    Dim palpos As IPalettePosition
                    palpos = pal.Positionen.FirstOrDefault(Function(x) x.StID = ConversionHelper.ToInt32(reader("StId")))

                    ' When the withdrawal carries no quantity, the pallet position is set to an
                    ' empty LagerPosition and its master data stored instead of being attached.
                    If lagerPlatzBuhung.MengeBasis <> 0 Then
                        PalettenManager.AddPalette(palpos, palpos.ToLagerPosition, palpos.Collis, Nothing, lagerPlatzBuhung, 0)
                    Else
                        palpos.SetMenge(New LagerPosition, Nothing)
                        PalettenManager.SetStammdatenPalettePos(palpos)
                    End If


                    ' Only pallets with several positions are recorded; PalKeysCache.Add ignores a
                    ' pallet that is already listed.
                    If pal.Positionen.Count > 1 Then
                        _palKeysEntnahmeMischpaletten.Add(New PalKey(palpos.Versandeinheit, palpos.Belegjahr))
                    End If
                End While
            End Using
        Catch ex As Exception
            Throw
        Finally
            ' The pop runs only after a successful push, so the manager's configuration stack
            ' stays balanced when the query fails.
            If behPushed Then PalettenManager.PopBehaviorConfig()
        End Try

    End Sub

    ''' <summary>
    ''' For every recorded mixed pallet, each position with positive quantity gets its withdrawal
    ''' through prepareEntnahmePalettenPosition, including articles, variants or bins that no
    ''' document position names.
    ''' </summary>
    Private Sub prepareEntnahmeMischpalettenNichtGescanntePalettenPos()

        PalettenManager.PushBehaviorConfig(_behConfigEntnahme)
        For Each key As PalKey In _palKeysEntnahmeMischpaletten
            Dim pal As IPalette = PalettenManager.GetPalette(key.Versandeinheit, key.BelegJahr)

            For Each palpos As IPalettePosition In pal.Positionen.Where(Function(x) x.MengeBasis > 0)
                prepareEntnahmePalettenPosition(palpos)
            Next
        Next
        PalettenManager.PopBehaviorConfig()

    End Sub


    ''' <summary>
    ''' Does nothing without a pallet manager or for positions with zero or negative base quantity.
    ''' </summary>
    Private Sub prepareEntnahmePalettenPosition(ByVal palPos As IPalettePosition)
        If PalettenManager Is Nothing OrElse palPos.MengeBasis <= 0 Then
            Return
        End If


        Dim ah As ArtikelHelperOL = _artikelHelpers.GetArtikelHelper(palPos.Artikelnummer, palPos.AuspraegungID)
        Dim lagerPlatzBuchung As belnetorLagerplatzBuchung = addOrGetEntnahmeLagerBuchung(palPos.Artikelnummer, palPos.AuspraegungID, palPos.ToLagerPosition)
        ' Nothing means the bin has no stock left and no earlier withdrawal exists, so the
        ' position is emptied rather than attached.
        If lagerPlatzBuchung Is Nothing Then
            palPos.SetMenge(New LagerPosition, Nothing)
            PalettenManager.SetStammdatenPalettePos(palPos)
        Else
            PalettenManager.AddPalette(palPos, palPos.ToLagerPosition, palPos.Collis, Nothing, lagerPlatzBuchung, 0)
        End If
    End Sub

    ''' <summary>
    ''' Plans the withdrawal of one pallet position, capped at the stock still left in the cache;
    ''' e.g. stock 10 and a position of 15 withdraws 10 and leaves 0, and a later call for that key
    ''' then just returns the existing booking without adding quantity.
    ''' </summary>
    Private Function addOrGetEntnahmeLagerBuchung(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal lagerPos As LagerPosition) As belnetorLagerplatzBuchung
        Dim ah As ArtikelHelperOL = _artikelHelpers.GetArtikelHelper(artikel, auspraegungId)
        Dim buchungen As List(Of belnetorLagerplatzBuchung) = _lagerplatzBuchungenEntnahme.GetLagerplatzBuchungen(artikel, auspraegungId, lagerPos.PlatzHandle)
        Dim lagerplatzBuhung As belnetorLagerplatzBuchung = Nothing
        Dim lagerPosToEntn As LagerPosition = lagerPos.Clone
        ' Quantity in stock units is recomputed from the base quantity through the article helper.
        lagerPosToEntn.Menge = ah.GetMenge(lagerPos.MengeBasis, ArtikelMengenart.Lagereinheit)

        ' This snapshot is reduced by each planned withdrawal below, passing whether the article's
        ' Chargenpflicht is OhneBestand.
        Dim lagerPosBestand As LagerPositionWithArtikel = _lagerBestandCache.GetLagerPostionBestand(Man, ah, lagerPos.PlatzHandle)

        ' With no stock left, the first existing booking is returned unchanged, or Nothing when
        ' there is none.
        If lagerPosBestand.MengeBasis = 0 Then
            If buchungen.Count > 0 Then
                Return buchungen(0)
            End If

            Return Nothing
        End If

        ' When the position holds more than the remaining stock, the stock position itself is
        ' taken as the amount to withdraw.
        If lagerPosBestand.MengeBasis < lagerPosToEntn.MengeBasis Then
            lagerPosToEntn = lagerPosBestand.Clone
        End If

        'Buchung erstellen
        If _zusammenfassen And buchungen.Count > 0 Then
            ' Base and stock-unit quantities are added to the first booking, and its LagerPosition
            ' merges the new amount.
            lagerplatzBuhung = buchungen(0) 'Zusammenfassen
            lagerPosToEntn.Menge = ah.GetMenge(lagerPosToEntn.MengeBasis, ArtikelMengenart.Lagereinheit)
            lagerplatzBuhung.MengeBasis += lagerPosToEntn.MengeBasis
            lagerplatzBuhung.MengeLager += lagerPosToEntn.Menge
            ' ...muss als Nachprüfung erneut Zusammengefasst werden
            lagerplatzBuhung.LagerPosition.Merge(lagerPosToEntn)
        Else

            ' A withdrawal names the bin as source and 0 as target; addZugangLagerBuchung passes
            ' them the other way round.
            lagerplatzBuhung = belnetor.OfficeLine.Integration.LagerHelper.CreateLagerPlatzBuchung(Man, ah, lagerPosToEntn, LAGERBEWEGUNGSART_ENTNAHME, "", lagerPos.PlatzHandle, 0)

            buchungen.Add(lagerplatzBuhung)

        End If

        'Bestand anpassen
        lagerPosBestand.Substruct(lagerPosToEntn, ah.Chargenpflicht = belnetor.Shared.FromSage.ArtikelChargenPflicht.OhneBestand)
        Return lagerplatzBuhung
    End Function

    ''' <summary>
    ''' Plans a receipt for one reference quantity with no stock cap; with _zusammenfassen it is
    ''' added to the first booking for the key, and Menge on the passed position is recomputed from
    ''' its base quantity.
    ''' </summary>
    Private Function addZugangLagerBuchung(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal lagerPos As LagerPosition) As belnetorLagerplatzBuchung
        Dim ah As ArtikelHelperOL = _artikelHelpers.GetArtikelHelper(artikel, auspraegungId)
        Dim buchungen As List(Of belnetorLagerplatzBuchung) = _lagerplatzBuchungenZugang.GetLagerplatzBuchungen(artikel, auspraegungId, lagerPos.PlatzHandle)
        Dim lagerplatzBuhung As belnetorLagerplatzBuchung = Nothing

        If _zusammenfassen And buchungen.Count > 0 Then
            lagerplatzBuhung = buchungen(0)
            lagerPos.Menge = ah.GetMenge(lagerPos.MengeBasis, ArtikelMengenart.Lagereinheit)
            lagerplatzBuhung.MengeBasis += lagerPos.MengeBasis
            lagerplatzBuhung.MengeLager += lagerPos.Menge

        Else
            ' The bin is the target of the receipt and 0 the source.
            lagerplatzBuhung = belnetor.OfficeLine.Integration.LagerHelper.CreateLagerPlatzBuchung(Man, ah, lagerPos, LAGERBEWEGUNGSART_ZUGANG, "", 0, lagerPos.PlatzHandle)

            buchungen.Add(lagerplatzBuhung)
        End If

        Return lagerplatzBuhung
    End Function

    ''' <summary>
    ''' One receipt call is made per reference, with that reference's quantity on the position's
    ''' bin, and the pallets scanned for that reference are attached to the returned booking.
    ''' </summary>
    Private Sub prepareZugang(ByVal mdePos As MdeBelegPosition)
        For Each mdePosRef As MdePositionReferenz In mdePos.MdePosReferenzen
            Dim lagerplatzBuchung As belnetorLagerplatzBuchung = addZugangLagerBuchung(mdePos.Artikelnummer, mdePos.AuspraegungID, mdePosRef.ToLagerPositionWithArtikelnummer)
            addPalettenZugang(mdePosRef, lagerplatzBuchung)
        Next
    End Sub

    ''' <summary>
    ''' Attaches each pallet scanned for the reference to the receipt booking; a pallet still in
    ''' stock first has all its positions booked out once, so it is withdrawn before being received
    ''' again.
    ''' </summary>
    Private Sub addPalettenZugang(ByVal mdePosRef As MdePositionReferenz, ByVal lagerplatzBuchung As belnetorLagerplatzBuchung)


        If PalettenManager Is Nothing Then
            Return
        End If

        PalettenManager.PushBehaviorConfig(_behConfigZugang)


        For Each refMdePal As MdePositionRefPal In mdePosRef.MdePosRefPaletten()
            Dim rPal As IPalette = PalettenManager.GetPalette(refMdePal.Versandeinheit, refMdePal.Belegjahr)

            Dim refPalKey As New PalKey(rPal.Versandeinheit, rPal.Belegjahr)


            'EntnahmeBuchung hinzufügen wenn Pal sich in bestand befindet und entnahme hinzugefügt werden Muss
            If rPal.IstInBestand And Not _palKeysEntnahmeBeforeZugang.Contains(refPalKey.ToString) Then

                ' Every position of the pallet goes through the withdrawal path, not just the one
                ' matching this reference.
                For Each palpos As IPalettePosition In rPal.Positionen()
                    prepareEntnahmePalettenPosition(palpos)
                Next
                If Not _palKeysEntnahmeBeforeZugang.Contains(refPalKey.ToString) Then
                    _palKeysEntnahmeBeforeZugang.Add(refPalKey)
                End If

            End If



            'hat gescannte Pal Position
            Dim rPalPos As IPalettePosition = Nothing
            ' A StID above 0 identifies the scanned pallet position; otherwise, or when it is not
            ' found, the first position with the booking's article and variant is used, and with
            ' no match an ArgumentException carrying the reference text is thrown.
            If refMdePal.StID > 0 Then
                rPalPos = PalettenManager.GetPalettePos(refMdePal.Versandeinheit, refMdePal.Belegjahr, refMdePal.StID)
            End If

            If rPalPos Is Nothing Then
                rPalPos = rPal.Positionen.FirstOrDefault(Function(pos) pos.Artikelnummer = lagerplatzBuchung.Artikelnummer And pos.AuspraegungID = lagerplatzBuchung.AuspraegungsHandle)
                If rPalPos Is Nothing Then
                    Throw New ArgumentException(refMdePal.ToString)
                End If
            End If

            ' The pallet is attached with the reference's quantity rather than the pallet
            ' position's own.
            PalettenManager.AddPalette(rPalPos, mdePosRef.ToLagerPos, rPalPos.Collis, Nothing, lagerplatzBuchung, 0)

        Next

        PalettenManager.PopBehaviorConfig()
    End Sub


    ''' <summary>
    ''' Creates one ArtikelHelperOL per article and variant on first request and returns that same
    ''' instance for the rest of the run; article "A1" with variant 3 gives the key "A1:3".
    ''' </summary>
    Private Class ArtikelHelperCache

        Private _man As Mandant
        Private _cache As Dictionary(Of String, ArtikelHelperOL)

        Sub New(ByVal man As Mandant)
            _cache = New Dictionary(Of String, ArtikelHelperOL)
            _man = man
        End Sub

        Public Shared Function GetKey(ByVal artikel As String, ByVal auspraegung As Integer) As String
            Return String.Format("{0}:{1}", artikel, auspraegung)
        End Function

        Public Function GetArtikelHelper(ByVal artikel As String, ByVal auspraegungId As Integer) As ArtikelHelperOL

            Dim key As String = GetKey(artikel, auspraegungId)
            If _cache.ContainsKey(key) Then
                Return _cache.Item(key)
            Else
                Dim ah As New ArtikelHelperOL(_man, artikel, auspraegungId, Nothing)
                _cache.Add(key, ah)
                Return ah
            End If
        End Function

    End Class

    ''' <summary>
    ''' Dictionary of booking lists in which GetLagerplatzBuchungen never returns Nothing, because
    ''' it first inserts an empty list for an unknown key; Contains checks a key without inserting
    ''' anything.
    ''' </summary>
    Private Class LagerbuchungenCache
        Inherits Dictionary(Of String, List(Of belnetorLagerplatzBuchung))

        Public Shared Function GetKey(ByVal artikel As String, ByVal auspraegung As Integer, ByVal platzId As Integer) As String
            Return String.Format("{0}:{1}:{2}", artikel, auspraegung, platzId)
        End Function

        Public Function GetLagerplatzBuchungen(ByVal artikel As String, ByVal auspraegung As Integer, ByVal platzId As Integer) As List(Of belnetorLagerplatzBuchung)

            Dim key As String = GetKey(artikel, auspraegung, platzId)
            If ContainsKey(key) Then
                Return Item(key)
            Else
                Dim Buchungen As New List(Of belnetorLagerplatzBuchung)
                Add(key, Buchungen)
                Return Item(key)
            End If
        End Function
        Public Overloads Function Contains(ByVal artikel As String, ByVal auspraegungId As Integer, ByVal platzId As Integer) As Boolean
            Return MyBase.ContainsKey(GetKey(artikel, auspraegungId, platzId))
        End Function


    End Class


    ''' <summary>
    ''' Loads the stock for an article, variant and bin on first request and afterwards returns the
    ''' same object, so reductions made while planning withdrawals persist across calls.
    ''' </summary>
    Private Class LagerPositionenBestandCache
        Private _cache As Dictionary(Of String, LagerPositionWithArtikel)
        Public Sub New()
            _cache = New Dictionary(Of String, LagerPositionWithArtikel)
        End Sub

        Public Shared Function GetKey(ByVal artikel As String, ByVal auspraegung As Integer, ByVal platzId As Integer) As String
            Return String.Format("{0}:{1}:{2}", artikel, auspraegung, platzId)
        End Function

        Public Function GetLagerPostionBestand(ByVal man As Mandant, ByVal artikelHelper As ArtikelHelperOL, ByVal platzId As Integer) As LagerPositionWithArtikel

            Dim key As String = GetKey(artikelHelper.Artikelnummer, artikelHelper.AuspraegungId, platzId)
            If _cache.ContainsKey(key) Then
                Return _cache.Item(key)
            Else
                Dim lp As LagerPositionWithArtikel = belnetor.OfficeLine.Integration.LagerHelper.GetLagerPosBestand(man, artikelHelper, platzId)
                _cache.Add(key, lp)
                Return _cache.Item(key)
            End If
        End Function
    End Class

    ''' <summary>
    ''' Identifies a pallet by Versandeinheit and Belegjahr; its ToString form, e.g. "V1:5", is the
    ''' key used by PalKeysCache and by the Contains checks.
    ''' </summary>
    Private Class PalKey

        Public ReadOnly Property Versandeinheit() As String
            Get
                Return _versandeinheit
            End Get
        End Property
        Private _versandeinheit As String

        Public ReadOnly Property BelegJahr() As Short
            Get
                Return _belegJahr
            End Get
        End Property
        Private _belegJahr As Short


        Sub New(ByVal versandeinheit As String, ByVal belegJahr As Short)
            _versandeinheit = versandeinheit
            _belegJahr = belegJahr
        End Sub
        Overrides Function ToString() As String
            Return String.Format("{0}:{1}", _versandeinheit, _belegJahr)
        End Function

    End Class

    ''' <summary>
    ''' Keyed by PalKey.ToString, keeping each pallet once in the order first added; Add silently
    ''' ignores a key that is already present.
    ''' </summary>
    Private Class PalKeysCache
        Inherits KeyedCollection(Of String, PalKey)

        Protected Overrides Function GetKeyForItem(item As PalKey) As String
            Return item.ToString
        End Function
        Public Overloads Sub Add(ByVal palKey As PalKey)
            If MyBase.Contains(palKey.ToString) Then
                Return
            End If

            MyBase.Add(palKey)
        End Sub

    End Class

End Class
