' Applies palette corrections from a mobile data entry document to the production feedback records
' (Rueckmeldung) of a manufacturing order. For each palette reference, the counted base quantity
' is compared with the stock quantity. A surplus is pulled out of existing records, which a SQL
' query returns newest first; a shortfall creates a new record for the difference. All touched
' records go into one dictionary, and Save writes them together in a single database transaction.
' Afterwards, any finished orders that had to be reopened are closed again, and the
' PalettenManager from the base class carries every palette move between these steps.
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Tools
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports db = Renlarex.OfficeLine.Data
Imports wl = Renlarex.OfficeLine.Wawi.LagerEngine

Public Class MdeBuildPpsKorrektur
    Inherits MdeBuildBaseCore

    ''' <summary>
    ''' Holds every record changed in one run, keyed by its database ID. Records created here use
    ''' negative keys from _currentRmId, so Save can write loaded and new records in one pass.
    ''' </summary>
    Private _rueckmeldungenChanged As Dictionary(Of Integer, Rueckmeldung)

    ''' <summary>
    ''' Holds the order IDs that PrepareRueckmeldungen had to reactivate; Execute closes each of
    ''' them after saving.
    ''' </summary>
    Private _faBelegeBeenden As List(Of Integer)
    ''' <summary>
    ''' Counter for the temporary keys of new records. It starts at zero and is decremented before
    ''' each use, which gives -1, -2 and so on.
    ''' </summary>
    Private _currentRmId As Integer
    ''' <summary>
    ''' Holds the palette reference being handled when a new record is created;
    ''' CreateMaterialRueckmeldung attaches only this palette.
    ''' </summary>
    Private _currentRefPal As MdePositionRefPal

    ''' <summary>
    ''' Sets up the base class and creates empty per-run collections. Execute relies on these
    ''' collections, so Initialize has to run first.
    ''' </summary>
    Public Overrides Function Initialize(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal belegjahr As Short, ByVal mdeBeleg As MdeBeleg, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal autoVerarbeiten As Boolean) As Boolean
        MyBase.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten)

        _rueckmeldungenChanged = New Dictionary(Of Integer, Rueckmeldung)()
        _faBelegeBeenden = New List(Of Integer)()
        Return True
    End Function

    ''' <summary>
    ''' Here ok works as a failure flag. It is True when preparation fails, Save fails or an
    ''' exception occurs, and the Finally block passes Not ok to UpdateBelegStatus as the success
    ''' state.
    ''' </summary>
    Public Overrides Sub Execute()
        Dim ok = True
        Try
            MdeBelegVorbereiten()

            OnMeterInit(New TaskMeterInitEventArgs("Rueckmeldungen werden vorbereitet", MdeBeleg.MdePositionen.Count))
            ' Palette moves in this run book stock. The setting is made before any palette is
            ' extracted or added.
            PalettenManager.BehaviorConfig.LagerWirkung = PalettenEnum.PalLagerWirkung.LagerBuchen
            If PrepareRueckmeldungen() Then
                ' When preparation fails, ok keeps its initial True. The method then leaves after
                ' closing the orders, and the document is marked failed.
                ok = Save() = False
            End If

            ' Orders reopened in PrepareRueckmeldungen are closed again whether or not
            ' preparation and Save have succeeded.
            For Each faBelId As Integer In _faBelegeBeenden
                PpsHelper.BeendeFertigungsauftrag(Man, faBelId)
            Next

            If ok Then Exit Sub

            ' The before and after hooks run only once Save has succeeded. A False from either one
            ' marks the document failed.
            ok = BeforeOLSave() = False
            If ok Then Exit Sub

            ok = AfterOLSave() = False
            If ok Then Exit Sub

        Catch ex As Exception
            LogError(ex, Errors)
            ok = True
        Finally
            ' Runs on every path, including an early Exit Sub. Errors are copied into the
            ' document's own collection unless both are the same object; then the status is
            ' persisted and the meter removed.
            UpdateBelegStatus(Not ok, 0, "")
            If Not MdeBeleg.Errors Is Errors Then
                Errors.CopyTo(MdeBeleg.Errors)
            End If
            SaveBelegStatus()
            OnMeterRemove(New EventArgs())
        End Try
    End Sub


    ''' <summary>
    ''' Writes every collected record and its palettes inside one transaction on the main
    ''' connection. Returns True only when no errors were recorded; with AutoVerarbeiten, warnings
    ''' count too. The transaction is committed even when errors are present, and only the return
    ''' value reports them.
    ''' </summary>
    Private Function Save() As Boolean
        Dim ok As Boolean

        Dim sqlCommit As Boolean = False
        Dim hasErrors As Boolean

        Try
            Man.MainDevice.GenericConnection.BeginTransaction()
            ' sqlCommit marks an open transaction, and while it is True the Finally block rolls
            ' back. This covers exceptions as well as the jump to FINISHED after a failed record
            ' save.
            sqlCommit = True

            PalettenManager.ExecuteBeforeOL()
            PalettenManager.IgnoreGARRITIX = True

            Dim palProvider As IPalettenDataProvider = Nothing
            palProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()

            For Each rueckmeldungsPair As KeyValuePair(Of Integer, Rueckmeldung) In _rueckmeldungenChanged

                ' Binds the palette manager to each record before that record is deleted or saved.
                PalettenIntegrationFactory.SetPalettenManager(PalettenManager, rueckmeldungsPair.Value)

                ' A record whose quantity has dropped to zero, for example because all its
                ' palettes were extracted, is deleted instead of saved.
                If rueckmeldungsPair.Value.Menge = 0 Then
                    rueckmeldungsPair.Value.Delete(False, False)
                    Continue For
                End If

                ' Rebuilds the record's message text from its current palettes before the save.
                rueckmeldungsPair.Value.Meldung = getMessageFromPaletten(Man, rueckmeldungsPair.Value)

                If Not rueckmeldungsPair.Value.Save(False, True, False) Then
                    rueckmeldungsPair.Value.Errors.CopyTo(Errors)
                    ok = False
                    GoTo FINISHED
                End If

                ' Reads the palettes back for this record and saves them along with it.
                palProvider.Save(Man, palProvider.GetPaletten(Man, rueckmeldungsPair.Value), rueckmeldungsPair.Value)

            Next

            palProvider = Nothing

            PalettenManager.ExecuteAfterOL()

            If (AutoVerarbeiten) Then
                hasErrors = Errors.NumberOfWarnings > 0
            End If

            If Not hasErrors Then
                hasErrors = Errors.NumberOfErrors > 0
            End If

            Man.MainDevice.GenericConnection.CommitTransaction()
            ' Cleared right after the commit so that the Finally block does not roll back
            ' committed work.
            sqlCommit = False

            Return hasErrors = False

        Catch ex As Exception
            LogError(ex, Errors)
            Return False

        Finally
            If sqlCommit Then
                Man.MainDevice.GenericConnection.RollbackTransaction()
                sqlCommit = False
            End If
        End Try

FINISHED:
        Return ok
    End Function

    ''' <summary>
    ''' Returns the record with this ID, loading and caching it on first use. Several query rows or
    ''' palettes that hit the same record therefore change one shared instance. If the load fails,
    ''' its errors are copied to Errors, but the instance is still cached and returned.
    ''' </summary>
    Private Function GetRueckmeldungRueckmeldungenExtracted(rueckmeldungId As Integer) As Rueckmeldung
        If _rueckmeldungenChanged.ContainsKey(rueckmeldungId) Then
            Return _rueckmeldungenChanged(rueckmeldungId)
        End If

        Dim newRueckmeldung As New Rueckmeldung()
        newRueckmeldung.Init(Man)
        If Not newRueckmeldung.Load(rueckmeldungId, 0) Then
            newRueckmeldung.Errors.CopyTo(Errors)
        End If
        _rueckmeldungenChanged.Add(rueckmeldungId, newRueckmeldung)
        Return newRueckmeldung
    End Function

    ''' <summary>
    ''' Removes the palette of mdePosPal from existing records until mengeRequired, passed by
    ''' reference, reaches zero or below; the caller then sees what is left. Example: mengeRequired
    ''' is 6 and the first record gives up 10 after conversion, leaving -4. The palette is then put
    ''' back on that record with the old position minus the MDE position, and the loop stops at the
    ''' next row.
    ''' </summary>
    Private Sub PrepareRueckmeldungenPalette(mdePosPal As MdePositionRefPal, ByRef mengeRequired As Decimal, faBelId As Integer)
        Dim sdr As db.IGenericReader = Nothing

        Dim oldPosPal As belnetor.OfficeLine.Integration.Paletten.IPalettePosition = Nothing
        Dim substractPos As wl.LagerPosition = Nothing
        Dim palProvider As IPalettenDataProvider = Nothing

        Dim oldPaletten As PalettenCollectionBase = Nothing
        Dim oldIncompatiblPaletten As New belnetor.OfficeLine.Integration.Paletten.PalettenCollectionBase(Man, Nothing, Nothing)

        Try

            sdr = Man.MainDevice.GenericConnection.ExecuteReader(GetRueckmeldungenQry(mdePosPal, faBelId))

            Do While sdr.Read()

                ' Stops as soon as the required quantity is covered, so the remaining rows are not
                ' read.
                If mengeRequired <= 0 Then
                    Exit Do
                End If

                faBelId = sdr.GetInt32("BelId")

                If palProvider Is Nothing Then
                    palProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
                End If

                Dim currentRueckmeldung As Rueckmeldung = GetRueckmeldungRueckmeldungenExtracted(sdr.GetInt32("RueckmeldungID"))
                Dim removedQty As Decimal = 0
                Dim oldMenge As Decimal = currentRueckmeldung.Menge

                ' Captures the record's palettes before extraction, because the restore loop below
                ' needs them.
                oldPaletten = palProvider.GetPaletten(Man, currentRueckmeldung)

                PalettenManager.ExtractPalette(mdePosPal.Versandeinheit, mdePosPal.Belegjahr, currentRueckmeldung)

                ' The drop in the record's quantity caused by extracting the MDE palette is the
                ' amount taken from this record.
                Dim newMenge = currentRueckmeldung.Menge
                removedQty = oldMenge - newMenge

                ' Every palette listed for the record before extraction is cloned and then
                ' extracted, walking from the end of the collection. The clones are re-added
                ' further down.
                For i = oldPaletten.Count - 1 To 0 Step -1
                    Dim oldpalette As Integration.Paletten.IPalette = oldPaletten(i)
                    ' A clone is kept before each palette is extracted. The clones are
                    ' re-added to this same record below.
                    oldIncompatiblPaletten.Add(oldpalette.Clone(True))

                    PalettenManager.ExtractPalette(oldpalette.Versandeinheit, oldpalette.Belegjahr, currentRueckmeldung)
                Next

                ' Lowers the remaining requirement by the removed quantity, converted with the
                ' record's conversion factor and base decimal places.
                mengeRequired -= Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(removedQty, currentRueckmeldung.UmrechnungsfaktorLme, True, currentRueckmeldung.NksBasis, 0)

                ' Too much was removed. The palette is put back with what remains after
                ' subtracting the MDE position.
                If mengeRequired < 0 Then

                    ' Subtracting the MDE position from the stock palette position gives the
                    ' quantity to put back. Its Menge is derived from MengeBasis using the
                    ' record's factor and stock decimal places.
                    oldPosPal = PalettenManager.GetPalettePos(mdePosPal.Versandeinheit, mdePosPal.Belegjahr, mdePosPal.StID)
                    substractPos = belnetor.OfficeLine.Integration.LagerIntegration.SubstractLagerPosition(oldPosPal.ToLagerPosition(), mdePosPal.Parent.ToLagerPos())

                    substractPos.Menge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(substractPos.MengeBasis, currentRueckmeldung.UmrechnungsfaktorLme, False, currentRueckmeldung.NksLager, 0)
                    PalettenManager.AddPalette(mdePosPal.PalettePosition, substractPos, Nothing, Nothing, currentRueckmeldung)

                    ' The record's good quantity, total quantity and storage positions all grow by
                    ' the re-added amount, and the storage positions' base quantities are
                    ' refreshed.
                    currentRueckmeldung.MengeGut += substractPos.Menge
                    currentRueckmeldung.Menge += substractPos.Menge

                    belnetor.OfficeLine.Integration.LagerIntegration.AddLagerPos(currentRueckmeldung.Lagerplaetze, substractPos)

                    belnetor.OfficeLine.Integration.LagerIntegration.RefreshLagerposBasisMenge(currentRueckmeldung.Lagerplaetze, currentRueckmeldung.UmrechnungsfaktorLme, currentRueckmeldung.NksBasis)

                    mengeRequired -= substractPos.MengeBasis

                End If

                ' Re-adds each position of every cloned palette to the record. Menge and MengeGut
                ' rise by the same amount, and the storage position is added.
                For Each oldMove As Integration.Paletten.IPalette In oldIncompatiblPaletten
                    For Each oldPosition As Integration.Paletten.IPalettePosition In oldMove.Positionen
                        Dim lPos As wl.LagerPosition = oldPosition.ToLagerPosition()
                        Dim move As Integration.Paletten.IPalettePosition = PalettenManager.GetPalettePos(oldPosition.Versandeinheit, oldPosition.Belegjahr, oldPosition.StID)
                        PalettenManager.AddPalette(move, lPos, Nothing, Nothing, currentRueckmeldung)
                        currentRueckmeldung.MengeGut += lPos.Menge
                        currentRueckmeldung.Menge += lPos.Menge

                        belnetor.OfficeLine.Integration.LagerIntegration.AddLagerPos(currentRueckmeldung.Lagerplaetze, lPos)
                    Next
                Next

                ' Cleared per row so that clones from one record are never added to the next.
                oldIncompatiblPaletten.Clear()

                belnetor.OfficeLine.Integration.LagerIntegration.RefreshLagerposBasisMenge(currentRueckmeldung.Lagerplaetze, currentRueckmeldung.UmrechnungsfaktorLme, currentRueckmeldung.NksBasis)


            Loop

        Catch
            Throw
        Finally

            ' The reader is disposed on every path. Exceptions are rethrown unchanged to
            ' PrepareRueckmeldungen, which logs them.
            ToolsErrors.DisposeReader(sdr)

        End Try


    End Sub

    ''' <summary>
    ''' Compares each palette reference of the document with current stock and queues the needed
    ''' changes in _rueckmeldungenChanged. The meter is updated once per position, and a cancel
    ''' there returns False with error 25020. Exceptions for a single palette are logged and
    ''' processing continues, so the result is True only when no errors were recorded at all.
    ''' </summary>
    Private Function PrepareRueckmeldungen() As Boolean
        For Each position As MdeBelegPosition In MdeBeleg.MdePositionen

            Dim cancelMeterEventArgs As New TaskMeterUpdateEventArgs()
            OnMeterUpdate(cancelMeterEventArgs)
            If cancelMeterEventArgs.Cancel Then
                Errors.AppendError(25020, My.Resources.ErrorCanceledByUser)
                Return False
            End If

            For Each mdeposRef As MdePositionReferenz In position.MdePosReferenzen
                For Each mdePosPal As MdePositionRefPal In mdeposRef.MdePosRefPaletten
                    If Not ValidatePalette(mdePosPal) Then
                        Return False
                    End If
                    Try
                        Dim joinedMenge As Decimal = 0

                        Dim oldPosPal As belnetor.OfficeLine.Integration.Paletten.IPalettePosition = Nothing

                        ' Example: the MDE counts 10 in base units and a palette in stock holds 4,
                        ' so 6 must come out of existing records. With 3 counted the result is -1,
                        ' and a new record for 1 is created. A palette that is not in stock
                        ' subtracts nothing.
                        joinedMenge = mdePosPal.MengeBasis
                        oldPosPal = PalettenManager.GetPalettePos(mdePosPal.Versandeinheit, mdePosPal.Belegjahr, mdePosPal.StID)

                        If oldPosPal.ParentPalette.IstInBestand Then
                            joinedMenge -= oldPosPal.MengeBasis
                        End If

                        ' Nothing needs correcting when the count and the stock agree.
                        If joinedMenge = 0 Then Continue For

                        ' A finished order is reopened so its records can be changed. Only orders
                        ' that were actually reopened are remembered for closing again.
                        If PpsHelper.ReaktiviereBeendetenFertigungsauftrag(Man, MdeBeleg.FaBelID) Then _faBelegeBeenden.Add(MdeBeleg.FaBelID)

                        If joinedMenge > 0 Then

                            PrepareRueckmeldungenPalette(mdePosPal, joinedMenge, MdeBeleg.FaBelID)

                            ' Anything left after all matching records have been scanned means
                            ' they cannot cover the quantity. The thrown error is logged by the
                            ' Catch below.
                            If joinedMenge > 0 Then
                                Throw New OfficeLineException(25020, "Nicht genug Rueckmeldungen gefunden")
                            End If

                        Else
                            ' CreateMaterialRueckmeldung reads this field to pick the palette.
                            _currentRefPal = mdePosPal
                            CreateMaterialRueckmeldung(mdeposRef, Math.Abs(joinedMenge))
                        End If

                    Catch ex As Exception
                        LogError(ex, Errors)
                    End Try
                Next
            Next
        Next
        OnMeterRemove(New EventArgs())
        Return Errors.NumberOfErrors = 0
    End Function

    ''' <summary>
    ''' Builds SQL that lists records of this Mandant and of type PPS_RUECK_TYP_AR that hold the
    ''' palette given by Versandeinheit and Belegjahr, restricted to the order when fabelId is
    ''' positive. The batch and serial-number tables are joined and filtered only when the MDE
    ''' position carries batches or serial numbers. Sorting by record ID descending means the newest
    ''' records are used first.
    ''' </summary>
    Private Function GetRueckmeldungenQry(mdePosPal As MdePositionRefPal, fabelId As Integer) As String
        Dim sb As New System.Text.StringBuilder

        Dim hasChargen As Boolean = mdePosPal.Parent.MdePosRefChargen.Count > 0
        Dim hasSeriennr As Boolean = mdePosPal.Parent.MdePosRefSeriennummern.Count > 0

        sb.Append("SELECT abaPpsPaletten.RueckmeldungID, ELBELORPpsRueckmeldungen.BelId, ELBELORPpsRueckmeldungen.Menge ")
        sb.Append(" FROM ELBELORPpsRueckmeldungen WITH(READUNCOMMITTED) ")

        sb.Append(" INNER JOIN abaPpsPaletten WITH(READUNCOMMITTED) ")
        sb.Append(" ON ELBELORPpsRueckmeldungen.Mandant = abaPpsPaletten.Mandant ")
        sb.Append(" AND ELBELORPpsRueckmeldungen.RueckmeldungID = abaPpsPaletten.RueckmeldungID ")

        sb.Append(" INNER JOIN abaPpsPalettenPos WITH(READUNCOMMITTED) ")
        sb.Append(" ON abaPpsPalettenPos.Mandant = abaPpsPaletten.Mandant ")
        sb.Append(" AND abaPpsPalettenPos.Versandeinheit = abaPpsPaletten.Versandeinheit ")
        sb.Append(" AND abaPpsPalettenPos.BelegJahr = abaPpsPaletten.BelegJahr ")
        sb.Append(" AND abaPpsPalettenPos.RueckmeldungID = abaPpsPaletten.RueckmeldungID ")

        If hasChargen Then
            sb.Append(" INNER JOIN abaPpsPalettenPosChargen WITH(READUNCOMMITTED) ")
            sb.Append(" ON abaPpsPalettenPos.Mandant = abaPpsPalettenPosChargen.Mandant ")
            sb.Append(" AND abaPpsPalettenPos.Versandeinheit = abaPpsPalettenPosChargen.Versandeinheit ")
            sb.Append(" AND abaPpsPalettenPos.BelegJahr = abaPpsPalettenPosChargen.BelegJahr ")
            sb.Append(" AND abaPpsPalettenPos.StId = abaPpsPalettenPosChargen.StId ")
            sb.Append(" AND abaPpsPalettenPos.RueckmeldungID = abaPpsPalettenPosChargen.RueckmeldungID ")
        End If

        If hasSeriennr Then
            sb.Append(" INNER JOIN abaPpsPalettenPosSerienNr WITH(READUNCOMMITTED) ")
            sb.Append(" ON abaPpsPalettenPos.Mandant = abaPpsPalettenPosSerienNr.Mandant ")
            sb.Append(" AND abaPpsPalettenPos.Versandeinheit = abaPpsPalettenPosSerienNr.Versandeinheit ")
            sb.Append(" AND abaPpsPalettenPos.BelegJahr = abaPpsPalettenPosSerienNr.BelegJahr ")
            sb.Append(" AND abaPpsPalettenPos.StId = abaPpsPalettenPosSerienNr.StId ")
            sb.Append(" AND abaPpsPalettenPos.RueckmeldungID = abaPpsPalettenPosSerienNr.RueckmeldungID ")
        End If

        sb.AppendFormat(" WHERE ELBELORPpsRueckmeldungen.Mandant = {0} ", Man.Id)
        ' The "d" format writes the enum value as its number.
        sb.AppendFormat(" AND ELBELORPpsRueckmeldungen.Typ = {0} ", MdeEnum.PPS_RUECK_TYPEN.PPS_RUECK_TYP_AR.ToString("d"))
        sb.AppendFormat(" AND abaPpsPaletten.Versandeinheit = {0} ", mdePosPal.Versandeinheit)
        sb.AppendFormat(" AND abaPpsPaletten.BelegJahr = {0} ", mdePosPal.Belegjahr)

        If fabelId > 0 Then
            sb.AppendFormat(" AND ELBELORPpsRueckmeldungen.BelId = {0} ", fabelId)
        End If

        If hasChargen Then
            sb.AppendFormat(" AND abaPpsPalettenPosChargen.Charge IN ({0}) ", clauseChargen(mdePosPal))
        End If

        If hasSeriennr Then
            sb.AppendFormat(" AND abaPpsPalettenPosSerienNr.Seriennummer IN ({0}) ", clauseSerienNr(mdePosPal))
        End If

        sb.Append(" ORDER BY ELBELORPpsRueckmeldungen.RueckmeldungID DESC ")

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Joins the batch numbers of the parent position into a comma-separated list of SQL string
    ''' literals for the IN clause. It is called only when at least one batch exists.
    ''' </summary>
    Private Function clauseChargen(mdePosPal As MdePositionRefPal) As String
        Dim sb As New System.Text.StringBuilder()

        For Each posCharge As MdePositionRefCh In mdePosPal.Parent.MdePosRefChargen
            If sb.Length > 0 Then sb.Append(", ")
            sb.Append(SqlStrings.ToSqlString(posCharge.Charge))
        Next

        Return sb.ToString()

    End Function

    ''' <summary>
    ''' Joins the parent position's serial numbers in the same way; it is called only when at least
    ''' one serial number exists.
    ''' </summary>
    Private Function clauseSerienNr(mdePosPal As MdePositionRefPal) As String
        Dim sb As New System.Text.StringBuilder()

        For Each posSeriennr As MdePositionRefSn In mdePosPal.Parent.MdePosRefSeriennummern
            If sb.Length > 0 Then sb.Append(", ")
            sb.Append(SqlStrings.ToSqlString(posSeriennr.Seriennummer))
        Next

        Return sb.ToString()

    End Function

    Private Function ValidatePalette(mdeposPal As MdePositionRefPal) As Boolean

        Dim currentPalette = mdeposPal.Palette
        Return True

    End Function

    Private Sub CreateMaterialRueckmeldung(mdePosRef As MdePositionReferenz, mengeRequired As Decimal)

        ' When the source storage ID is zero, the position's storage place ID is copied in before
        ' the record is initialised.
        If mdePosRef.Parent.HerkunftsLPKennung = 0 Then
            mdePosRef.Parent.HerkunftsLPKennung = mdePosRef.Parent.LagerplatzID
        End If

        ' Creates a new record for the order with the given quantity. Only the palette in
        ' _currentRefPal is attached to it, using the palette position minus the MDE position.
        Dim newRueckmeldung As Rueckmeldung = mdePosRef.InitPpsRueckmeldung(MdeBeleg.FaBelID, mengeRequired, Errors, "")

        For Each mdePosRefPal As MdePositionRefPal In mdePosRef.MdePosRefPaletten
            If mdePosRefPal IsNot _currentRefPal Then Continue For
            Dim palPosNew As wl.LagerPosition = belnetor.OfficeLine.Integration.LagerIntegration.SubstractLagerPosition(mdePosRefPal.PalettePosition.ToLagerPosition(), mdePosRefPal.Parent.ToLagerPos())
            PalettenManager.AddPalette(mdePosRefPal.PalettePosition, palPosNew, Nothing, Nothing, newRueckmeldung)
        Next

        ' A fresh negative key keeps each new record separate in the dictionary.
        _currentRmId -= 1
        _rueckmeldungenChanged.Add(_currentRmId, newRueckmeldung)

    End Sub

    ''' <summary>
    ''' Builds a record's message text from its palettes. The first palette is prefixed with a label
    ''' derived from the $PaletteLang$ token, and each later one follows a space and a new line.
    ''' Example: palettes A and B give the label, A, then a new line and B. No palettes give an
    ''' empty string.
    ''' </summary>
    Private Function getMessageFromPaletten(currentMandant As Renlarex.OfficeLine.Engine.Mandant, rm As Renlarex.OfficeLine.Pps.RueckmeldungEngine.Rueckmeldung) As String
        Dim palProvider = PalettenIntegrationFactory.CreatePalettenDataProvider()
        Dim paletten = palProvider.GetPaletten(currentMandant, rm)
        Dim result As String = ""
        For Each pal In paletten
            If Not String.IsNullOrEmpty(result) Then
                result = $"{result} {vbNewLine}"
            Else
                result = MdeBasicFunctions.MdeReplaceBezVersandeinheit(currentMandant, "$PaletteLang$")
            End If
            result = $"{result} {pal.ToString()}"
        Next
        Return result
    End Function

End Class
