' Splits the stock to be moved into the picking warehouse across several target ("Soll") MDE
' documents, at most about one per device, and saves each one. AddSollbeleg and AddSollbelegPos
' collect source positions into the shared `_mrsArtikelLagerMengen` recordset and register each
' one in `_mdePositionen` under "#" plus its RowGuid. CreateSollbelegeKommissionierung then walks
' the rows with MengeLager > 0 and MengeBasis > 0. It copies proportional shares of each position
' into the open document and closes that document once it reaches its share of the total. The
' collecting methods must run before the creating method, because in demand mode the creating
' method looks positions up by that key.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Text
Imports belnetor.OfficeLine.Integration
Imports belnetor.Sage100.Integration.Lager
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

#End Region

Partial Public Class MdeKommLagerFuellen
    Implements IDisposable

#Region " Fields "

#End Region

#Region " Eigenschaften "

    ' Eigenschaftsspeicher für MDE Kommissionierung 

#End Region

#Region " CreateSollbelegeKommissionierung "

    ''' <summary>
    ''' Erzeugt aus der Artikel-Gesamtmenge im Kommissionierlager 
    ''' + bestellten Mengen + Produktionsmengen oder aus dem Bestand
    ''' Quell- und Zielbeleg bzw. QuellMDE-Belegpositionen.
    ''' </summary>
    ''' <param name="lCountCreated">Anzahl erstellter MDE-Belege</param>
    Private Sub CreateSollbelegeKommissionierung(ByRef lCountCreated As Int32)

        ' Locals hold the document being filled (oMdeBelegSoll) and the per-document running
        ' totals, which are reset whenever a new document is started.
        Dim sSQL As StringBuilder
        Dim oMdeBelegSoll As MdeBeleg = Nothing
        Dim oMdeBelegZielSumme As MdeBeleg = Nothing
        Dim dKommZielBestellMenge As Decimal
        Dim dKommZielMenge As Decimal
        Dim dKommZielMengeBasis As Decimal
        Dim dSollMengeMax As Decimal
        Dim dSollmenge As Decimal

        Dim iAnteil As Double

        Dim dMengeVKBasis As Decimal

        Dim artHelper As ArtikelHelperOL
        Dim lngUmrechnungsfaktor2KomMengeneinheit As Decimal
        Dim shzLagerOut As Short
        Dim shzBasisOut As Short

        Dim rsKommLager As IGenericRecordset
        Dim dBestellMengeLager As Decimal

        Dim sZiel As String = ""

        Try
            ' The ByRef counter is zeroed first, so after an exception the caller sees only the
            ' documents begun in this run.
            lCountCreated = 0

            dKommZielBestellMenge = 0
            dKommZielMenge = 0
            dKommZielMengeBasis = 0

            ' The summary recordset yields one total stock quantity, MengeLagerGesamt; an empty
            ' result leaves the total at 0.
            rsKommLager = MdeKommLagerFuellenDataProvider.OpenKommLagerFuellenBedarfMengenSummeRecordset(_mandant, ConnID)
            If Not rsKommLager.BOF And Not rsKommLager.EOF Then
                dKommZielMenge = rsKommLager.GetDecimal("MengeLagerGesamt")
            End If
            rsKommLager.Close()

            ' Each document may take an equal share of the total, measured in stock units. For
            ' example, a total of 120 with `_anzahlGeraete` = 3 gives dSollMengeMax = 40.
            dSollMengeMax = CType(CDbl(dKommZielMenge) / _anzahlGeraete, Decimal)

            sSQL = New StringBuilder
            ' Rows with no remaining stock quantity or base quantity, such as positions whose
            ' remainder was already 0 when collected, are never visited.
            sSQL.Append("(MengeLager > 0) AND (MengeBasis > 0)")
            OpenArtikelLagerMengenRecordset(sSQL.ToString)

            ' Moving to the last row and back before RecordCount is read gives the meter its step
            ' count; an empty recordset is not moved.
            If Not (_mrsArtikelLagerMengen.BOF And _mrsArtikelLagerMengen.EOF) Then
                _mrsArtikelLagerMengen.MoveLast()
                _mrsArtikelLagerMengen.MoveFirst()
            End If

            RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.SollbelegeWerdenErstellt, _mrsArtikelLagerMengen.RecordCount))

            'hier Positionen für KommLager Soll erzeugen      


            Do Until _mrsArtikelLagerMengen.EOF

                ' In test mode the assertion's condition is always False for the chosen article,
                ' so debug builds stop here and show that row's ID and quantities.
                If ArtikelTestAktiv AndAlso
                   String.Equals(_mrsArtikelLagerMengen.GetString("Artikelnummer"), ArtikelnummerTest,
                                 StringComparison.InvariantCultureIgnoreCase) Then
                    System.Diagnostics.Debug.Assert(
                        Not ArtikelTestAktiv,
                        "Test aktiv.",
                        "Methode: '{0}'  (Artikelnummer: '{1}')" & Environment.NewLine &
                        " rs!ID: {2}" & Environment.NewLine &
                        " rs!MengeBasis: {3}" & Environment.NewLine &
                        " rs!MengeBasisVerwendet: {4}",
                        MethodBase.GetCurrentMethod().Name, ArtikelnummerTest, _mrsArtikelLagerMengen.GetInt32("ID"),
                        _mrsArtikelLagerMengen.GetDecimal("MengeBasis"), _mrsArtikelLagerMengen.GetDecimal("MengeBasisVerwendet"))
                End If

                ' The row filter already requires MengeLager > 0, so the Else branch only skips
                ' rows and advances the meter.
                If _mrsArtikelLagerMengen.GetDecimal("MengeLager") > 0 Then

                    Dim oMdePosVK As MdeBelegPosition = Nothing
                    Dim lngPosID As String
                    Dim bFirst As Boolean

                    bFirst = True

                    artHelper = GetArtikelHelperOl(_mrsArtikelLagerMengen.GetString("Artikelnummer"), _mrsArtikelLagerMengen.GetInt32("AuspraegungID"))

                    ' Article data errors end the whole run; the outer Catch disposes the open
                    ' documents and rethrows with the resource message in front.
                    If artHelper.Errors.NumberOfErrors > 0 Then
                        Throw New OfficeLineException(artHelper.Errors.GetDescriptionSummary)
                    End If

                    lngUmrechnungsfaktor2KomMengeneinheit = artHelper.UmrechnungsfaktorLME
                    shzLagerOut = artHelper.DezimalstellenLager
                    shzBasisOut = artHelper.DezimalstellenBasis

                    ' The share defaults to 1, which means the whole remaining quantity of the
                    ' position is taken.
                    iAnteil = 1

                    lngPosID = ConversionHelper.ToString(_mrsArtikelLagerMengen.GetValue("Guid"))

                    ' In stock mode, or for rows flagged IstManuell, there is no real source
                    ' position, so a dummy position is built from the row and attached to one
                    ' shared summary document.
                    If _modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBestand Or ConversionHelper.ToBoolean(_mrsArtikelLagerMengen.GetValue("IstManuell")) Then
                        Try

                            ' The summary document is created once per run with placeholder
                            ' references; it is never saved, only disposed after the loop or on
                            ' error.
                            If oMdeBelegZielSumme Is Nothing Then
                                oMdeBelegZielSumme = CreateNewSollbeleg(_mandant, MdeBelegart, Lagerbewegungsart)
                                oMdeBelegZielSumme.ReferenzBelId = 0
                                oMdeBelegZielSumme.Referenznummer = "<diverse>"
                                oMdeBelegZielSumme.ReferenzA0Empfaenger = "<diverse>"
                                oMdeBelegZielSumme.ReferenzA1AdressNr = 0
                                oMdeBelegZielSumme.ReferenzTyp = "VK"
                                oMdeBelegZielSumme.Versandart = "<diverse>"
                                oMdeBelegZielSumme.Lieferbedingung = "<diverse>"
                            End If

                            oMdePosVK = CreateDummyMdePos(_mrsArtikelLagerMengen, oMdeBelegZielSumme)
                            'Aus MdeDummyPosition eine echte MdeBelegPosition kreieren

                            If Info.IsNullOrEmpty(oMdePosVK.RowGuid) Then
                                ' A blank RowGuid gets a fresh GUID so the position has a
                                ' dictionary key of its own.
                                oMdePosVK.RowGuid = Guid.NewGuid.ToString
                            End If

                            lngPosID = oMdePosVK.RowGuid
                            _mdePositionen.Add("#" & lngPosID, oMdePosVK)
                        Catch ex As Exception
                            Throw
                        End Try
                    ElseIf _modeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBedarf Then
                        'dann steht die Position schon im SollBeleg
                        Try
                            ' In demand mode the position must have been registered by
                            ' AddSollbelegPos under the same "#" plus Guid key; a missing key
                            ' throws and aborts the run.
                            oMdePosVK = _mdePositionen.Item("#" & lngPosID)
                        Catch ex As Exception
                            Throw
                        End Try
                    End If

                    ' A new document is started whenever none is open, that is on the first row
                    ' and after each document has been saved and cleared below. The accumulators
                    ' restart at 0 for it.
                    If oMdeBelegSoll Is Nothing Then

                        dKommZielBestellMenge = 0
                        dKommZielMengeBasis = 0

                        oMdeBelegSoll = CreateNewSollbeleg(_mandant, MdeBelegart, Lagerbewegungsart)

                        If oMdeBelegSoll Is Nothing Then
                            Throw New OfficeLineException(My.Resources.SollbelegErstellenFehlgeschlagen)
                        End If

                        ' The count includes a document even if it later ends up with no positions
                        ' and is therefore not saved.
                        lCountCreated += 1

                    End If 'End If oMdeBelegSoll Is Nothing

                    SetSollbelegReferenzen(oMdeBelegSoll, oMdePosVK)

                    ' The reference text comes from the target setting that matches the target
                    ' storage mode; any other mode keeps the previous value of sZiel.
                    Select Case Me.GetZielLagerMode
                        Case MdeLagerMode.LagerModeStandort
                            sZiel = ZielStandort

                        Case MdeLagerMode.LagerModeKommissionierzone
                            sZiel = ZielKommissionierzone

                        Case MdeLagerMode.LagerModeLager
                            sZiel = Ziellager

                        Case MdeLagerMode.LagerModeLagerplatz
                            sZiel = Ziellagerplatz

                    End Select

                    ' The reference number is cut to 20 characters and the match code to 50.
                    oMdeBelegSoll.Referenznummer = Left(sZiel, 20)
                    oMdeBelegSoll.Matchcode = Left(sZiel, 50)

                    'den Standort des Herkunftslagerplatzes übernehmen
                    'die im Zielbeleg angegebene "Ziellager" repräsentiert
                    'dabei ein Herkunftslager

                    'Die Methode Standort gibt auch einen Standort zurück, wenn es sich um einen Quellplatz handelt!!!
                    Dim sStandort As String = LagerData.GetStandort(_mandant, _mrsArtikelLagerMengen.GetInt32("HerkunftslagerplatzID"))

                    ' A blank location from the origin bin leaves the document's location
                    ' unchanged.
                    If Not String.IsNullOrWhiteSpace(sStandort) Then

                        oMdeBelegSoll.Standort = sStandort

                    End If

                    ' The remaining base quantity of the row is its base quantity minus what
                    ' earlier passes have already assigned.
                    dBestellMengeLager = _mrsArtikelLagerMengen.GetDecimal("MengeBasis") - _mrsArtikelLagerMengen.GetDecimal("MengeBasisVerwendet")

                    ' Dividing by the conversion factor gives stock units, which are then capped
                    ' by the room left in this document. For example, with a remainder of 30, a
                    ' factor of 1, a maximum of 40 and 25 already booked, the capped amount is 15.
                    dSollmenge = dBestellMengeLager / lngUmrechnungsfaktor2KomMengeneinheit
                    If dSollmenge > (dSollMengeMax - dKommZielBestellMenge) Then
                        dSollmenge = dSollMengeMax - dKommZielBestellMenge
                    End If

                    ' A negative value, which happens when a document is already over its share,
                    ' becomes 0 and so leads to a zero share below.
                    If dSollmenge < 0 Then
                        dSollmenge = 0
                    End If

                    If dSollmenge > 0 Then

                        ' Values with more decimals than the stock unit allows are rounded up by
                        ' one step. For example, 2.341 with 2 decimals becomes 2.34 + 0.01 = 2.35.
                        If dSollmenge > Math.Round(dSollmenge, shzLagerOut) Then
                            dSollmenge = Math.Round(dSollmenge, shzLagerOut) + (1 * 10 ^ (shzLagerOut * -1))
                        End If

                    End If

                    'Bestellmenge in Basiseinheit umrechnen
                    dBestellMengeLager = ArtikelMengen.Transform(dSollmenge, lngUmrechnungsfaktor2KomMengeneinheit, True, shzBasisOut)

                    'hier Anteil in VK-Mengeneinheit berechnen
                    dMengeVKBasis = CalculateMdePosRestmenge(_mandant, oMdePosVK, ArtikelMengenart.Auslieferung)

                    ' The share is the allowed base quantity divided by the position's open base
                    ' quantity. For example, 20 allowed of 50 open gives iAnteil = 0.4. If the
                    ' open quantity is not larger than the allowance, the whole position is taken.
                    If dMengeVKBasis > dBestellMengeLager Then
                        If dMengeVKBasis <> 0 Then
                            iAnteil = CDbl(dBestellMengeLager) / CDbl(dMengeVKBasis) 'Umrechnung in VK-ME (muss immer ganzzahlig sein und in ArtikelMengen.Transform mit cWithRunden abgefangen)
                        End If
                    Else
                        iAnteil = 1
                    End If

                    ' A zero share means nothing fits; no position is copied and the row is
                    ' advanced after the bookkeeping.
                    If CDec(iAnteil) <> 0 Then

                        Try

                            Dim oMdeBelegPosConverter As New MdeBelegConverterKomOld
                            oMdeBelegPosConverter.Initialize(_mandant, Me)
                            ' The document colour from the row is carried over to the new
                            ' position.
                            oMdeBelegPosConverter.bSollbelegFarbe2MdeBelegPosFarbe = True

                            ' The converter copies the share of the source position into the
                            ' document with the row's origin and target bins, colour and memo. On
                            ' failure, the converter's errors go into Errors.
                            If Not oMdeBelegPosConverter.ConvertMdeBelegPos2MdeBelegPos(oMdePosVK, oMdeBelegSoll, iAnteil, 0, _mrsArtikelLagerMengen.GetInt32("HerkunftslagerplatzID"), _mrsArtikelLagerMengen.GetInt32("ZiellagerplatzID"), True, _mrsArtikelLagerMengen.GetInt32("MdeBelegFarbeID"), _mrsArtikelLagerMengen.GetString("MdeBelegFarbeIDHex"), _mrsArtikelLagerMengen.GetString("Memo"), Errors) Then

                                oMdeBelegPosConverter.Dispose()

                                ' Leaving the loop here still lets the code after the loop close
                                ' the recordset and save the open document if it has positions.
                                Exit Do

                            End If

                        Catch ex As Exception
                            Throw

                        End Try

                    End If

                    ' The used quantity is written back to the row, so a row that was split is
                    ' resumed with its smaller remainder on the next pass.
                    _mrsArtikelLagerMengen.Item("MengeBasisVerwendet") = _mrsArtikelLagerMengen.GetDecimal("MengeBasisVerwendet") + CDec(dMengeVKBasis * iAnteil)
                    _mrsArtikelLagerMengen.Update()

                    dKommZielMengeBasis += CDec(dMengeVKBasis * iAnteil)
                    ' The booked quantity is kept in stock units so that it can be compared with
                    ' dSollMengeMax.
                    dKommZielBestellMenge += CDec((dMengeVKBasis / lngUmrechnungsfaktor2KomMengeneinheit) * iAnteil)

                    ' A full document is closed only while fewer documents than devices have been
                    ' started. The last permitted document stays open; once it is full, later rows
                    ' get a zero allowance and, where the position still has an open quantity, a
                    ' share of 0.
                    If (dKommZielBestellMenge >= dSollMengeMax) And (lCountCreated < _anzahlGeraete) Then

                        If ChargenMode = MdeKommissionierlagerChargenMode.OldestMhd Then

                            ' Batch stock is loaded once, when the oldest-expiry batch mode first
                            ' needs it.
                            If _chargenBestand.Count = 0 Then
                                GetChargenbestaende()
                            End If

                            FillSollbelegChargenbestaende(oMdeBelegSoll)
                        End If

                        ' The before-save hook can cancel; cancelling throws, and the document is
                        ' discarded by the outer Catch.
                        Dim garritixContext_1 As GarritixContextMdeKommLager = New GarritixContextMdeKommLager(oMdeBelegSoll, Errors)
                        _mandant.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerFuellenBeforeSave), garritixContext_1)
                        If garritixContext_1.Cancel Then Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", garritixContext_1.Errors.GetDescriptionSummary))

                        ' The picking-warehouse property is set just before every save.
                        AddKommLagerEigenschaft(oMdeBelegSoll)

                        If Not oMdeBelegSoll.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False) Then
                            Throw New OfficeLineException(oMdeBelegSoll.Errors.GetDescriptionSummary)
                        End If

                        Dim garritixContext_2 As GarritixContextMdeKommLager = New GarritixContextMdeKommLager(oMdeBelegSoll, Errors)
                        _mandant.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerFuellenAfterSave), garritixContext_2)
                        If garritixContext_2.Cancel Then Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", garritixContext_2.Errors.GetDescriptionSummary))

                        ' Clearing the reference makes the next row start a new document.
                        oMdeBelegSoll.Dispose()
                        oMdeBelegSoll = Nothing
                    End If

                Else
                    _mrsArtikelLagerMengen.MoveNext()
                    RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
                    Continue Do

                End If

                ' The row is advanced only when nothing was taken or its base quantity is fully
                ' used. Otherwise the same row is processed again, which splits a large position
                ' across several documents.
                If CDec(iAnteil) = 0 Or _mrsArtikelLagerMengen.GetDecimal("MengeBasisVerwendet") >= _mrsArtikelLagerMengen.GetDecimal("MengeBasis") Then
                    _mrsArtikelLagerMengen.MoveNext()
                    RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs)
                End If

            Loop

            _mrsArtikelLagerMengen.Close()
            ' Setting the field to Nothing keeps the Finally block from closing the recordset and
            ' removing the meter a second time.
            _mrsArtikelLagerMengen = Nothing

            If Not (oMdeBelegZielSumme Is Nothing) Then
                oMdeBelegZielSumme.Dispose()
                oMdeBelegZielSumme = Nothing
            End If

            If Not (oMdeBelegSoll Is Nothing) Then

                ' The last open document is saved only if it received positions; it is disposed
                ' either way.
                If oMdeBelegSoll.MdePositionen.Count > 0 Then

                    If ChargenMode = MdeKommissionierlagerChargenMode.OldestMhd Then

                        If _chargenBestand.Count = 0 Then
                            GetChargenbestaende()
                        End If

                        FillSollbelegChargenbestaende(oMdeBelegSoll)
                    End If

                    ' The same hook, property and save sequence as for full documents inside the
                    ' loop applies to the final document.
                    Dim garritixContext_1 As GarritixContextMdeKommLager = New GarritixContextMdeKommLager(oMdeBelegSoll, Errors)
                    _mandant.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerFuellenBeforeSave), garritixContext_1)
                    If garritixContext_1.Cancel Then Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", garritixContext_1.Errors.GetDescriptionSummary))

                    AddKommLagerEigenschaft(oMdeBelegSoll)

                    If Not oMdeBelegSoll.Save(MdeEnum.MDE_SAVE_MODE.MDE_SAVE_MODE_STANDARD, False) Then
                        Throw New OfficeLineException(oMdeBelegSoll.Errors.GetDescriptionSummary)
                    End If

                    Dim garritixContext_2 As GarritixContextMdeKommLager = New GarritixContextMdeKommLager(oMdeBelegSoll, Errors)
                    _mandant.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerFuellenAfterSave), garritixContext_2)
                    If garritixContext_2.Cancel Then Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", garritixContext_2.Errors.GetDescriptionSummary))

                End If
                oMdeBelegSoll.Dispose()
                oMdeBelegSoll = Nothing
            End If

            RaiseEvent MeterRemove(Me, New EventArgs)

        Catch ex As Exception
            ' Unsaved documents are disposed, and every error comes back as one exception with the
            ' failure resource in front.
            If oMdeBelegSoll IsNot Nothing Then oMdeBelegSoll.Dispose()
            If oMdeBelegZielSumme IsNot Nothing Then oMdeBelegZielSumme.Dispose()
            Throw New OfficeLineException(String.Format("{0} {1}", My.Resources.SollbelegErstellenFehlgeschlagen, ex.Message))

        Finally
            ' The recordset is still open here only when an error occurred before it was closed
            ' after the loop.
            If _mrsArtikelLagerMengen IsNot Nothing Then
                _mrsArtikelLagerMengen.Close()
                _mrsArtikelLagerMengen = Nothing
                RaiseEvent MeterRemove(Me, New EventArgs)
            End If

        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Adds the article positions of one source document to the collection, filtered by MDE release
    ''' and by the optional RowGuid filter, and lets a hook replace each position. Errors are logged
    ''' to Errors and not rethrown, so a hook cancel stops the remaining positions of this document.
    ''' </summary>
    Private Sub AddSollbeleg(mdeSollbeleg As MdeBeleg)
        Try
            ' With an empty filter the recordset is opened on first use, so several source
            ' documents share the same rows.
            If _mrsArtikelLagerMengen Is Nothing Then
                OpenArtikelLagerMengenRecordset("")
            End If

            For Each oMdeBelPos As MdeBelegPosition In (From x In mdeSollbeleg.MdePositionen Where x.lPosType = MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel)

                ' The release check runs only for positions with MdeBelPosStID = 0; positions with
                ' a nonzero value skip it.
                If oMdeBelPos.MdeBelPosStID = 0 AndAlso Not MdeBasicFunctions.ArtikelMitMdeFreigabe(Mandant, oMdeBelPos.Artikelnummer, oMdeBelPos.AuspraegungID, MdeBelegart) Then
                    Continue For
                End If

                ' An empty `_filterMdePos` lets every position through; otherwise only listed
                ' RowGuids pass.
                If (_filterMdePos.Any) AndAlso (Not _filterMdePos.Contains(oMdeBelPos.RowGuid)) Then
                    Continue For
                End If

                Dim oMdeBelegPosReplace As MdeBelegPosition = Nothing

                Dim garritixContext As GarritixContextMdeKommLager = New GarritixContextMdeKommLager(mdeSollbeleg, Errors)
                garritixContext.Bag.ObjectValues("MdeBelegPosition") = oMdeBelPos
                _mandant.ExecuteGARRITIX(MdeGarritixHelper.GetDefinitionListname(MdeGarritixHelper.MdeGarritixListId.belnetorMdeBelegFreigabeKommLagerFuellenAddMdePosition), garritixContext)
                If garritixContext.Cancel Then Throw New OfficeLineException(String.Format("Abbruch aus CommonMethod: {0}", garritixContext.Errors.GetDescriptionSummary))

                ' The hook may return a replacement position in the bag under
                ' "MdeBelegPositionReplace"; without one, the original position is used.
                If garritixContext.Bag.ExistParameter("MdeBelegPositionReplace") Then
                    oMdeBelegPosReplace = CType(garritixContext.Bag.ObjectValues("MdeBelegPositionReplace"), MdeBelegPosition)
                End If

                If oMdeBelegPosReplace Is Nothing Then
                    oMdeBelegPosReplace = oMdeBelPos
                End If

                AddSollbelegPos(oMdeBelegPosReplace)

            Next

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)

        End Try
    End Sub

    ''' <summary>
    ''' Checks one position, adds a recordset row for it when PrepareData is set, and registers it
    ''' in `_mdePositionen` under "#" plus its RowGuid. Skipped positions are neither added nor
    ''' registered, and errors are logged, not rethrown.
    ''' </summary>
    Private Sub AddSollbelegPos(mdePos As MdeBelegPosition)
        Try
            Dim bSkip As Boolean = False
            Dim oArtikelHelper As ArtikelHelperOL = Nothing

            ' When bills of materials are resolved, a BOM position adds its components
            ' recursively, and the header itself is not added.
            If _stuecklistenAufloesen Then
                If mdePos.StuecklistenTyp <> 0 Then
                    'für Stücklistenartikel die Komponenten übernehmen und fertig (STEP 2)

                    For Each oMdePosSt As MdeBelegPosition In mdePos.Stueckliste
                        AddSollbelegPos(oMdePosSt)
                    Next

                    Return
                End If
            End If

            ' Positions without an article number, with a zero base quantity, or already fully
            ' processed (Menge = MengeVerarbeitet) are skipped.
            If mdePos.Artikelnummer <> "" AndAlso mdePos.MengeBasis <> 0 AndAlso mdePos.Menge <> mdePos.MengeVerarbeitet Then
                oArtikelHelper = GetArtikelHelperOl(mdePos.Artikelnummer, mdePos.AuspraegungID)

                If oArtikelHelper.Errors.NumberOfErrors > 0 Then
                    Throw New OfficeLineException(oArtikelHelper.Errors.GetDescriptionSummary)
                End If

            Else
                bSkip = True
            End If

            If Not bSkip Then

                ' Articles without stock management are skipped.
                If Not oArtikelHelper.Lagerfuehrung Then
                    bSkip = True
                End If

            End If

            If Not bSkip Then

                ' With `_artikelMitPickplatz` set, articles that have no pick bin are skipped.
                If _artikelMitPickplatz Then

                    If MdeBasicFunctions.GetArtikelPickPlatzID(_mandant, mdePos.Artikelnummer) = 0 Then
                        bSkip = True
                    End If

                End If

            End If

            If Not bSkip Then 'Filtern dieser Sätze, wenn MdeQuellbelegeFilternZiellager = False ist

                ' Filtering by the target runs only when this flag is True.
                If MdeQuellbelegeFilternZiellager Then
                    'Quelllagerplatz für die Positionen, die von einer Kom verarbeitet werden 
                    'bzw. geplant sind:
                    '1. für Bereitstellung/Warenrückgabe(von Baugruppen): Zielplatz (da zwischen-Entnahme)
                    '2. sonst: EK
                    Dim lngQuelllagerplatzID As Int32 = 0

                    ' For stock-movement and picking document types the origin bin counts as the
                    ' source. Otherwise the position's own bin counts, and the origin bin is used
                    ' only when the position's bin is 0.
                    If MdeBelegarten.MdeBelegartIstLagerbewegung(_mandant, mdePos.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstKommissionierung(_mandant, mdePos.Parent.MdeBelegKennzeichen) Then
                        If mdePos.HerkunftsLPKennung > 0 Then lngQuelllagerplatzID = mdePos.HerkunftsLPKennung
                    Else
                        If (mdePos.LagerplatzID = 0 AndAlso mdePos.HerkunftsLPKennung > 0) Then lngQuelllagerplatzID = mdePos.HerkunftsLPKennung Else lngQuelllagerplatzID = mdePos.LagerplatzID
                    End If

                    ' A source bin of 0 is never filtered out.
                    If lngQuelllagerplatzID > 0 Then
                        ' With manual bin assignment, the source must match the target at the
                        ' level of the current mode: location, picking zone, warehouse or bin.
                        ' Text comparisons ignore case.
                        If _lagerplatzzuordnungsArt = MdeKommLagerplatzZuordnungsart.MdeKommLagerplatzZuordnungsartManuell Then
                            Select Case Me.GetZielLagerMode
                                Case MdeLagerMode.LagerModeStandort
                                    If Not String.Equals(_zielStandort, LagerData.GetStandort(_mandant, lngQuelllagerplatzID), StringComparison.InvariantCultureIgnoreCase) Then
                                        bSkip = True
                                    End If

                                Case MdeLagerMode.LagerModeKommissionierzone
                                    If Not String.Equals(_zielKommissionierzone, LagerData.GetKommissionierzone(_mandant, lngQuelllagerplatzID), StringComparison.InvariantCultureIgnoreCase) Then
                                        bSkip = True
                                    End If

                                Case MdeLagerMode.LagerModeLager
                                    If Not String.Equals(_ziellager, OfficeLine.Integration.LagerIntegration.Lagerplatz2Lagerkennung(_mandant, lngQuelllagerplatzID), StringComparison.InvariantCultureIgnoreCase) Then
                                        bSkip = True
                                    End If


                                Case MdeLagerMode.LagerModeLagerplatz
                                    If Not _zielLagerplatzId = lngQuelllagerplatzID Then
                                        bSkip = True
                                    End If

                            End Select
                        Else 'bei automatischer Zuordnung bleibt noch das Lager zum Prüfen
                            ' With automatic assignment only the warehouse of the source bin is
                            ' compared with `_ziellager`.
                            If Not String.Equals(_ziellager, OfficeLine.Integration.LagerIntegration.Lagerplatz2Lagerkennung(_mandant, lngQuelllagerplatzID), StringComparison.InvariantCultureIgnoreCase) Then
                                bSkip = True
                            End If
                        End If
                    End If

                End If

            End If

            If bSkip Then Exit Sub

            If PrepareData Then

                ' The new row is keyed by the position's RowGuid; CreateSollbelegeKommissionierung
                ' reads this key back to find the position.
                _mrsArtikelLagerMengen.AddNew()

                With _mrsArtikelLagerMengen

                    .Item("ConnID") = ConnID
                    .Item("Mandant") = _mandant.Id

                    .Item("GUID") = mdePos.RowGuid

                    Dim dMenge As Decimal 'Menge in Basiseinheiten
                    Dim bLager As Boolean = True

                    .Item("MdeBelegFarbeID") = mdePos.Parent.FarbeID
                    .Item("MdeBelegFarbeIDHex") = mdePos.Parent.FarbeIDHex

                    .Item("Artikelnummer") = mdePos.Artikelnummer
                    .Item("AuspraegungID") = mdePos.AuspraegungID
                    .Item("Stuecklistentyp") = oArtikelHelper.StuecklistenTyp

                    ' MengeBasis holds the open delivery remainder of the position in base units,
                    ' and MengeLager holds the same quantity converted with the stock conversion
                    ' factor and stock decimals.
                    dMenge = CalculateMdePosRestmenge(_mandant, mdePos, ArtikelMengenart.Auslieferung)
                    .Item("MengeBasis") = dMenge
                    .Item("MengeLager") = ArtikelMengen.Transform(dMenge, oArtikelHelper.UmrechnungsfaktorLME,, oArtikelHelper.DezimalstellenLager)

                    ' The VK columns keep copies of the quantities as they were when collected.
                    .Item("MengeBasisVK") = .Item("MengeBasis")
                    .Item("MengeLagerVK") = .Item("MengeLager")

                    ' For one specific database name the origin bin is fixed at 100. Otherwise the
                    ' rule at the source filter applies, except that for movement and picking
                    ' types HerkunftsLPKennung is stored even when it is 0.
                    If Me.Mandant.MainDevice.SourceConfiguration.DatabaseName = "MarketGrounds" Then
                        .Item("HerkunftslagerplatzID") = 100
                    Else
                        If MdeBelegarten.MdeBelegartIstLagerbewegung(_mandant, mdePos.Parent.MdeBelegKennzeichen) Or MdeBelegarten.MdeBelegartIstKommissionierung(_mandant, mdePos.Parent.MdeBelegKennzeichen) Then
                            .Item("HerkunftslagerplatzID") = mdePos.HerkunftsLPKennung
                        Else
                            If (mdePos.LagerplatzID = 0 AndAlso mdePos.HerkunftsLPKennung > 0) Then .Item("HerkunftslagerplatzID") = mdePos.HerkunftsLPKennung Else .Item("HerkunftslagerplatzID") = mdePos.LagerplatzID
                        End If
                    End If

                    ' The target bin is derived from the article's bin; warehouse, location and
                    ' picking zone are then looked up from the origin and target bins.
                    .Item("ZiellagerplatzID") = GetZiellagerplatzId(oArtikelHelper.PlatzID)

                    .Item("HerkunftsLagerkennung") = OfficeLine.Integration.LagerIntegration.Lagerplatz2Lagerkennung(_mandant, ConversionHelper.ToInt32(.Item("HerkunftslagerplatzID")))
                    .Item("ZielLagerkennung") = OfficeLine.Integration.LagerIntegration.Lagerplatz2Lagerkennung(_mandant, ConversionHelper.ToInt32(.Item("ZiellagerplatzID")))

                    .Item("ZielStandort") = LagerData.GetStandort(_mandant, ConversionHelper.ToInt32(.Item("ZiellagerplatzID")))

                    'Kommissionierzone im Ziellager
                    .Item("ZielKommissionierzone") = LagerData.GetKommissionierzone(_mandant, ConversionHelper.ToInt32(.Item("ZiellagerplatzID")))

                    'persönliches Feld IstManuell übertragen
                    If mdePos.GarritixProperties.ExistParameter("IstManuell") Then .Item("IstManuell") = mdePos.GarritixProperties.ShortValues("IstManuell")

                    .Update()

                End With 'With _mrsArtikelLagerMengen
            End If 'If PrepareData Then

            ' Registration happens even without PrepareData, so demand-mode lookups can still find
            ' the position.
            _mdePositionen.Add("#" & mdePos.RowGuid, mdePos)

        Catch ex As Exception
            belnetor.OfficeLine.Integration.Tools.LogError(ex, Errors)

        End Try
    End Sub

    ''' <summary>
    ''' Sets the document property "KommLagerId" to `_mdeKommLagerPropertyId`, reusing an existing
    ''' entry so that repeated calls don't add duplicates; an id of 0 leaves the document untouched.
    ''' </summary>
    Private Sub AddKommLagerEigenschaft(oMdeBeleg As MdeBeleg)
        If _mdeKommLagerPropertyId = 0 Then
            Exit Sub
        End If

        Dim oEigenschaft As MdeObjektEigenschaft = oMdeBeleg.Eigenschaften.FirstOrDefault(Function(x) x.Eigenschaft = "KommLagerId")

        If oEigenschaft Is Nothing Then
            oEigenschaft = oMdeBeleg.Eigenschaften.AddItem("KommLagerId")
        End If

        oEigenschaft.Wert = _mdeKommLagerPropertyId.ToString

    End Sub

    ''' <summary>
    ''' Builds an unsaved target document for the given client and MDE document type, in the current
    ''' fiscal year, recorded under the current user's name.
    ''' </summary>
    Friend Shared Function CreateNewSollbeleg(man As Mandant, mdeBelegArt As String, belegart As String) As MdeBeleg
        Dim oMdeBelegSoll As New MdeBeleg

        oMdeBelegSoll.Initialize(man, OfficeLine.Integration.BasicFunctions.ManJahr, mdeBelegArt)

        ' A blank document code leaves whatever Initialize set.
        If Not String.IsNullOrWhiteSpace(belegart) Then
            oMdeBelegSoll.Belegkennzeichen = belegart
        End If

        oMdeBelegSoll.MdeErfasser = man.Benutzer.Name
        ' The document is flagged as a target document with automatic release.
        oMdeBelegSoll.IstSollBeleg = True
        oMdeBelegSoll.AutoFreigabe = True

        Return oMdeBelegSoll
    End Function

End Class
