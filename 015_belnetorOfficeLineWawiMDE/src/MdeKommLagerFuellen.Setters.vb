' Part of the MdeKommLagerFuellen class that copies storage-slot stock into a temporary table,
' keeps the target location fields consistent, resolves the MDE document type and stock movement
' type, and deletes target (Soll) documents. The target setters share the fields _zielStandort,
' _zielKommissionierzone, _ziellager, _ziellagerplatz and _zielLagerplatzId. Each setter
' overwrites one level and clears or re-derives the others, so only one way of addressing the
' target is active at a time. DeleteSollbelege reads these fields to choose its query filter. It
' reports progress through the MeterInit, MeterUpdate and MeterRemove events and collects messages
' in Errors.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Reflection

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.BelegBasic
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Integration

Partial Public Class MdeKommLagerFuellen
    Implements IDisposable

#Region "Private Sub AddLpBestandRecord(ByVal rs As Renlarex.OfficeLine.Data.IGenericRecordset)"
    ''' <summary>
    ''' Takes the current row of rs (stock of one article variant on one slot) and writes one row
    ''' into abaTmpMdeKommissionierlagerFuellenBestand, tagged with ConnID and the client id.
    ''' Exceptions are not passed to the caller; they are logged into Errors, so callers must check
    ''' Errors to notice a missing row.
    ''' </summary>
    Private Sub AddLpBestandRecord(ByVal rs As IGenericRecordset)
        Dim _rs As IGenericRecordset = Nothing
        Try

            ' ermittelte Einträge im Lagerplatzbestand mit dem akt. Stand übernehmen
            Dim _artHelper As ArtikelHelperOL
            Dim _artikelnummer As String = ConversionHelper.ToString(rs("Artikelnummer"))

            ' Inside this branch ArtikelTestAktiv is True, so the assertion always fails and stops
            ' a debug build when the configured test article is processed.
            If ArtikelTestAktiv AndAlso String.Equals(_artikelnummer, ArtikelnummerTest, StringComparison.InvariantCultureIgnoreCase) Then

                Debug.Assert(Not ArtikelTestAktiv, "Test aktiv.", "Methode: '{0}'  (Artikelnummer: '{1}')", MethodBase.GetCurrentMethod().Name, ArtikelnummerTest)

            End If

            ' The helper supplies the unit conversion and decimal places used below. If it reports
            ' errors, the throw skips writing the row and lands in the Catch, which logs it.
            _artHelper = GetArtikelHelperOl(_artikelnummer, rs.GetInt32("AuspraegungId"))

            If _artHelper.Errors.NumberOfErrors > 0 Then

                Throw New OfficeLineException(_artHelper.Errors.GetDescriptionSummary())

            End If

            ' The condition 1=2 returns no rows; the recordset is opened only to get the table
            ' layout for AddNew.
            Dim sql As String = "SELECT * FROM abaTmpMdeKommissionierlagerFuellenBestand WHERE 1=2"
            _rs = _mandant.MainDevice.GenericConnection.OpenRecordset(sql, False)
            _rs.AddNew()

            ' laptopMenge collects reserved quantity and stays 0 when ChargeMitArtikelvarianten is
            ' False, so both stock values are then taken unchanged.
            Dim laptopMenge As Decimal
            Dim details As Decimal
            Dim paletteMenge As Decimal

            With _rs

                .Item("ConnID") = ConnID
                .Item("Mandant") = _mandant.Id
                .Item("PlatzID") = rs.GetInt32("PlatzID")
                .Item("Lagerkennung") = rs.GetString("Lagerkennung")
                .Item("Artikelnummer") = rs.GetString("Artikelnummer")
                .Item("AuspraegungID") = rs.GetInt32("AuspraegungID")
                paletteMenge = rs.GetDecimal("LagerplatzBestand")

                If ChargeMitArtikelvarianten Then

                    ' die ggfs reservierten Bestände des akt Platzes ermitteln

                    Using getReservierunsgBestand = SqlMdeKommLagerFuellen.GetChargenBestandFreigabeStatusNotAllowedSelectCommand(_mandant, rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"), rs.GetInt32("PlatzID"), FreigabeStatusZulaessigModusZiellager).ExecuteReader

                        ' Sums Menge over every row the command returns for this article, variant
                        ' and slot, i.e. stock whose release status is not allowed for the
                        ' target-storage mode.
                        While getReservierunsgBestand.Read

                            laptopMenge += getReservierunsgBestand.GetDecimal("Menge")

                        End While

                    End Using

                End If

                ' Slot stock minus reserved stock, e.g. 50 - 8 = 42. The result is not clamped and
                ' can become negative when the reservation exceeds the slot stock.
                .Item("BestandLager") = paletteMenge - laptopMenge
                ' The base-unit value is computed from the value just stored in the row, so both
                ' columns stay in step.
                .Item("BestandBasis") = _artHelper.GetMengeBasis(ConversionHelper.ToDecimal(.Item("BestandLager")), Renlarex.OfficeLine.Engine.ArtikelMengenart.Lagereinheit)

                ' Total stock gets the same deduction as the slot stock, followed by rounding down
                ' to whole packing units.
                details = rs.GetDecimal("GesamtBestand")

                ' Laptopbestand abziehen
                details -= laptopMenge

                ' Auf ein Vielfaches des Gebindefaktors abrunden
                If rs.GetDecimal("Gebindefaktor") <> 0 Then
                    ' Decimal.Remainder keeps the sign of the dividend, so values move toward
                    ' zero. For example, 47 - 5 = 42 with factor 10 gives 42 - 2 = 40, and -7 with
                    ' factor 5 gives -7 - (-2) = -5. A factor of 0 is skipped to avoid division by
                    ' zero.
                    details -= Decimal.Remainder(details, rs.GetDecimal("Gebindefaktor"))
                End If

                .Item("GesamtBestandLager") = details
                .Item("GesamtBestandBasis") = _artHelper.GetMengeBasis(ConversionHelper.ToDecimal(.Item("GesamtBestandLager")), Renlarex.OfficeLine.Engine.ArtikelMengenart.Lagereinheit)

                .Item("UmrechnungsFaktorLME") = _artHelper.UmrechnungsfaktorLME
                .Item("Basismengeneinheit") = _artHelper.Basismengeneinheit
                .Item("Lagermengeneinheit") = _artHelper.Lagermengeneinheit
                .Item("DezimalstellenBasis") = _artHelper.DezimalstellenBasis
                .Item("DezimalstellenLager") = _artHelper.DezimalstellenLager

                .Update()

            End With

            ' Setting _rs to Nothing after closing keeps the Finally block from closing it a
            ' second time.
            _rs.Close()
            _rs = Nothing

        Catch ex As Exception

            ' Logs the exception into Errors instead of rethrowing it.
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)

        Finally

            If _rs IsNot Nothing Then
                _rs.Close()
            End If

        End Try
    End Sub
