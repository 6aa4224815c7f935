' Builds and books the automatic overall completion reporting for a production order. Prepare
' loads or accepts the order, asks GesamtRMData for its unhandled completion quantities grouped by
' month, and for each month collects material Rueckmeldungen, an optional completion Rueckmeldung
' and a GesamtRueckmeldung, walking into sub-assembly orders first when configured. Execute then
' saves the collected Rueckmeldungen and runs the GesamtRueckmeldungen inside one database
' transaction, gathering failures into the shared Errors collection. Prepare may be called once
' per instance and must come before Execute.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.Sage100.Integration.Standort
Imports Renlarex.OfficeLine.Pps.Tool

Public Class GesamtFM


    Private _errors As ApplicationStateInfo
    Private _config As RetrogradConfigGesamtRM
    ''' <summary>
    ''' Rueckmeldungen collected by Prepare, in the order Execute saves them.
    ''' </summary>
    Private _rms As List(Of Rueckmeldung)
    ''' <summary>
    ''' Stays Nothing until Prepare runs; then holds one GesamtRueckmeldung per processed order and
    ''' month.
    ''' </summary>
    Private _ppsGesamtRms As List(Of GesamtRueckmeldung)
    ''' <summary>
    ''' Set once by Prepare; a non-Nothing value marks Prepare as already done.
    ''' </summary>
    Private _faBeleg As Beleg
    Private _man As Mandant

    ''' <summary>
    ''' Created lazily so that Execute and the helpers building articles and GesamtRueckmeldungen
    ''' share one collection.
    ''' </summary>
    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property

    Public ReadOnly Property Config As RetrogradConfigGesamtRM
        Get
            Return _config
        End Get
    End Property

    Public ReadOnly Property Rueckmeldungen As List(Of Rueckmeldung)
        Get
            If _rms Is Nothing Then
                _rms = New List(Of Rueckmeldung)
            End If

            Return _rms
        End Get
    End Property

    Public ReadOnly Property PpsGesamtRms As List(Of GesamtRueckmeldung)
        Get
            Return _ppsGesamtRms
        End Get
    End Property

    Public ReadOnly Property FaBeleg As Beleg
        Get
            Return _faBeleg
        End Get
    End Property

    Public Sub New(ByVal man As Mandant, ByVal config As RetrogradConfigGesamtRM)
        _man = man
        _config = config
    End Sub

    Public Sub Execute()

        Dim hasTransaction = False

        Try

            ' VB Or evaluates both sides, so Execute before Prepare fails on the Nothing list and
            ' ends in the Catch block instead of returning.
            If Rueckmeldungen.Count = 0 Or _ppsGesamtRms.Count = 0 Then
                Return
            End If

            _man.MainDevice.GenericConnection.BeginTransaction()
            hasTransaction = True

            ' A failed save only copies its errors; the loop continues and the transaction is
            ' still committed.
            For Each rm In Rueckmeldungen
                If rm.Save(False, True, False) = False Then
                    rm.Errors.CopyTo(Errors)
                End If
            Next

            ' GesamtRueckmeldungen run only after every Rueckmeldung has been saved, inside the
            ' same transaction.
            For Each psRm In PpsGesamtRms
                psRm.Execute(False)
                If psRm.Errors.Count > 0 Then
                    psRm.Errors.CopyTo(Errors)
                End If
            Next


            If hasTransaction Then
                _man.MainDevice.GenericConnection.CommitTransaction()
            End If

            ' Cleared after the commit so that Finally rolls back only when an exception left the
            ' transaction open.
            hasTransaction = False

        Catch ex As Exception
            ' Exceptions are logged into Errors rather than rethrown, so callers must inspect
            ' Errors to detect failure.
            LogError(ex, Errors)
        Finally
            If hasTransaction Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
            End If
        End Try
    End Sub

    Public Sub Prepare(ByVal belId As Integer, ByVal mengeLager As Decimal)
        Dim faBeleg As New Beleg(_man)
        ' Load receives the sub-assembly setting; a failed load is turned into an exception
        ' carrying the Beleg's error summary.
        If faBeleg.Load(belId, Config.PpsRueckmeldungenUnterbaugruppen) = False Then
            Throw New OfficeLineException(faBeleg.Errors.GetDescriptionSummary)
        End If
        Prepare(faBeleg, mengeLager)
    End Sub

    Public Sub Prepare(ByVal faBeleg As Beleg, ByVal mengeLager As Decimal)
        If _faBeleg IsNot Nothing Then
            Throw New InvalidOperationException("Prepare already called")
        End If
        If faBeleg Is Nothing Then
            Throw New ArgumentNullException("FertigungsAuftrag")
        End If
        ' Unhandled completion quantities keyed by month; each month gets its own Rueckmeldungen
        ' and its own booking date.
        Dim lager = GesamtRMData.GetUnhandledFms(_man, faBeleg, _config)
        ' Assigned only after GetUnhandledFms returns, so an exception there leaves Prepare
        ' callable again.
        _faBeleg = faBeleg
        _ppsGesamtRms = New List(Of GesamtRueckmeldung)
        For Each monat In lager.Keys
            Dim lagerPos = lager(monat)
            prepareRueckmeldungen(faBeleg, monat, lagerPos)
        Next
    End Sub

    Private Function getGesamtRueckmeldung(ByVal faBeleg As Beleg, ByVal lagerPos As GesamtFMLagerPos, ByVal datum As Date) As GesamtRueckmeldung
        Dim art = New ArtikelHelperOL(_man, faBeleg.Artikelnummer, faBeleg.AuspraegungsHandle, Errors)
        ' Returns Nothing when no GesamtRueckmeldung can be built; the shared Errors collection is
        ' handed in.
        Dim gesamtFm = PPSIntegration.PPSGesamtfertigmeldung(_man, faBeleg.BelegHandle, lagerPos, Errors, Config.PpsRueckmeldungenUnterbaugruppen, 0)
        If gesamtFm Is Nothing Then
            Return Nothing
        End If

        ' Material is not booked by the GesamtRueckmeldung; material quantities go through the
        ' separate Rueckmeldungen built in prepareRueckmeldungMA.
        gesamtFm.AutomatischBuchenMaterial = False
        gesamtFm.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.Keine
        gesamtFm.AutomatischBuchenArbeitsplatz = Config.BookAGPositionen(faBeleg)
        gesamtFm.DatumGesamtfertigmeldung = datum
        Return gesamtFm
    End Function

    Private Sub prepareRueckmeldungen(ByVal faBeleg As Beleg, ByVal monat As Integer, ByVal lagerPos As GesamtFMLagerPos)

        ' The date is derived from the month key, so all Rueckmeldungen of one month share it.
        Dim datum = GesamtRMData.GetGesamtFmDatum(_man, faBeleg, _config, monat)

        If faBeleg.IstAktiv = False Then
            Return
        End If

        ' Sub-assembly orders are handled first, so their entries precede the parent's in both
        ' lists and are saved or executed before it.
        If Config.PpsRueckmeldungenUnterbaugruppen Then
            For Each subBeleg In faBeleg.Belege
                ' Each sub-order gets its own quantity scaled from the parent's month quantity,
                ' then recurses with the same month.
                Dim subMengeLager = getMengeLagerUnterbaugruppen(faBeleg, subBeleg, lagerPos.Menge)
                Dim SubFaLagerPos = GesamtRMData.GetNewLagerPos(subBeleg, subBeleg.ArtikelHelperOL(_man), subMengeLager)
                prepareRueckmeldungen(subBeleg, monat, SubFaLagerPos)
            Next
        End If

        ' Only resource positions produce material Rueckmeldungen; positions rejected by
        ' prepareRueckmeldungMA are skipped.
        For Each position In faBeleg.Positionen.Where(Function(x) x.PositionType = PositionstypBelegposition.Ressource)
            Dim rmPosition = prepareRueckmeldungMA(faBeleg, position, lagerPos, datum)
            If rmPosition Is Nothing Then
                Continue For
            End If
            rmPosition.SetRueckmeldungArt(_man, RueckmeldungArt.Auto)
            Rueckmeldungen.Add(rmPosition)
        Next
        If Config.MitFertigMeldung Then
            Dim rmFertigmeldung = prepareRueckmeldungFM(faBeleg, lagerPos, datum)
            If rmFertigmeldung IsNot Nothing Then
                rmFertigmeldung.SetRueckmeldungArt(_man, RueckmeldungArt.Auto)

                Rueckmeldungen.Add(rmFertigmeldung)
            End If
        End If

        Dim gesamtRm = getGesamtRueckmeldung(faBeleg, lagerPos, datum)
        If gesamtRm IsNot Nothing Then
            _ppsGesamtRms.Add(gesamtRm)
        End If

    End Sub

    Private Function prepareRueckmeldungMA(ByVal beleg As Beleg, ByVal pos As BelegPosition, ByVal lagerPos As GesamtFMLagerPos, ByVal datum As Date) As Rueckmeldung
        ' Positions of type IT, one-time quantities already booked and positions the config
        ' excludes produce no Rueckmeldung.
        If pos.Materialteileart = "IT" Then
            Return Nothing
        ElseIf CBool2(pos.IstEinmalmenge) And pos.IstMenge > 0 Then
            Return Nothing
        ElseIf Me._config.BookMaPosition(beleg, pos) = False Then
            Return Nothing
        Else
            Dim rm = New Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung()
            rm.Init(_man)


            rm.RueckmeldungTyp = Renlarex.OfficeLine.Data.ArbeitsGangTyp.Materiale
            rm.BelegHandle = pos.BelegHandle
            rm.BelegPositionsHandle = pos.BelegPositionsHandle
            rm.Artikelnummer = pos.RessourceNummer
            rm.AuspraegungsHandle = pos.AuspraegungsHandle
            rm.DatumZeitStart = datum
            rm.DatumZeitEnde = datum
            rm.LagerplatzHandle = pos.PlatzHandle
            rm.MandantenJahr = ManJahr

            ' Quantity is computed only for a positive production quantity, which also keeps the
            ' proportional division below from dividing by zero.
            If beleg.Fertigungsmenge > 0 Then
                If Config.MaterialZeitBuchungsArt = GesamtRueckmeldung.MaterialZeitBuchungsArten.Einmal Then
                    rm.Menge = pos.Fertigungsmenge
                ElseIf Config.MaterialZeitBuchungsArt = GesamtRueckmeldung.MaterialZeitBuchungsArten.Standard Then
                    ' Mit Rest die noch nicht gebucht wurde
                    rm.Menge = Sollmenge(pos.Menge, lagerPos.Menge + beleg.IstMenge, pos.Umrechnungsfaktor, CBool2(pos.IstEinmalmenge))
                    ' Standard books the target for this quantity plus what is already reported,
                    ' minus what the position has already booked beyond the target of the
                    ' still-open remainder; a negative result is clamped to zero.
                    rm.Menge -= (pos.IstMenge - Sollmenge(pos.Menge, beleg.Fertigungsmenge - beleg.IstMenge - lagerPos.Menge, pos.Umrechnungsfaktor, CBool2(pos.IstEinmalmenge)))

                    If rm.Menge < 0 Then
                        rm.Menge = 0
                    End If
                Else
                    ' Proportional share: target 20, month quantity 5, production quantity 10
                    ' gives 20 * 5 / 10 = 10.
                    rm.Menge = pos.Sollmenge * lagerPos.Menge / beleg.Fertigungsmenge
                End If

                ' Rounded to the position's quantity decimals before the zero check, so amounts
                ' that round away are dropped.
                rm.Menge = RoundFix(rm.Menge, pos.MengeNks, 1)

            End If

            ' A zero quantity yields no Rueckmeldung at all.
            If rm.Menge = 0 Then
                Return Nothing
            End If

            rm.IstEnde = _config.MitFertigungsauftragBeenden

            Return rm
        End If
    End Function

    Private Function prepareRueckmeldungFM(ByVal beleg As Beleg, ByVal lagerPos As GesamtFMLagerPos, ByVal datum As Date) As Rueckmeldung
        If Not beleg.IstAktiv Then
            Return Nothing
        ElseIf Config.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.Keine Then
            Return Nothing
        End If

        Dim rm = New Rueckmeldung()
        rm.Init(_man)

        rm.RueckmeldungTyp = ArbeitsGangTyp.Beleg
        rm.BelegHandle = beleg.BelegHandle
        rm.DatumZeitStart = datum
        rm.DatumZeitEnde = rm.DatumZeitStart
        rm.IstEnde = Config.MitFertigungsauftragBeenden
        rm.LagerplatzHandle = beleg.PlatzHandle
        rm.AuspraegungsHandle = beleg.AuspraegungsHandle
        rm.Artikelnummer = beleg.Artikelnummer

        rm.MandantenJahr = ManJahr

        Select Case _config.MaterialZeitBuchungsArt
            Case GesamtRueckmeldung.MaterialZeitBuchungsArten.Einmal
                ' Einmal books the full production quantity only while nothing has been reported
                ' yet; afterwards it books zero.
                If beleg.IstMenge <> 0 Then
                    rm.Menge = 0
                    rm.MengeGut = 0 'z.B. Reklamationen
                Else
                    rm.Menge = beleg.Fertigungsmenge
                    rm.MengeGut = rm.Menge
                End If
            Case GesamtRueckmeldung.MaterialZeitBuchungsArten.Standard
                'nur die Menge buchen, die noch nicht gebucht wurde
                rm.Menge = beleg.Fertigungsmenge - beleg.IstMenge

                If rm.Menge < 0 Then
                    rm.Menge = 0
                End If

                rm.MengeGut = rm.Menge 'z.B. Reklamationen
            Case Else
                ' Any other booking mode books exactly the month's completion quantity.
                rm.Menge = lagerPos.Menge
                rm.MengeGut = lagerPos.Menge 'z.B. Reklamationen
        End Select

        ' Rounded to the article's storage decimals looked up in ELBELORArtikel, with 0 as the
        ' fallback; MengeGut follows the rounded value.
        rm.Menge = Renlarex.OfficeLine.Shared.Mathematic.Round(rm.Menge, _man.MainDevice.Lookup.GetInt16("DezimalstellenLager", "ELBELORArtikel", "Mandant = " & _man.Id & " AND Artikelnummer = " & Renlarex.Core.Tools.SqlStrings.ToSqlString(beleg.Artikelnummer), 0))
        rm.MengeGut = rm.Menge
        rm.Lagerplaetze = New LagerPositionCollection
        ' One storage entry on the order's location receives the finished quantity.
        rm.Lagerplaetze.Add(New LagerPosition With {.PlatzHandle = rm.LagerplatzHandle})


        ' Flags the Rueckmeldung as created by this overall completion run.
        rm.UserProperties(_man)("USER_IstVerwendetInGesamtFM").Value = True

        Return rm
    End Function

    Private Function getMengeLagerUnterbaugruppen(ByVal faBeleg As Beleg, ByVal subFaBeleg As Beleg, ByVal istMengeLager As Decimal) As Decimal
        Dim menge As Decimal

        menge = 0

        ' And binds tighter than Or: setting 0 always qualifies, setting 1 only while the
        ' sub-order is not fully reported; anything else returns 0.
        If Config.PpsRueckmeldungenUnterbaugruppen = 0 Or
        Config.PpsRueckmeldungenUnterbaugruppen = 1 And subFaBeleg.IstMenge < subFaBeleg.Fertigungsmenge Then
            If subFaBeleg.Sollmenge <> 0 And faBeleg.Fertigungsmenge <> 0 Then
                ' Example: sub-order quantity 20, parent month quantity 5, parent production
                ' quantity 10 gives 20 * 5 / 10 = 10.
                menge = (subFaBeleg.Fertigungsmenge * istMengeLager) / faBeleg.Fertigungsmenge
            End If

            ' Standard replaces the proportional value with the sub-order's remaining quantity,
            ' e.g. 20 - 12 = 8.
            If Config.MaterialZeitBuchungsArt = GesamtRueckmeldung.MaterialZeitBuchungsArten.Standard Then
                menge = subFaBeleg.Fertigungsmenge - subFaBeleg.IstMenge
            End If

            If menge <= 0 Then
                menge = 0
            End If

            ' Rounded to the sub-article's storage decimals from ELBELORArtikel, with 0 as the
            ' fallback.
            menge = RoundFix(menge, _man.MainDevice.Lookup.GetInt16("DezimalstellenLager", "ELBELORArtikel", String.Format("Mandant = {0} AND Artikelnummer = {1}", _man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(subFaBeleg.Artikelnummer)), 0), 2)
            Return menge
        End If
        Return 0
    End Function

End Class
