' Adjusts and generates replenishment quantities for the fill-up task from stock-level limits,
' working against the shared working recordset _mrsArtikelLagerMengen.
' OpenArtikelLagerMengenRecordset re-filters that recordset, and both routines change it through
' that call. RecalcMengenByLagerbestandsgrenze rewrites quantities that are already in the
' recordset so they add up to a maximum. CalculateMindestbestaende collects one target document
' with a position for each active limit that has a positive refill quantity. Both routines end by
' reopening the recordset without a filter, so code that runs after them sees the full set again.
Imports System.Data.SqlTypes
Imports System.Runtime.InteropServices
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Tools
Imports Renlarex.Shared.Core
Imports belnetor.OfficeLine.Wawi.Extension
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Data.Entities.Main
Imports Renlarex.OfficeLine.Wawi.BelegBasic

Partial Public Class MdeKommLagerFuellen
    Implements IDisposable

    ''' <summary>
    ''' For each reader row (demand below maximum, grouped by article, variant and target location),
    ''' raises the first matching working row so that the location's total reaches the maximum.
    ''' Example: maximum 100, summed demand 60, row quantity 20 gives 100 - 60 + 20 = 60, so the
    ''' total becomes 100.
    ''' </summary>
    Private Sub RecalcMengenByLagerbestandsgrenze()
        Try
            Dim oArtikelHelper As ArtikelHelperOL = Nothing
            ' The reader is disposed by the Using block even when an exception leaves the loop.
            Using rdr As IGenericReader = MdeKommLagerFuellenDataProvider.GetKommLagerFuellenBedarfMengeKleinerMaximalmengeReader(_mandant, Me.ConnID)
                While rdr.Read
                    Dim sArtikelnummer = rdr.GetString("Artikelnummer")
                    Dim iAuspraegung = rdr.GetInt32("AuspraegungID")
                    Dim decBedarfMengeBasisSum = rdr.GetDecimal("MengeBasisSum")
                    Dim decBedarfMengeLagerSum = rdr.GetDecimal("MengeLagerSum")
                    Dim decMaximalMenge = rdr.GetDecimal("Maximalmenge")

                    'Artikelhelper neu laden
                    If oArtikelHelper Is Nothing OrElse oArtikelHelper.Artikelnummer <> sArtikelnummer OrElse oArtikelHelper.AuspraegungId <> iAuspraegung Then
                        ' The helper is reloaded only when article or variant changes from the
                        ' previous row, so consecutive rows for the same article share one helper;
                        ' a helper with errors aborts the whole recalculation.
                        oArtikelHelper = GetArtikelHelperOl(sArtikelnummer, iAuspraegung)
                        If oArtikelHelper.Errors.NumberOfErrors > 0 Then Throw New OfficeLineException(oArtikelHelper.Errors.GetDescriptionSummary())
                    End If
                    ' The maximum is converted with the article's LME factor and stock decimal
                    ' places so it can be compared with the base-unit demand sum below; the
                    ' unconverted value is used for the stock-unit quantity.
                    Dim decMaximalMengeLagerposition = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(decMaximalMenge, oArtikelHelper.UmrechnungsfaktorLME, True, oArtikelHelper.DezimalstellenLager, 0)

                    ' The filter always restricts by article and variant; each target criterion is
                    ' added only when the row carries a value (PlatzID not 0, strings not blank),
                    ' so an empty criterion matches every value.
                    Dim sZusatzbedingung = $" AND Artikelnummer = {SqlStrings.ToSqlString(sArtikelnummer)} AND AuspraegungID = {iAuspraegung}"
                    If rdr.GetInt32("PlatzID") <> 0 Then
                        sZusatzbedingung &= $" AND ZiellagerplatzID={rdr.GetInt32("PlatzID")}"
                    End If
                    If Not String.IsNullOrWhiteSpace(rdr.GetString("Lagerkennung")) Then
                        sZusatzbedingung &= " AND ZielLagerkennung = " & SqlStrings.ToSqlString(rdr.GetString("Lagerkennung"))
                    End If
                    If Not String.IsNullOrWhiteSpace(rdr.GetString("Standort")) Then
                        sZusatzbedingung &= " AND ZielStandort = " & SqlStrings.ToSqlString(rdr.GetString("Standort"))
                    End If
                    If Not String.IsNullOrWhiteSpace(rdr.GetString("Kommissionierzone")) Then
                        sZusatzbedingung &= " AND ZielKommissionierzone = " & SqlStrings.ToSqlString(rdr.GetString("Kommissionierzone"))
                    End If

                    ' Reopening replaces the contents of the shared recordset, so its position
                    ' from any earlier call is lost.
                    Me.OpenArtikelLagerMengenRecordset(sZusatzbedingung)
                    ' No matching working row means nothing is adjusted here.
                    If _mrsArtikelLagerMengen.BOF And _mrsArtikelLagerMengen.EOF Then
                        'Nichts zu tun - wird später durch normalen Code eingebucht
                    Else
                        _mrsArtikelLagerMengen.MoveFirst()
                        ' Only the first matching row is changed; other rows for the same filter
                        ' keep their quantities.
                        Dim mengeBasisNeu = decMaximalMengeLagerposition - decBedarfMengeBasisSum + _mrsArtikelLagerMengen.GetDecimal("MengeBasis")
                        ' Negative results are clamped to 0, which happens when the demand sum
                        ' exceeds the maximum by more than this row holds.
                        If mengeBasisNeu < 0 Then mengeBasisNeu = 0
                        Dim mengeLagerNeu = decMaximalMenge - decBedarfMengeLagerSum + _mrsArtikelLagerMengen.GetDecimal("MengeLager")
                        If mengeLagerNeu < 0 Then mengeLagerNeu = 0
                        _mrsArtikelLagerMengen("MengeBasis") = mengeBasisNeu
                        _mrsArtikelLagerMengen("MengeLager") = mengeLagerNeu
                        _mrsArtikelLagerMengen.Update()
                    End If
                End While
            End Using
            ' Restores the unfiltered working set and positions it at the first row when it is not
            ' empty.
            Me.OpenArtikelLagerMengenRecordset("")
            If _mrsArtikelLagerMengen.BOF And _mrsArtikelLagerMengen.EOF Then
                'Nichts zu tun - wird später durch normalen Code eingebucht
            Else
                _mrsArtikelLagerMengen.MoveFirst()
            End If

        Catch e As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Walks every stock-level limit row for the configured target, makes sure a working row exists
    ''' for it, and for each active limit with a positive refill quantity adds one position (rounded
    ''' up to whole packages) to a single shared target document, which is registered at the end.
    ''' </summary>
    Private Sub CalculateMindestbestaende()
        ' Stock-based calculation mode is rejected before any data is read.
        If _modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBestand Then
            Throw New NotSupportedException("")
        End If
        Dim job As MdeBeleg = Nothing
        Dim rs As IGenericRecordset = Nothing
        Dim sSqlExtension = String.Empty
        Try
            ' Returns early without events or a document when no limits match the target filters.
            Dim rowCountLagerBestand = LagerplatzbestandsGrenzenDataProvider.CountLagerplatzbestandsGrenzen(_mandant, _zielStandort, _zielKommissionierzone, _ziellager, _zielLagerplatzId, String.Empty, 0, True)

            If rowCountLagerBestand = 0 Then
                'Nichts zu tun
                Exit Sub
            End If
            ' Collects the limits already loaded in this run; its keys ensure each limit yields at
            ' most one position.
            Dim lbg As New abaLagerplatzbestandsGrenzen(_mandant)
            RaiseEvent StatusSet(Me, New TaskStatusSetEventArgs(My.Resources.LagerbestandsgrenzenWerdenErmittelt))
            Dim positionCountLagerbestand = 0
            ' The same target filters as the count above are used to build the query whose rows
            ' drive the main loop.
            Dim cmd = LagerplatzbestandsGrenzenDataProvider.getVwMdeKommLagerFuellenBestandSelectCommand(_mandant, _zielStandort, _zielKommissionierzone, _ziellager, _zielLagerplatzId, String.Empty, 0, True)

            rs = _mandant.MainDevice.GenericConnection.OpenRecordset(cmd.DynamicSql, False)
            If Not rs.BOF And Not rs.EOF Then
                ' Moving to the end and back fills RecordCount, which sizes the progress meter.
                rs.MoveLast()
                rs.MoveFirst()
                positionCountLagerbestand = rs.RecordCount
            End If

            RaiseEvent StatusReset(Me, New EventArgs())
            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.LagerbestandsgrenzenWerdenErmittelt, positionCountLagerbestand))
            Do While Not rs.EOF
                ' Only in demand mode with cumulated positions is the working-row filter widened
                ' to the configured target level; otherwise it is always the exact storage place.
                If _modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBedarf AndAlso MdeSollbelegLagerposMode = MdeKommLagerSollbelegLagerposMode.LagerposModeKumuliert Then
                    Select Case GetZielLagerMode
                        Case MdeLagerMode.LagerModeStandort
                            sSqlExtension = "ZielStandort = " & SqlStrings.ToSqlString(rs.GetString("LagerStandort"))
                        Case MdeLagerMode.LagerModeKommissionierzone
                            sSqlExtension = "ZielKommissionierzone = " & SqlStrings.ToSqlString(rs.GetString("LagerKommissionierzone"))
                        Case MdeLagerMode.LagerModeLager
                            sSqlExtension = "ZielLagerkennung = " & SqlStrings.ToSqlString(rs.GetString("LagerKennung"))
                        Case MdeLagerMode.LagerModeLagerplatz
                            sSqlExtension = "ZiellagerplatzID = " & rs.GetInt32("PlatzID")
                    End Select
                Else
                    sSqlExtension = "ZiellagerplatzID=" & rs.GetInt32("PlatzID")
                End If
                sSqlExtension &= " AND Artikelnummer=" & SqlStrings.ToSqlString(rs.GetString("Artikelnummer"))
                sSqlExtension &= " AND AuspraegungID=" & rs.GetInt32("AuspraegungID")
                ' The filter is kept in sSqlExtension because it is reused below to find and
                ' delete the helper rows.
                Me.OpenArtikelLagerMengenRecordset(sSqlExtension)
                ' When no working row exists, a temporary one is inserted from the limit row so a
                ' position can be built from it.
                If _mrsArtikelLagerMengen.BOF And _mrsArtikelLagerMengen.EOF Then
                    Dim arthelper = GetArtikelHelperOl(rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"))
                    Me._mrsArtikelLagerMengen.AddNew()
                    With Me._mrsArtikelLagerMengen
                        .Item("ConnID") = Me.ConnID
                        .Item("Mandant") = _mandant.Id
                        ' -1 and an empty string are stored as the colour values for the inserted
                        ' row.
                        .Item("MdeBelegFarbeID") = -1
                        .Item("MdeBelegFarbeIDHex") = ""
                        .Item("Artikelnummer") = rs.GetString("Artikelnummer")
                        .Item("AuspraegungID") = rs.GetInt32("AuspraegungID")
                        .Item("Stuecklistentyp") = arthelper.StuecklistenTyp
                        .Item("MengeLager") = rs.GetDecimal("NachfuellMengeAbgerundet")
                        .Item("MengeBasis") = arthelper.GetMengeBasis(rs.GetDecimal("NachfuellMengeAbgerundet"), CType(0, ArtikelMengenart))
                        .Item("MengeBasisVK") = .Item("MengeBasis")
                        .Item("MengeLagerVK") = .Item("MengeLager")
                        .Item("HerkunftslagerplatzID") = arthelper.PlatzID
                        .Item("HerkunftsLagerkennung") = LagerIntegration.Lagerplatz2Lagerkennung(Me._mandant, ConversionHelper.ToInt32(.Item("HerkunftslagerplatzID")))
                        .Item("ZiellagerplatzID") = rs.GetInt32("PlatzID")
                        .Item("ZielLagerkennung") = rs.GetString("LagerKennung")
                        .Item("ZielStandort") = rs.GetString("LagerStandort")
                        .Item("ZielKommissionierzone") = rs.GetString("LagerKommissionierzone")
                        ' -1 marks the inserted row; this marker is what the cleanup query after
                        ' the inner loop filters on.
                        .Item("IstManuell") = -1
                    End With

                    ' After Update the cursor is moved to the first row so the inner loop starts
                    ' at the beginning.
                    _mrsArtikelLagerMengen.Update()
                    _mrsArtikelLagerMengen.MoveFirst()
                Else
                    _mrsArtikelLagerMengen.MoveFirst()
                End If

                While Not _mrsArtikelLagerMengen.EOF
                    'Aktuellen Lagerbestands-Datensatz holen
                    Dim lagerPltzBestandsGrKey = abaLagerplatzbestandsGrenze.GetCollectionKey(rs.GetInt32("PlatzID"), rs.GetString("LagerKennung"), rs.GetString("LagerStandort"), rs.GetString("LagerKommissionierzone"), rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"))
                    ' The key identifies the limit of the outer row, so once it is in the
                    ' collection every further working row for it is skipped; in practice only the
                    ' first row produces a position.
                    If lbg.Contains(lagerPltzBestandsGrKey) Then
                        _mrsArtikelLagerMengen.MoveNext()
                        Continue While
                    End If
                    Dim lagerPltzBestandsGr = New abaLagerplatzbestandsGrenze(Me.Mandant)
                    ' Load replaces the freshly created object with the stored limit for place,
                    ' warehouse, site, zone, article and variant.
                    lagerPltzBestandsGr = lagerPltzBestandsGr.Load(rs.GetInt32("PlatzID"), rs.GetString("LagerKennung"), rs.GetString("LagerStandort"), rs.GetString("LagerKommissionierzone"), rs.GetString("Artikelnummer"), rs.GetInt32("AuspraegungID"))
                    If lagerPltzBestandsGr IsNot Nothing Then lbg.Add(lagerPltzBestandsGr)

                    ' Inactive limits create no position but are still recorded in the collection
                    ' above.
                    If Not lagerPltzBestandsGr.Aktiv Then
                        _mrsArtikelLagerMengen.MoveNext()
                        Continue While
                    End If
                    Dim decMengeNachfuellen As Decimal = rs.GetDecimal("Nachfuellmenge")
                    ' Zero or negative refill quantities create no position.
                    If decMengeNachfuellen <= 0 Then
                        _mrsArtikelLagerMengen.MoveNext()
                        Continue While
                    End If
                    ' Rounds up to a whole multiple of the packaging factor; factors 0 and 1 are
                    ' skipped, which also keeps Mod from dividing by zero. Example: 17 with factor
                    ' 5 gives 17 + 5 - 2 = 20, while 15 stays 15.
                    If lagerPltzBestandsGr.Gebindefaktor <> 0 AndAlso lagerPltzBestandsGr.Gebindefaktor <> 1 AndAlso (decMengeNachfuellen Mod lagerPltzBestandsGr.Gebindefaktor) <> 0 Then
                        'Rundung auf Ganzgebinde
                        decMengeNachfuellen = decMengeNachfuellen + lagerPltzBestandsGr.Gebindefaktor - (decMengeNachfuellen Mod lagerPltzBestandsGr.Gebindefaktor)
                    End If

                    Try
                        'Soll-Beleg anlegen, falls noch nicht existend
                        If job Is Nothing Then
                            ' The document is created lazily on the first position and then
                            ' reused, which is why its reference fields hold placeholders rather
                            ' than data from a single source document.
                            job = CreateNewSollbeleg(Me._mandant, Me.MdeBelegart, Me.Lagerbewegungsart)
                            job.ReferenzBelId = 0
                            job.Referenznummer = "<diverse>"
                            job.ReferenzA0Empfaenger = "<diverse>"
                            job.ReferenzA1AdressNr = 0
                            job.ReferenzTyp = "VK"
                            job.Versandart = "<diverse>"
                            job.Lieferbedingung = "<diverse>"
                        End If
                        'Neue Position einfügen
                        Dim mdePos As MdeBelegPosition = CreateDummyMdePos(_mrsArtikelLagerMengen, job)
                        ' The position is flagged as manual, and its quantities are reset before
                        ' the rounded refill quantity is set.
                        mdePos.GarritixProperties.ShortValues("IstManuell") = CShort(True)
                        mdePos.MengeBasis = Decimal.Zero
                        mdePos.Menge = Decimal.Zero
                        'Menge festsetzen
                        mdePos.Menge = decMengeNachfuellen
                        ' With a factor of 1 the base quantity equals the entered quantity;
                        ' otherwise the article helper converts it using the position's quantity
                        ' type.
                        If mdePos.UmrechnungsfaktorLME = 1 Then
                            mdePos.MengeBasis = mdePos.Menge
                        Else
                            mdePos.MengeBasis = mdePos.ArtikelHelper.GetMengeBasis(mdePos.Menge, CType(mdePos.MengeArt, ArtikelMengenart))
                        End If

                        ' For document types with position references, only the first reference is
                        ' synchronised with the position's final quantities.
                        If MdeBelegarten.MdeBelegartMitPositionsReferenzen(_mandant, job.MdeBelegKennzeichen) Then
                            For Each posref As MdePositionReferenz In mdePos.MdePosReferenzen
                                'Posreferenz ist in diesem Falle immer das 1:1-Duplikat der Position
                                posref.MengeBasis = posref.Parent.MengeBasis
                                posref.Menge = posref.Parent.Menge
                                Exit For
                            Next
                        End If

                        ' A position without a row GUID is given a new one.
                        If Info.IsNullOrEmpty(mdePos.RowGuid) Then mdePos.RowGuid = Guid.NewGuid().ToString()

                    Catch ex As Exception
                        Throw
                    End Try

                    _mrsArtikelLagerMengen.MoveNext()
                End While
                ' Removes the manually flagged working rows that match this limit's filter,
                ' including a row inserted above.
                OpenArtikelLagerMengenRecordset(sSqlExtension & " and IstManuell = -1")
                While Not _mrsArtikelLagerMengen.EOF
                    _mrsArtikelLagerMengen.Delete()
                    _mrsArtikelLagerMengen.MoveNext()
                End While
                rs.MoveNext()
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
            Loop
            ' rs is set to Nothing so the Finally block does not close it a second time or remove
            ' the meter again.
            rs.Close() : rs = Nothing
            RaiseEvent MeterRemove(Me, New EventArgs())

            'Bewegungsaufträge anlegen
            If job IsNot Nothing AndAlso job.MdePositionen.Count > 0 Then
                ' The document is registered only if at least one position was added; otherwise it
                ' is discarded.
                Me.AddSollbeleg(job)
            End If
            ' Leaves the shared recordset unfiltered for the code that follows.
            Me.OpenArtikelLagerMengenRecordset("")
        Catch ex As Exception
            ' Any failure, including those from position creation, is rethrown as one exception
            ' whose message starts with the resource text.
            Throw New OfficeLineException($"{My.Resources.LagerbestandsgrenzenErmittelnFehlgeschlagen} {ex.Message}")
        Finally
            ' rs is still set here only when the loop ended through an exception, so this closes
            ' the reader and removes the meter on that path.
            If rs IsNot Nothing Then
                rs.Close()
                RaiseEvent MeterRemove(Me, New EventArgs())
            End If
        End Try
    End Sub

End Class