#End Region ' Private Sub AddLpBestandRecord(rs as IGenericRecordset) 

#Region "Private Sub SetZielStandort(ByVal newValue As String)"
    ''' <summary>
    ''' Choosing a target location makes it the only target. Picking zone, storage, slot name and
    ''' slot id (0) are reset.
    ''' </summary>
    Private Sub SetZielStandort(ByVal newValue As String)

        ' neuen Wert übernehmen
        _zielStandort = newValue

        ' vorhandenen Wert entfernen
        _zielKommissionierzone = String.Empty
        _ziellager = String.Empty
        _ziellagerplatz = String.Empty
        _zielLagerplatzId = 0

    End Sub
#End Region ' Private Sub SetZielStandort(ByVal newValue As String)

#Region "Private Sub SetZielKommissionierzone(ByVal newValue As String)"
    ''' <summary>
    ''' Same pattern as SetZielStandort: the picking zone becomes the only target and location,
    ''' storage and slot are cleared.
    ''' </summary>
    Private Sub SetZielKommissionierzone(ByVal newValue As String)

        ' neuen Wert übernehmen
        _zielKommissionierzone = newValue

        ' vorhandenen Wert entfernen
        _zielStandort = String.Empty
        _ziellager = String.Empty
        _ziellagerplatz = String.Empty
        _zielLagerplatzId = 0

    End Sub
#End Region ' Private Sub SetZielKommissionierzone(ByVal newValue As String)

#Region "Private Sub SetZiellager(ByVal newLager As String)"
    ''' <summary>
    ''' Sets the target storage and clears the other levels, then tries to derive a slot from the
    ''' storage code. The slot id and short name stay empty unless the handle found is not
    ''' null/empty and differs from ZielLagerplatzId.
    ''' </summary>
    Private Sub SetZiellager(ByVal newLager As String)

        ' neuen Wert übernehmen
        _ziellager = newLager

        ' vorhandenen Wert entfernen
        _zielStandort = String.Empty
        _zielKommissionierzone = String.Empty
        _ziellagerplatz = String.Empty
        _zielLagerplatzId = 0

        Dim lagerplatzId As Integer = LagerHelper.GetLagerplatzHandle(_mandant, newLager)

        If lagerplatzId <> ZielLagerplatzId Then

            If Not Info.IsNullOrEmpty(lagerplatzId) Then

                _zielLagerplatzId = lagerplatzId
                _ziellagerplatz = LagerIntegration.GetLagerplatzKurzbezeichnung(_mandant, _zielLagerplatzId)

            End If

        End If

    End Sub
#End Region ' Private Sub SetZiellager(ByVal newLager As String)

#Region "Private Sub SetZiellagerplatzId(ByVal newlagerplatzid As Integer)"
    ''' <summary>
    ''' Sets the slot and its short name and clears location and picking zone. The storage is
    ''' derived from the slot, so slot and storage agree.
    ''' </summary>
    Private Sub SetZiellagerplatzId(ByVal newLagerplatzId As Integer)

        ' neuen Wert übernehmen
        _zielLagerplatzId = newLagerplatzId
        _ziellagerplatz = LagerIntegration.GetLagerplatzKurzbezeichnung(_mandant, _zielLagerplatzId)

        ' vorhandene Werte entfernen
        _zielStandort = String.Empty
        _zielKommissionierzone = String.Empty

        Dim currLagerkennung As String = LagerIntegration.Lagerplatz2Lagerkennung(_mandant, newLagerplatzId)

        ' Compared after trimming, so padded codes count as equal. If the slot has no storage
        ' code, the previous _ziellager is kept.
        If Trim(currLagerkennung) <> Trim(Ziellager) Then

            If Not String.IsNullOrEmpty(currLagerkennung) Then

                _ziellager = currLagerkennung

            End If

        End If

    End Sub
#End Region ' Private Sub SetZiellagerplatzId(ByVal newlagerplatzid As Integer)

#Region "Private Sub SetMdeBelegart(ByVal newValue As String)"
    ''' <summary>
    ''' Resolves an MDE document type code. A lookup exception is deliberately ignored and handled
    ''' the same way as an unknown code: code, description and movement type are all emptied.
    ''' </summary>
    Private Sub SetMdeBelegart(ByVal newValue As String)

        Dim _currMdeBelegart As MdeBelegart = Nothing

        Try
            _currMdeBelegart = MdeBelegarten.MdeBelegArt(_mandant, newValue)

        Catch ex As Exception
            ' ex nicht behandeln!
        End Try

        If _currMdeBelegart Is Nothing Then

            _mdeBelegart = String.Empty
            _mdeBelegartBez = String.Empty
            SetLagerbewegungsart(String.Empty)

        Else

            _mdeBelegart = _currMdeBelegart.Kennzeichen
            _mdeBelegartBez = _currMdeBelegart.Bezeichnung

            ' The movement type is only replaced when the document type is a stock movement.
            ' Otherwise the previously set movement type stays unchanged.
            If MdeBelegarten.MdeBelegArt(_mandant, _mdeBelegart).IstLagerbewegung Then
                SetLagerbewegungsart(_currMdeBelegart.StandardBelegartKennzeichen)
            End If

        End If

    End Sub
#End Region ' Private Sub SetMdeBelegart(ByVal newValue As String)

#Region "Private Sub SetLagerbewegungsart(ByVal newValue As String)"
    ''' <summary>
    ''' The value is validated by assigning it to a Lagerbewegungsart object built for the client
    ''' and application date. The stored code and description come from that object.
    ''' </summary>
    Private Sub SetLagerbewegungsart(ByVal newValue As String)

        Dim oBewegungsArt As Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart = New Renlarex.OfficeLine.Wawi.LagerEngine.Lagerbewegungsart(_mandant, BasicFunctions.AppDate)

        Try
            oBewegungsArt.Bewegungsart = newValue

            _lagerbewegungsart = oBewegungsArt.Bewegungsart
            _lagerbewegungsartBez = oBewegungsArt.Bezeichnung
        Catch ex As Exception
            ' On rejection both fields are emptied before the exception is thrown, so no stale
            ' movement type remains. The original message is appended to the new one.
            _lagerbewegungsart = String.Empty
            _lagerbewegungsartBez = String.Empty
            Throw New Renlarex.OfficeLine.Shared.OfficeLineException(String.Format("unbekannte Lagerbewegungsart '{0}' {1}", newValue, ex.Message))
        End Try

    End Sub
#End Region ' Private Sub SetLagerbewegungsart(ByVal newValue As String)

#Region "Private Function GetUserFilterMdeQuellbelegarten() As String"
    ''' <summary>
    ''' Turns the comma-separated configured source document types into an SQL value list. It
    ''' returns an empty string when nothing is configured, so callers have to handle the no-filter
    ''' case.
    ''' </summary>
    Private Function GetUserFilterMdeQuellbelegarten() As String

        If Not Info.IsNullOrEmpty(_mdeQuellbelegarten) Then
            GetUserFilterMdeQuellbelegarten = MdeBasicFunctions.ValueListToSqlValueList(_mdeQuellbelegarten, ",")
        Else
            GetUserFilterMdeQuellbelegarten = String.Empty
        End If

    End Function
#End Region ' Private Function GetUserFilterMdeQuellbelegarten() As String

#Region "Private Sub DeleteSollbelege()"
    ''' <summary>
    ''' Deletes the MDE target documents matching the current document type and target. First it
    ''' counts all rows and checks them; if any row is marked as in process, nothing is deleted and
    ''' only a warning is added. Otherwise each row is deleted, with progress meter updates as it
    ''' goes.
    ''' </summary>
    Private Sub DeleteSollbelege()

        Dim facMeter As Integer

        'Sobald ein Sollbeleg zum Löschen gefunden wird, der keinen Fehler bereitet...
        Dim Sql As String = String.Empty

        Dim _rsMde As IGenericRecordset = Nothing

        Dim vorBlockMde As Boolean
        Dim aktuellerSollOK As Boolean
        Dim isBackupCall As Boolean = False

        Try

            vorBlockMde = False
            facMeter = 0

            Dim _mdeBelArt As MdeBelegart = MdeBelegarten.MdeBelegArt(_mandant, _mdeBelegart)

            ' With manual slot assignment, the filter depends on GetZielLagerMode. Exactly one of
            ' location, picking zone, storage or slot id is passed, and the rest go in as "" or 0.
            ' Any other assignment type always filters by _ziellager.
            If _lagerplatzzuordnungsArt = MdeKommLagerplatzZuordnungsart.MdeKommLagerplatzZuordnungsartManuell Then

                Select Case GetZielLagerMode

                    Case MdeLagerMode.LagerModeStandort
                        Sql = MdeKommLagerFuellenDataProvider.GetRecordSourceByBedarf(Mandant, _mdeBelArt.IstEKBeleg, _mdeBelArt.IstVKBeleg, _mdeBelArt.IstLagerbewegung _
                            , _mdeBelArt.IstKommissionierung, _mdeBelArt.IstPPS, _mdeBelegart, _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz, 0, "", _zielStandort, "")

                    Case MdeLagerMode.LagerModeKommissionierzone
                        Sql = MdeKommLagerFuellenDataProvider.GetRecordSourceByBedarf(Mandant, _mdeBelArt.IstEKBeleg, _mdeBelArt.IstVKBeleg, _mdeBelArt.IstLagerbewegung _
                            , _mdeBelArt.IstKommissionierung, _mdeBelArt.IstPPS, _mdeBelegart, _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz, 0, "", "", _zielKommissionierzone)

                    Case MdeLagerMode.LagerModeLager

                        Sql = MdeKommLagerFuellenDataProvider.GetRecordSourceByBedarf(Mandant, _mdeBelArt.IstEKBeleg, _mdeBelArt.IstVKBeleg, _mdeBelArt.IstLagerbewegung _
                            , _mdeBelArt.IstKommissionierung, _mdeBelArt.IstPPS, _mdeBelegart, _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz, 0, _ziellager, "", "")

                    Case MdeLagerMode.LagerModeLagerplatz

                        Sql = MdeKommLagerFuellenDataProvider.GetRecordSourceByBedarf(Mandant, _mdeBelArt.IstEKBeleg, _mdeBelArt.IstVKBeleg, _mdeBelArt.IstLagerbewegung _
                            , _mdeBelArt.IstKommissionierung, _mdeBelArt.IstPPS, _mdeBelegart, _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz, _zielLagerplatzId, "", "", "")

                End Select

            Else

                Sql = MdeKommLagerFuellenDataProvider.GetRecordSourceByBedarf(Mandant, _mdeBelArt.IstEKBeleg, _mdeBelArt.IstVKBeleg, _mdeBelArt.IstLagerbewegung _
                    , _mdeBelArt.IstKommissionierung, _mdeBelArt.IstPPS, _mdeBelegart, _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, True, ArtikelMitPickplatz, 0, _ziellager, "", "")

            End If

            _rsMde = _mandant.MainDevice.GenericConnection.OpenRecordset(Sql, False)

            ' The first pass counts rows for the meter and collects InBearbeitung values. For an
            ' empty result facMeter stays 0 and the pass is skipped.
            If (_rsMde.BOF = False And _rsMde.EOF = False) Then

                ' Vorprüfung Freigabe in Bearbeitung
                Dim _freigabeBelegInBearbeitung As List(Of String) = New List(Of String)

                While Not _rsMde.EOF
                    If Not Info.IsNullOrEmpty(_rsMde.GetString("InBearbeitung")) Then
                        _freigabeBelegInBearbeitung.Add(_rsMde.GetString("InBearbeitung"))
                    End If

                    facMeter += 1
                    _rsMde.MoveNext()
                End While

                ' Rewinds the recordset so the deletion loop starts at the first row again.
                _rsMde.MoveFirst()

                If _freigabeBelegInBearbeitung.Any() Then
                    ' The warning lists all collected in-process values joined by commas.
                    ' Returning here skips MeterInit, and because _rsMde is Nothing the Finally
                    ' block raises no MeterRemove either.
                    Errors.AppendWarning(25020, $"Die Freigabe bereits durch {String.Join(",", _freigabeBelegInBearbeitung)} in Bearbeitung. Der Beleg kann aktuell nicht gelöscht werden.")
                    _rsMde.Close()
                    _rsMde = Nothing
                    Return
                End If
            End If

            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.SollbelegeWerdenGeloescht, facMeter))

            While Not _rsMde.EOF

                ' A row whose InBearbeitung is set is only deleted when vorBlockMde is True;
                ' otherwise it is left in place.
                aktuellerSollOK = True

                If Info.IsNullOrEmpty(_rsMde.GetString("InBearbeitung")) Then
                Else
                    If vorBlockMde Then
                    Else
                        aktuellerSollOK = False
                    End If
                End If

                If aktuellerSollOK Then

                    If isBackupCall Then

                        Dim _beleg As MdeBeleg = New MdeBeleg

                        _beleg.Initialize(_mandant, BasicFunctions.ManJahr, "")

                        If _beleg.Load(_rsMde.GetString("MachineID"), _rsMde.GetInt32("SessionID"), _rsMde.GetInt64("MdeBelID"), MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, 0) Then
                            _beleg.Delete(True, MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD)
                            _beleg.Dispose()
                        Else
                            Errors.AppendError(5405, My.Resources.SollbelegeLoeschenFehlgeschlagen)
                            Errors.AppendError(5405, _beleg.Errors.GetDescriptionSummary())
                            _beleg.Dispose()
                            Exit While
                        End If

                    Else

                        ' Deletes the target document directly by MachineID, SessionID and
                        ' MdeBelID.
                        SqlMdeKommLagerFuellen.DeleteMdeSollbelegCommand(Mandant, _rsMde.GetString("MachineID"), _rsMde.GetInt32("SessionID"), _rsMde.GetInt64("MdeBelID")).ExecuteNonQuery()

                    End If

                End If

                _rsMde.MoveNext()

                ' The meter advances for every row, including skipped ones, so it matches the
                ' count given to MeterInit.
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())

            End While

            _rsMde.Close()
            _rsMde = Nothing

            ' On success MeterRemove is raised here. _rsMde is already Nothing, so the Finally
            ' block does not raise it a second time.
            RaiseEvent MeterRemove(Me, New System.EventArgs)

        Catch ex As Exception

            ' Any failure is rethrown as an OfficeLineException prefixed with the resource text.
            ' Rows deleted before the failure stay deleted.
            Throw New OfficeLineException(String.Format("{0} {1}", My.Resources.SollbelegeLoeschenFehlgeschlagen, ex.Message))

        Finally

            ' Runs only when an exception left the recordset open. It closes the recordset and
            ' removes the meter.
            If _rsMde IsNot Nothing Then
                _rsMde.Close()
                RaiseEvent MeterRemove(Me, New System.EventArgs)
            End If

        End Try

    End Sub
#End Region ' Private Sub DeleteSollbelege()

End Class
