' Turns scanned pallets into stock and production bookings for one mandant, in two stages.
' Execute1 walks the pallets chosen by VerarbeitenDataProvider and locks each one under a named
' semaphore. It runs GARRITIX hooks before and after each pallet. Inside one transaction per
' pallet it books the pallet as a plain stock movement (executeLager) or as a production report
' for a BRARARIX order (executeFa) or an internal order (executeIFa), then saves it as scanned and
' in stock. The Execute2 methods then report whole orders as finished, either as a retrograde
' total report or as one summed material withdrawal, and flag each pallet as confirmed or failed.
' Failures are mostly logged into the shared Errors collection rather than thrown to the caller.
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine

Imports Renlarex.OfficeLine
Imports Renlarex.Core
Imports Renlarex.Core.MultiUser
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.OfficeLine.Wawi.Basic
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum

''' <summary>
''' One instance works for one mandant. Errors is shared by every method and cleared per pallet in
''' Execute1, so callers read it after each call.
''' </summary>
Public Class VerarbeitenManager

    ''' <summary>
    ''' Name of the serialization handle taken by serialisierungPalettenVerarbeiten; the semaphores
    ''' in Execute1 are named from resource texts instead.
    ''' </summary>
    Public Const SEMA_NAME_PALETTEN_SCAN_VERARBEITEN As String = "gescannte Paletten verarbeiten"

    ''' <summary>
    ''' Backing store for Errors, created on first read; booking steps copy their messages here.
    ''' </summary>
    Private _errors As ApplicationStateInfo

    ''' <summary>
    ''' Raised with the number of finished items and the total, starting at zero before the first
    ''' item.
    ''' </summary>
    Public Event Progress As EventHandler(Of ProgressEventArgs)

    Public Event Status As StatusEventHandler

    Private _man As Mandant

#Region " properties "
    ''' <summary>
    ''' Passed to abaIFA.Initialize and to the PalettenManager of executeLager; the constructor
    ''' always assigns it, so the field's initial True is overridden.
    ''' </summary>
    Public Property SilentMode() As Boolean
        Get
            Return _silentMode
        End Get
        Set(value As Boolean)
            If Equals(value, _silentMode) Then Return
            _silentMode = value
        End Set
    End Property

    Private _protokoll As Boolean
    Private _fAuftreage As BelegCollection

    ''' <summary>
    ''' Never returns Nothing: the collection is created lazily and kept for the life of the
    ''' instance, so messages accumulate until a method clears it.
    ''' </summary>
    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If (_errors Is Nothing) Then
                _errors = New ApplicationStateInfo
            End If
            Return _errors
        End Get
    End Property

#End Region
    Private _paletten As PalettenCollection


#Region " contsructor "

    ''' <summary>
    ''' Callers test Failed on the returned semaphore instead of catching an exception; the lock
    ''' mode value is passed through as given.
    ''' </summary>
    Private Function aquireSemaphore(ByVal semaname As String) As Semaphore
        Return _man.MultiUserServiceMain.AquireSemaphore(semaname, "", CType(2, SemaphoreLockMode))
    End Function

    ''' <summary>
    ''' A missing mandant fails at once, since every later step reads settings and the database
    ''' through it.
    ''' </summary>
    Public Sub New(ByVal man As Mandant, ByVal protokoll As Boolean, silentMode As Boolean)
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        _man = man
        _silentMode = silentMode
        _protokoll = protokoll
        _fAuftreage = New BelegCollection()
        _paletten = New PalettenCollection(_man, Nothing, Nothing)
    End Sub
#End Region

#Region " execute "

    ''' <summary>
    ''' The initializer only holds until the constructor assigns the caller's silentMode.
    ''' </summary>
    Private _silentMode As Boolean = True

    ''' <summary>
    ''' Books every pallet returned by getPaletten4Verarbeiten1 for the given order, job, dispatch
    ''' unit, year and movement type. A run-wide semaphore guards the whole call and a per-pallet
    ''' semaphore guards each pallet. A pallet that is already flagged, locked elsewhere or skipped
    ''' by the GARRITIX hook is passed over without a booking. Each pallet commits or rolls back on
    ''' its own, so one failure does not undo earlier pallets.
    ''' </summary>
    Public Sub Execute1(ByVal faBelId As Integer, varianteProduktion As String, ByVal jobID As Integer, ByVal versandeinheit As String, ByVal belegJahr As Short, lagerbewegungsart As String, istManuellGescannt As Boolean)
        Dim semaVarianteProduktion As Semaphore = Nothing

        Try
            ' An empty variant is replaced by the mandant's configured variant, so the dispatch
            ' below compares against that.
            If String.IsNullOrEmpty(varianteProduktion) Then
                varianteProduktion = Basic.BasicFunctions.GetVarianteProduktion(_man)
            End If

            Dim updatePALRueckverfolgbarkeit As Boolean
            If (_man.PropertyManager.PropertiesAllUsers.GetInt32(250203941, 0) = 1) Then
                updatePALRueckverfolgbarkeit = True
            End If

            ' The run-wide lock name is the resource text with its placeholders replaced. If a
            ' concurrent run holds it, this call returns at once, and Finally still hands the
            ' failed handle to DisposeSemaphore.
            semaVarianteProduktion = aquireSemaphore(Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.VerarbeitungVersandeinheitenExecute))

            If (semaVarianteProduktion.Failed) Then Exit Sub

            ' Empty means the configured default movement type; "-1" and the literal choice text
            ' both mean no movement type. Example: "-1" with variant KEINE_PPS becomes an empty
            ' string, so nurLager stays False.
            If String.IsNullOrEmpty(lagerbewegungsart) Then
                lagerbewegungsart = _man.PropertyManager.PropertiesAllUsers.GetString(250203922, Nothing)
            ElseIf lagerbewegungsart = "-1" Or lagerbewegungsart = "<nur Versandeinheiten in Bestand nehmen>" Then
                lagerbewegungsart = ""
            End If

            Dim nurLager As Boolean
            Dim rueckmeldungsTyp As Short
            ' Only a KEINE_PPS run that keeps a movement type books pure stock movements. Because
            ' of the ElseIf, rueckmeldungsTyp then stays 0; it also stays 0 when the setting
            ' itself is 0.
            If (Not String.IsNullOrEmpty(lagerbewegungsart)) And (varianteProduktion = Basic.abaEnum.VAR_PROD_KEINE_PPS) Then
                nurLager = True
            ElseIf (_man.PropertyManager.PropertiesAllUsers.GetInt32(250203924) <> 0) Then
                rueckmeldungsTyp = _man.PropertyManager.PropertiesAllUsers.GetInt16(250203924)
            End If

            ' The pallets are loaded once before any lock is taken, and anzPal is fixed from this
            ' load.
            Dim palCollection As PalettenCollection = VerarbeitenDataProvider.getPaletten4Verarbeiten1(_man, varianteProduktion, faBelId, jobID, versandeinheit, belegJahr, lagerbewegungsart)
            Dim anzPal As Integer = palCollection.Count
            Dim aktPal As Integer = 0
            RaiseEvent Progress(Me, New ProgressEventArgs(0, 0, aktPal, anzPal, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.StatusPalettenVerarbeiten)))

            Dim semaPalette As Semaphore = Nothing

            For Each pal As Palette In palCollection
                Try
                    ' Cleared for every pallet, even ones skipped right after. When the loop ends,
                    ' Errors therefore holds only the messages of the last pallet reached and of
                    ' any later outer failure.
                    Errors.Clear()

                    Dim semaName As New System.Text.StringBuilder
                    semaName.Append(Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.VerarbeitungVersandeinheitenExecute))
                    ' The name is the run name followed by the replaced short pallet term, ": "
                    ' and the pallet text, so concurrent runs only contend for the same pallet.
                    semaName.AppendFormat("{0}: {1}", Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PaletteKurz"), pal.ToString)

                    semaPalette = aquireSemaphore(String.Format(semaName.ToString))
                    ' Continue For still runs Finally, so the per-pallet handle is disposed
                    ' whether or not it was acquired.
                    If (semaPalette.Failed) Then
                        Continue For
                    End If

                    ' Pallets already flagged as scan-processed are never booked twice by this
                    ' loop.
                    If pal.IstScanVerarbeitet Then
                        Continue For
                    End If

                    ' A pallet without a storage place takes its target place; a transport unit's
                    ' own target place can still override it below.
                    If (pal.LagerplatzID = 0) Then
                        pal.LagerplatzID = pal.ZielLagerplatzId
                    End If
                    ' The pre-processing GARRITIX list gets the pallet and the run data and may
                    ' set SkipVerarbeiten to leave this pallet untouched. It runs before the
                    ' pallet's transaction begins.
                    Dim garritixContext As GARRITIXContextVerarbeiten = New GARRITIXContextVerarbeiten
                    garritixContext.IstManuellGescannt = istManuellGescannt
                    garritixContext.JobID = jobID
                    garritixContext.Palette = pal
                    garritixContext.VarianteProduktion = varianteProduktion
                    _man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.RueckverfolgbarkeitScanTorsten4), garritixContext)

                    If (garritixContext.SkipVerarbeiten) Then
                        Continue For
                    End If

                    ' Comparing an Integer with Nothing compares with 0. Any non-zero target place
                    ' of the transport unit therefore replaces the pallet's place, while 0 keeps
                    ' the place chosen above.
                    Dim transporteinheitLagerPlatzId As Integer = BasicFunctions.TransporteinheitGetZielLagerplatzID(_man, pal.Transporteinheit)

                    If (transporteinheitLagerPlatzId <> Nothing) Then
                        pal.LagerplatzID = transporteinheitLagerPlatzId
                    End If

                    ' A named transport unit that does not exist yet is created at the pallet's
                    ' place. A failed creation only leaves messages in Errors, which make
                    ' executeLager abort this pallet if that path runs.
                    If (Not String.IsNullOrEmpty(pal.Transporteinheit)) Then
                        If (Not BasicFunctions.TransporteinheitExist(_man, pal.Transporteinheit)) Then
                            If (Not BasicFunctions.TransporteinheitErstellen(_man, pal.Transporteinheit, pal.LagerplatzID, Errors)) Then
                            End If
                        End If
                    End If

                    ' One transaction per pallet covers the booking, the date changes and Save1;
                    ' the Catch below rolls it back.
                    _man.MainDevice.GenericConnection.BeginTransaction()

                    ' For a variant other than BRARARIX or INTERNE_FA, no booking runs here,
                    ' yet the pallet is still marked scanned and in stock below.
                    If nurLager Then
                        executeLager(pal, "", lagerbewegungsart)
                    Else
                        If varianteProduktion = Basic.abaEnum.VAR_PROD_BRARARIX Then
                            executeFa(pal, rueckmeldungsTyp)
                        ElseIf varianteProduktion = Basic.abaEnum.VAR_PROD_INTERNE_FA Then
                            executeIFa(pal, rueckmeldungsTyp)
                        Else
                        End If
                    End If

                    ' This must run before GescanntDatum is overwritten with the current time
                    ' below; otherwise the manufacturing date and shift would come from the
                    ' processing time instead of the scan. The setting is compared
                    ' case-insensitively with "Scandatum".
                    If (_man.PropertyManager.PropertiesAllUsers.GetString(250203939).ToUpper() = "Scandatum".ToUpper) Then
                        pal.Herstellungsdatum = pal.GescanntDatum
                        PalettenDataProvider.SetSchichtFromDate(_man, pal, pal.GescanntDatum)
                    End If

                    ' When this setting is 0, Execute2 exits without work, so the pallet is
                    ' flagged as done for the second stage right away.
                    If (_man.PropertyManager.PropertiesAllUsers.GetInt16(250203931) = 0) Then
                        pal.IstVerarbeitet2Fertigmeldung = True
                    End If

                    ' These flags are what later selections test, for example the query in
                    ' Execute2_obsolete (IstScanVerarbeitet = -1, IstVerarbeitet2Fertigmeldung =
                    ' 0). From here on the scan date holds the processing time.
                    pal.GescanntDatum = DateTime.Now
                    pal.IstScanVerarbeitet = True
                    pal.IstInBestand = True

                    pal.Recalc(True)
                    VerarbeitenDataProvider.Save1(_man, pal, istManuellGescannt)

                    ' Messages the pallet collected during booking are copied to Errors, but they
                    ' do not prevent the commit.
                    If (pal.Errors.Count > 0) Then
                        pal.Errors.CopyTo(Errors)
                    End If

                    _man.MainDevice.GenericConnection.CommitTransaction()

                    ' The post-processing GARRITIX list gets a fresh context and runs only after
                    ' the commit. An exception from it reaches the Catch, but it can no longer
                    ' undo the pallet's committed booking.
                    garritixContext = New GARRITIXContextVerarbeiten
                    garritixContext.IstManuellGescannt = istManuellGescannt
                    garritixContext.JobID = jobID
                    garritixContext.Palette = pal
                    garritixContext.VarianteProduktion = varianteProduktion
                    _man.ExecuteGARRITIX(RueckverfolgbarkeitGarritixHelper.GetDefinitionListname(Integration.abaEnum.abaGarritixListId.RueckverfolgbarkeitPaletteVerarbeitet), garritixContext)

                    ' Pallet messages are cleared only on success; on failure they are kept and
                    ' saved with the pallet.
                    pal.Errors.Clear()

                    ' Only completed pallets advance the counter, so skipped or failed pallets
                    ' leave aktPal below anzPal.
                    aktPal = aktPal + 1
                    RaiseEvent Progress(Me, New ProgressEventArgs(0, 0, aktPal, anzPal, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.StatusPalettenVerarbeiten)))
                Catch ex As Exception
                    ' The exception is logged to both the run and the pallet, and the transaction
                    ' is rolled back. The pallet is then saved again outside the transaction so
                    ' its error messages persist.
                    LogError(ex, Errors)
                    LogError(ex, pal.Errors)
                    _man.MainDevice.GenericConnection.RollbackTransaction()

                    VerarbeitenDataProvider.Save1(_man, pal, istManuellGescannt)
                Finally
                    DisposeSemaphore(semaPalette)

                End Try
            Next
        Catch ex As Exception
            ' Catches failures outside the per-pallet handling, such as loading the pallets;
            ' Finally always releases the run-wide semaphore handle.
            LogError(ex, Errors)
        Finally
            DisposeSemaphore(semaVarianteProduktion)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the second stage for every order returned by getAuftrage4Execute2, one by one through
    ''' the per-order overload. That overload re-reads its settings each time. KEINE_PPS returns at
    ''' once.
    ''' </summary>
    Public Sub Execute2(varianteProduktion As String)

        If (varianteProduktion = Basic.abaEnum.VAR_PROD_KEINE_PPS) Then
            Exit Sub
        End If

        Dim auftragsnummern As List(Of Integer) = VerarbeitenDataProvider.getAuftrage4Execute2(_man, varianteProduktion)

        If auftragsnummern.Count = 0 Then
            Exit Sub
        End If

        For Each auftragsnummer As Integer In auftragsnummern
            Execute2(auftragsnummer, varianteProduktion)
        Next

    End Sub

    ''' <summary>
    ''' Reports a BRARARIX order as finished. It reopens a finished order, lets Execute1 book any
    ''' pallets still open and lets Verarbeiten2 handle pending reports. GetExecute2LagerPos then
    ''' sums the remaining pallets into one stock position, which GesamtFmRetrograd posts in the
    ''' same transaction that flags the pallets.
    ''' </summary>
    Private Sub execute2Pps(faBelId As Integer, varianteProduktion As String, mitUnterbaugruppen As Boolean)
        Dim fertigungsAuftrag As Beleg = Nothing

        ' A reopened order is kept in fertigungsAuftrag so it can be ended again; Nothing means
        ' the order was open and stays open.
        Dim istBeendet As Boolean = ConversionHelper.ToBoolean(_man.MainDevice.Lookup.GetBoolean("IstBeendet", "ELBELORPpsFaBelege", String.Format("Mandant = {0} AND BelId = {1}", _man.Id, faBelId)))

        If (istBeendet) Then
            fertigungsAuftrag = New Beleg(_man)
            fertigungsAuftrag.Load(faBelId, False)
            fertigungsAuftrag.Reaktivieren(False, True, False)
        End If

        ' Books the order's open pallets with the default movement type and no job, unit or year
        ' filter. Their per-pallet transactions commit before the transaction below begins.
        Execute1(faBelId, varianteProduktion, 0, "", 0, "", False)

        Dim rueckmeldungen As PalettenRueckmeldungen = New PalettenRueckmeldungen(_man, faBelId, Nothing, Nothing, True, Nothing)
        rueckmeldungen.Verarbeiten2(faBelId)

        Dim data As LagerPositionWithPaletten = VerarbeitenDataProvider.GetExecute2LagerPos(_man, faBelId, varianteProduktion)

        ' Nothing left to report (zero or negative quantity): a reopened order is simply ended
        ' again.
        If data.Menge <= 0 Then
            If (Not fertigungsAuftrag Is Nothing) Then
                fertigungsAuftrag.BelegBeenden(faBelId, _man)
            End If
            Exit Sub
        End If

        Dim ok As Boolean = True
        ' The total report books onto the order's own stock place, replacing whatever place the
        ' provider set.
        data.PlatzHandle = PPSIntegration.GetFALagerplatzID(_man, faBelId)

        Dim istInTransaktion As Boolean = False

        Try

            _man.MainDevice.GenericConnection.BeginTransaction()
            istInTransaktion = True

            ' With subassemblies, the sub-orders are reported first for the same quantity, and
            ' that result seeds ok.
            If mitUnterbaugruppen Then
                ok = PPSIntegration.FertigMeldenUnterFa(_man, faBelId, data.Menge, Errors)
            End If

            Dim gesamtFertigMeldung As belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd = New belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd(_man)
            gesamtFertigMeldung.ProcessGesamtFertigMeldung(faBelId, data, mitUnterbaugruppen, False)

            ' If the retrograde report has errors, the boolean value of setting 250203979 replaces
            ' ok, whatever the sub-order step returned. Example: sub-orders succeed, the report
            ' has errors and the setting is 0, so ok becomes False, the transaction rolls back and
            ' the pallets are flagged failed.
            If (gesamtFertigMeldung.Errors.Count > 0) Then
                gesamtFertigMeldung.Errors.CopyTo(Errors)
                ok = ConversionHelper.ToBoolean(_man.PropertyManager.GetValue(250203979))
            End If

            ' Only on success are the pallets flagged confirmed and the reopened order ended, both
            ' inside the transaction that is then committed.
            If (ok) Then
                VerarbeitenDataProvider.UpdateExecute2PalettenOK(_man, data.PalettenKeys)

                If (Not fertigungsAuftrag Is Nothing) Then
                    fertigungsAuftrag.BelegBeenden(faBelId, _man)
                End If

                _man.MainDevice.GenericConnection.CommitTransaction()
                istInTransaktion = False

            Else
                ' The rollback comes before the pallets are flagged failed, so the failure flags
                ' survive. istInTransaktion is cleared first so Finally does not roll back a
                ' second time.
                _man.MainDevice.GenericConnection.RollbackTransaction()
                istInTransaktion = False

                VerarbeitenDataProvider.UpdateExecute2PalettenFailed(_man, data.PalettenKeys, Errors)
            End If

        Catch ex As Exception
            LogError(ex, Errors)
        Finally
            ' istInTransaktion is still True here only when an exception escaped between
            ' BeginTransaction and the commit or rollback.
            If istInTransaktion Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
            End If
            istInTransaktion = False
        End Try

    End Sub

    ''' <summary>
    ''' Reports an internal order as finished by summing its pallets into one abaIFA material
    ''' withdrawal. Unlike execute2Pps, it neither reopens the order nor runs Execute1 first. Only
    ''' INTERNE_FA is accepted.
    ''' </summary>
    Private Sub execute2IFa(faBelId As Integer, varianteProduktion As String, mitUnterbaugruppen As Boolean)
        If (varianteProduktion <> Basic.abaEnum.VAR_PROD_INTERNE_FA) Then
            Throw New ArgumentException("varianteProduktion")
        End If

        Dim ifabuchung As abaIFA = Nothing

        Dim ok As Boolean

        Dim versandeinheit As String = ""
        Dim belegjahr As Short
        ' Collects one key per pallet; all keys are later flagged confirmed or failed together.
        Dim palKeys As PalettenKeys = New PalettenKeys()

        Dim istInTransaktion As Boolean = False

        Try

            Dim rueckmeldungen As PalettenRueckmeldungen = New PalettenRueckmeldungen(_man, faBelId, Nothing, Nothing, True, Nothing)
            rueckmeldungen.Verarbeiten2(faBelId)

            Dim change As Boolean

            ' Rows must arrive grouped by Versandeinheit and BelegJahr: change is True only when
            ' the key differs from the previous row, so a pallet spread over non-adjacent rows
            ' would be added again. The comparison starts from an empty unit and year 0.
            Using rs As IGenericReader = _man.MainDevice.GenericConnection.ExecuteReader(VerarbeitenDataProvider.Execute2Select(_man, faBelId, varianteProduktion), False)
                While rs.Read
                    change = Not ((versandeinheit = ConversionHelper.ToString(rs.Item("Versandeinheit"))) And (belegjahr = ConversionHelper.ToInt16(rs.Item("BelegJahr"))))

                    versandeinheit = ConversionHelper.ToString(rs.Item("Versandeinheit"))
                    belegjahr = ConversionHelper.ToInt16(rs.Item("BelegJahr"))

                    If change Then
                        palKeys.Add(New PaletteKey(versandeinheit, belegjahr))
                    End If

                    ' The booking object is created on the first row. If Init fails, its messages
                    ' are copied, but rows keep being added and the withdrawal is still attempted.
                    If ifabuchung Is Nothing Then
                        ifabuchung = New abaIFA()
                        ifabuchung.Initialize(_man, Nothing, Me._silentMode)
                        If Not ifabuchung.Init(faBelId, True, mitUnterbaugruppen) Then
                            ifabuchung.Errors.CopyTo(Errors)
                        End If
                    End If

                    ' The first row of each pallet adds its base quantity, machine and
                    ' manufacturing date to the shared booking.
                    If change Then ifabuchung.AddMenge(ConversionHelper.ToDecimal(rs!PalMengeBasis), mitUnterbaugruppen, ConversionHelper.ToString(rs!MaschinenNr), ConversionHelper.ToDateTime(rs!Herstellungsdatum))
                End While
            End Using

            ' No rows means no booking object: nothing is booked, no transaction is opened and no
            ' pallet is flagged.
            If ifabuchung Is Nothing Then
                Exit Sub
            End If

            _man.MainDevice.GenericConnection.BeginTransaction()
            istInTransaktion = True

            ' The withdrawal and the confirmed flags commit together. On failure the rollback
            ' comes first and the failed flags are written outside the transaction.
            ok = ifabuchung.MaterialEntnahme2()

            If ok Then
                VerarbeitenDataProvider.UpdateExecute2PalettenOK(_man, palKeys)

                _man.MainDevice.GenericConnection.CommitTransaction()
                istInTransaktion = False
            Else
                _man.MainDevice.GenericConnection.RollbackTransaction()
                istInTransaktion = False

                ifabuchung.Errors.CopyTo(Errors)

                VerarbeitenDataProvider.UpdateExecute2PalettenFailed(_man, palKeys, Errors)
            End If

        Catch ex As Exception
            LogError(ex, Errors)
        Finally
            If (istInTransaktion) Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
            End If
            istInTransaktion = False
        End Try
    End Sub

    ''' <summary>
    ''' Per-order entry point of the second stage. Setting 250203931 selects the mode: 0 disables
    ''' it, 3 reports with subassemblies and any other value without (e.g. 2 gives
    ''' mitUnterbaugruppen False). Variants other than INTERNE_FA and BRARARIX do nothing.
    ''' </summary>
    Public Sub Execute2(faBelId As Integer, varianteProduktion As String)
        If (varianteProduktion = Basic.abaEnum.VAR_PROD_KEINE_PPS) Then
            Exit Sub
        End If

        Dim mitUnterbaugruppen As Boolean = False
        If _man.PropertyManager.PropertiesAllUsers.GetInt16(250203931) = 0 Then
            Exit Sub
        ElseIf _man.PropertyManager.PropertiesAllUsers.GetInt16(250203931) = 3 Then
            mitUnterbaugruppen = True
        Else
            mitUnterbaugruppen = False
        End If

        Dim updatePALRueckverfolgbarkeit As Boolean = False
        If (_man.PropertyManager.PropertiesAllUsers.GetInt32(250203941, 0) = 1) Then
            updatePALRueckverfolgbarkeit = True
        End If

        If varianteProduktion = Basic.abaEnum.VAR_PROD_INTERNE_FA Then
            execute2IFa(faBelId, varianteProduktion, mitUnterbaugruppen)

        ElseIf varianteProduktion = Basic.abaEnum.VAR_PROD_BRARARIX Then
            execute2Pps(faBelId, varianteProduktion, mitUnterbaugruppen)
        End If

    End Sub

    ''' <summary>
    ''' Does the whole second stage in one method for both production variants. With faId &gt; 0
    ''' only that order is handled; otherwise the orders come from a query over the pallet table.
    ''' For each order it books pending pallets through Execute1 and sums the rows of Execute2Select
    ''' into quantities, merged charges and serial numbers. It then posts one total report or
    ''' material withdrawal and flags every pallet as confirmed or failed.
    ''' </summary>
    Public Sub Execute2_obsolete(ByVal faId As Integer, varianteProduktion As String)
        Dim sbCmd As New System.Text.StringBuilder
        Dim anzPal As Integer
        Dim aktPal As Integer

        Dim aufträge As List(Of Integer)

        Dim waren As ChargenCollection
        Dim chargeEintrag As Charge

        Dim seriens As SeriennummernEintragCollection
        Dim serien As SeriennummernEintrag

        Dim rs As IGenericRecordset = Nothing

        Dim emPalette As Decimal
        Dim emMaterial As Decimal
        Dim emPalBasis As Decimal
        Dim dez As Short
        Dim ok As Boolean
        Dim newVs As Boolean

        Dim oldVs As String = ""
        Dim oldJahr As Short

        Dim ifabuchung As abaIFA = Nothing

        Dim mitUnterbaugruppen As Boolean
        Dim fmImJobNeu As Short

        Dim chargeFound As Boolean
        Dim serialFound As Boolean

        Dim palKeys As PalettenKeys

        Dim istInTransaktion As Boolean = False

        Try
            ' Setting 0 disables the stage, as in Execute2; values 2 and 3 choose below whether
            ' subassemblies are reported.
            fmImJobNeu = _man.PropertyManager.PropertiesAllUsers.GetInt16(250203931)

            If (fmImJobNeu = 0) Then
                Exit Sub
            End If

            Dim updatePALRueckverfolgbarkeit As Boolean

            If _man.PropertyManager.PropertiesAllUsers.GetInt32(250203941, 0) = 1 Then
                updatePALRueckverfolgbarkeit = True
            End If

            aufträge = New List(Of Integer)
            If faId > 0 Then
                aufträge.Add(faId)
            Else
                Dim table As String = Basic.BasicFunctions.TableFertigungsauftraege(_man, varianteProduktion)

                Try
                    ' Selects each order that has pallets scan-processed (stored as -1) but
                    ' neither confirmed nor failed in the second stage. The join to the order
                    ' table is added only for a PPS variant, and all reads are uncommitted.
                    sbCmd.AppendFormat("SELECT DISTINCT {0}.ProdAuftragNr", abaRVBStrings.TABLE_ABAPALETTEN)
                    sbCmd.AppendFormat(" FROM {0} WITH (ReadUnCommitted)", abaRVBStrings.TABLE_ABAPALETTEN)

                    If (varianteProduktion <> Basic.abaEnum.VAR_PROD_KEINE_PPS) Then
                        sbCmd.AppendFormat(" INNER JOIN {0} WITH(ReadUncommitted)", table)
                        sbCmd.AppendFormat("  ON ({0}.Mandant = {1}.Mandant)", table, abaRVBStrings.TABLE_ABAPALETTEN)
                        sbCmd.AppendFormat("  AND ({0}.BelID = {1}.ProdAuftragNr)", table, abaRVBStrings.TABLE_ABAPALETTEN)
                    End If

                    sbCmd.AppendFormat(" WHERE ({0}.Mandant = {1})", abaRVBStrings.TABLE_ABAPALETTEN, _man.Id)
                    sbCmd.AppendFormat(" AND ({0}.IstScanVerarbeitet = -1)", abaRVBStrings.TABLE_ABAPALETTEN)
                    sbCmd.AppendFormat(" AND ({0}.IstVerarbeitet2Fertigmeldung = 0)", abaRVBStrings.TABLE_ABAPALETTEN)
                    sbCmd.AppendFormat(" AND ({0}.IstVerarbeitet2FertigmeldungFehler = 0)", abaRVBStrings.TABLE_ABAPALETTEN)

                    rs = _man.MainDevice.GenericConnection.OpenRecordset(sbCmd.ToString)

                    ' Duplicate order numbers are skipped. A query error is logged and the loop
                    ' continues with whatever orders were read before it.
                    While Not (rs.EOF Or rs.BOF)
                        If Not aufträge.Contains(rs.GetInt32("ProdAuftragNr")) Then
                            aufträge.Add(rs.GetInt32("ProdAuftragNr"))
                        End If
                        rs.MoveNext()
                    End While

                Catch ex As Exception
                    LogError(ex, Errors)
                Finally
                    DisposeRecordset(rs)
                End Try
            End If

            ' Totals, reopen state and the booking object start fresh for every order.
            For Each auftrag As Integer In aufträge
                Dim gemeldeteMengeBasis As Decimal = 0
                Dim gemeldeteMenge As Decimal = 0
                Dim stateinfo As ApplicationStateInfo = New ApplicationStateInfo()
                Dim fallbackReopen As Boolean = False
                Dim fertigungsAuftrag As Beleg = Nothing
                ifabuchung = Nothing

                ' Only BRARARIX orders are reopened. fallbackReopen records whether Reaktivieren
                ' succeeded, and the order is ended again only in that case.
                If varianteProduktion = Basic.abaEnum.VAR_PROD_BRARARIX Then
                    Dim istBeendet As Boolean = ConversionHelper.ToBoolean(_man.MainDevice.Lookup.GetBoolean("IstBeendet", "ELBELORPpsFaBelege", String.Format("Mandant = {0} AND BelId = {1}", _man.Id, auftrag)))

                    If (istBeendet) Then
                        fertigungsAuftrag = New Beleg(_man)
                        fertigungsAuftrag.Load(auftrag, False)
                        fallbackReopen = fertigungsAuftrag.Reaktivieren(False, True, False)
                    End If
                End If

                Execute1(auftrag, varianteProduktion, 0, "", 0, "", False)

                Dim rueckmeldungen As PalettenRueckmeldungen = New PalettenRueckmeldungen(_man, auftrag, Nothing, Nothing, True, Nothing)
                rueckmeldungen.Verarbeiten2(auftrag)
                rueckmeldungen = Nothing

                ' An order with no rows left is ended again if it was reopened, then skipped.
                rs = _man.MainDevice.GenericConnection.OpenRecordset(VerarbeitenDataProvider.Execute2Select(_man, auftrag, varianteProduktion), False)

                If rs.BOF Or rs.EOF Then
                    DisposeRecordset(rs)
                    If fallbackReopen Then
                        fertigungsAuftrag.BelegBeenden(auftrag, _man)
                    End If
                    Continue For
                End If

                waren = New ChargenCollection
                seriens = New SeriennummernEintragCollection
                palKeys = New PalettenKeys

                ' Progress counts each row while reading and each pallet key while confirming, so
                ' the total is doubled. Example: 5 rows on 2 pallets give anzPal 10, and a
                ' successful run ends with aktPal 7.
                anzPal = rs.RecordCount * 2
                aktPal = 0

                RaiseEvent Progress(Me, New ProgressEventArgs(0, 0, aktPal, anzPal, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.StatusPalettenVerarbeiten)))

                Dim EM As Decimal

                While Not rs.EOF
                    ' A new pallet starts whenever unit or year differs from the previous row;
                    ' quantities and keys are taken only from that first row.
                    newVs = Not (oldVs = ConversionHelper.ToString(rs("Versandeinheit")) And oldJahr = ConversionHelper.ToInt16(rs("BelegJahr")))

                    oldVs = ConversionHelper.ToString(rs("Versandeinheit"))
                    oldJahr = ConversionHelper.ToInt16(rs("BelegJahr"))

                    emMaterial = 0

                    emPalette = ConversionHelper.ToDecimal(rs("PalMenge"))
                    emPalBasis = ConversionHelper.ToDecimal(rs("PalMengeBasis"))
                    EM = ConversionHelper.ToDecimal(rs("PalMengeLagerUmrechnung"))
                    dez = ConversionHelper.ToInt16(rs("PalMengeLagerNKS"))

                    ' A zero conversion factor is treated as 1 before Transform is applied to the
                    ' base quantity with dez decimals.
                    If EM = 0 Then

                        EM = 1

                    End If

                    emMaterial = ArtikelMengen.Transform(emPalBasis, EM, False, dez, 0)

                    If newVs Then
                        gemeldeteMengeBasis = gemeldeteMengeBasis + emPalBasis
                        gemeldeteMenge = gemeldeteMenge + emMaterial

                        'versandeinheiten sind eindeutig 
                        Dim palettenKey As PaletteKey = New PaletteKey(oldVs, oldJahr)
                        palKeys.Add(palettenKey)
                    End If

                    chargeFound = False

                    ' Charges are merged by name across all rows of the order: rows A 10, A 5 and
                    ' B 3 give A 15 and B 3. Rows without a charge add nothing.
                    If Not String.IsNullOrEmpty(ConversionHelper.ToString(rs("Charge"))) Then
                        For Each chargeEintrag In waren
                            If (chargeEintrag.Charge = ConversionHelper.ToString(rs("Charge"))) Then
                                chargeEintrag.Menge += ConversionHelper.ToDecimal(rs("ChargeMenge"))
                                chargeFound = True

                                Exit For
                            End If
                        Next

                        If Not chargeFound Then
                            chargeEintrag = New Charge
                            chargeEintrag.Charge = ConversionHelper.ToString(rs("Charge"))
                            chargeEintrag.Menge = ConversionHelper.ToDecimal(rs("ChargeMenge"))

                            waren.Add(chargeEintrag)
                        End If

                    End If

                    serialFound = False
                    ' Each serial number is collected once; repeats across rows are dropped.
                    If Not String.IsNullOrEmpty(ConversionHelper.ToString(rs("Seriennummer"))) Then
                        For Each serien In seriens
                            If ConversionHelper.ToString(serien.Seriennummer) = ConversionHelper.ToString(rs("Seriennummer")) Then
                                serialFound = True
                                Exit For
                            End If
                        Next

                        If Not serialFound Then
                            Dim neueSerie As New SeriennummernEintrag

                            neueSerie.Seriennummer = ConversionHelper.ToString(rs("Seriennummer"))
                            seriens.Add(neueSerie)
                        End If
                    End If

                    ' Any value other than 2 or 3 leaves mitUnterbaugruppen unchanged, initially
                    ' False.
                    If fmImJobNeu = 2 Then
                        mitUnterbaugruppen = False
                    ElseIf fmImJobNeu = 3 Then
                        mitUnterbaugruppen = True
                    End If

                    ' For internal orders, the abaIFA booking is created on the order's first row
                    ' and then gets one quantity per pallet.
                    If varianteProduktion = Basic.abaEnum.VAR_PROD_INTERNE_FA Then
                        If ifabuchung Is Nothing Then
                            ifabuchung = New abaIFA
                            ifabuchung.Initialize(_man, Nothing, Me._silentMode)
                            If Not ifabuchung.Init(auftrag, True, mitUnterbaugruppen) Then
                                ifabuchung.Errors.CopyTo(Errors)
                            End If
                        End If

                        If newVs Then ifabuchung.AddMenge(emPalBasis, mitUnterbaugruppen, ConversionHelper.ToString(rs("MaschinenNr")), ConversionHelper.ToDateTime(rs("Herstellungsdatum")))
                    End If

                    aktPal = aktPal + 1
                    RaiseEvent Progress(Me, New ProgressEventArgs(0, 0, aktPal, anzPal, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.StatusPalettenVerarbeiten)))
                    rs.MoveNext()
                End While
                DisposeRecordset(rs)

                ' All bookings of the order and its confirmed flags share one transaction, opened
                ' after the recordset is released.
                _man.MainDevice.GenericConnection.BeginTransaction()
                istInTransaktion = True

                If fmImJobNeu = 2 Then
                    mitUnterbaugruppen = False
                ElseIf fmImJobNeu = 3 Then
                    mitUnterbaugruppen = True
                End If

                ' For BRARARIX one stock position carries the summed quantities and merged
                ' charges of all pallets of the order.
                If varianteProduktion = Basic.abaEnum.VAR_PROD_BRARARIX Then
                    ' ok starts True and only the sub-order report can clear it; errors from the
                    ' total report are copied to Errors but do not change ok here.
                    ok = True
                    If mitUnterbaugruppen Then
                        ok = PPSIntegration.FertigMeldenUnterFa(_man, auftrag, gemeldeteMenge, Errors)
                    End If

                    Dim lagerPos As LagerPositionWithArtikel = New LagerPositionWithArtikel()
                    lagerPos.MengeBasis = gemeldeteMengeBasis
                    lagerPos.Menge = gemeldeteMenge
                    lagerPos.SeriennummernEintraege = seriens
                    lagerPos.ChargenCollection = waren.ToChargenEintragCollection
                    lagerPos.PlatzHandle = (PPSIntegration.GetFALagerplatzID(_man, auftrag))

                    Dim gesamtFertigMeldung As belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd = New belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd(_man)
                    gesamtFertigMeldung.ProcessGesamtFertigMeldung(auftrag, lagerPos, mitUnterbaugruppen, False)

                    If gesamtFertigMeldung.Errors.Count > 0 Then
                        gesamtFertigMeldung.Errors.CopyTo(Errors)
                    End If

                ElseIf varianteProduktion = Basic.abaEnum.VAR_PROD_INTERNE_FA Then
                    ok = ifabuchung.MaterialEntnahme2()
                End If

                ' Confirmed flags are written per pallet key inside the transaction, with the unit
                ' quoted through SqlStrings.ToSqlString.
                If ok Then
                    ' veritieren
                    For Each pal As PaletteKey In palKeys

                        aktPal = aktPal + 1
                        RaiseEvent Progress(Me, New ProgressEventArgs(0, 0, aktPal, anzPal, Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, My.Resources.StatusPalettenVerarbeiten)))

                        sbCmd = New System.Text.StringBuilder
                        sbCmd.AppendFormat("UPDATE {0} SET IstVerarbeitet2Fertigmeldung = -1 ", abaRVBStrings.TABLE_ABAPALETTEN)
                        sbCmd.AppendFormat(" WHERE (Mandant = {0})", _man.Id)
                        sbCmd.AppendFormat(" AND (Versandeinheit = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(pal.Versandeinheit))
                        sbCmd.AppendFormat(" AND (BelegJahr  = {0})", pal.BelegJahr)

                        _man.MainDevice.GenericConnection.ExecuteNonQuery(sbCmd.ToString)

                    Next
                End If

                If ok Then
                    If istInTransaktion Then
                        _man.MainDevice.GenericConnection.CommitTransaction()
                        istInTransaktion = False
                    End If
                Else
                    ' On failure everything is rolled back first. Each pallet is then flagged
                    ' failed, with the current Errors summary, outside the transaction.
                    DisposeRecordset(rs)
                    If istInTransaktion Then
                        _man.MainDevice.GenericConnection.RollbackTransaction()
                        istInTransaktion = False
                    End If

                    ' Fehlerhaft
                    For Each pal As PaletteKey In palKeys
                        sbCmd = New System.Text.StringBuilder
                        sbCmd.AppendFormat("UPDATE {0}", abaRVBStrings.TABLE_ABAPALETTEN)
                        sbCmd.Append(" SET IstVerarbeitet2FertigmeldungFehler = -1")
                        sbCmd.AppendFormat(", Verarbeitet2FertigmeldungMeldung = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(Me.Errors.GetDescriptionSummary))
                        sbCmd.AppendFormat(" WHERE (Mandant = {0})", _man.Id)
                        sbCmd.AppendFormat(" AND (Versandeinheit = {0})", Renlarex.Core.Tools.SqlStrings.ToSqlString(pal.Versandeinheit))
                        sbCmd.AppendFormat(" AND (BelegJahr  = {0})", pal.BelegJahr)

                        _man.MainDevice.GenericConnection.ExecuteNonQuery(sbCmd.ToString)

                    Next
                End If

                ' A reopened order is ended again whether the booking succeeded or failed.
                If fallbackReopen Then
                    fertigungsAuftrag.BelegBeenden(auftrag, _man)
                End If
            Next

        Catch ex As Exception
            LogError(ex, Errors)
        Finally
            ' Releases any recordset still open and rolls back when an exception escaped
            ' mid-transaction.
            DisposeRecordset(rs)
            If istInTransaktion Then
                _man.MainDevice.GenericConnection.RollbackTransaction()
                istInTransaktion = False
            End If
        End Try
    End Sub

#Region " interne. "

#Region " pps "

    ''' <summary>
    ''' Books one pallet of a BRARARIX order; rueckmeldungsTyp 1, 2 or 3 selects the reporting
    ''' style, and any other value books nothing. Errors that must stop the pallet are thrown as
    ''' OfficeLineException, so Execute1 rolls back; other save errors are only copied to the
    ''' pallet. A finished order is reopened for the booking and ended again afterwards.
    ''' </summary>
    Private Sub executeFa(pal As Palette, rueckmeldungsTyp As Short)
        Dim fallbackReopen As Boolean
        Dim fa As Beleg = Nothing


        Dim rueckmeldungen As PalettenRueckmeldungen
        Dim stateInfo As ApplicationStateInfo = New ApplicationStateInfo()

        Try
            Dim istBeendet As Boolean = ConversionHelper.ToBoolean(_man.MainDevice.Lookup.GetBoolean("IstBeendet", "ELBELORPpsFaBelege", String.Format("Mandant = {0} AND BelId = {1}", _man.Id, pal.ProdAuftragNummer)))

            If (istBeendet) Then
                fa = New Beleg(_man)
                fa.Load(pal.ProdAuftragNummer, False)
                fallbackReopen = fa.Reaktivieren(False, True, False)
            End If

            ' Type 1 saves a single production report built from the pallet. Pending reports for
            ' the pallet are processed afterwards only when setting 250203931 is 0.
            If (rueckmeldungsTyp = 1) Then
                Dim rm As Rueckmeldung = PalettenConvertor.ToPPSFertigmeldung(_man, pal, pal.ProdAuftragNummer, stateInfo)

                ' Conversion problems are fatal: they are copied to the pallet and thrown.
                If stateInfo.Count > 0 Then
                    stateInfo.CopyTo(pal.Errors)

                    Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                End If

                Dim palMgr As PalettenManager = BasicFunctions.GetPalettenManager(_man, rm)
                ' Only the first pallet position is added to the report.
                palMgr.AddPalette(pal.Positionen.Item(0), PalettenConvertor.ToLagerPosition(pal.Positionen.Item(0)), Nothing, Nothing, rm)

                rm.Meldung = Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PaletteLang$ ") & pal.Versandeinheit & ":" & pal.Belegjahr

                rm.Save(False, True, False)

                ' Save errors are kept on the pallet and abort only when the report's bag holds
                ' CancelSave = -1.
                If (rm.Errors.NumberOfErrors > 0) Then
                    rm.Errors.CopyTo(pal.Errors)

                    If (rm.Bag.ExistParameter("CancelSave")) Then
                        If (rm.Bag.ShortValues.Item("CancelSave") = -1) Then
                            Throw New OfficeLineException(rm.Errors.GetDescriptionSummary)
                        End If
                    End If
                End If

                If (_man.PropertyManager.PropertiesAllUsers.GetInt16(250203931) = 0) Then

                    rueckmeldungen = New PalettenRueckmeldungen(_man, 0, Nothing, Nothing, False, Nothing)

                    rueckmeldungen.InitRueckmeldungenForPalette(pal.Versandeinheit, pal.Belegjahr)

                    If (rueckmeldungen.Count > 0) Then
                        If (rueckmeldungen.processRueckmeldungen(stateInfo) = False) Then
                            Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                        Else
                            If (stateInfo.Count > 0) Then
                                stateInfo.CopyTo(pal.Errors)
                            End If
                        End If
                    End If
                End If
            ElseIf (rueckmeldungsTyp = 2) Then
                ' Type 2 with pending reports for the pallet saves the pallet report as in type 1
                ' and always processes the pending reports. Without pending reports it posts a
                ' total report instead.
                rueckmeldungen = New PalettenRueckmeldungen(_man, 0, Nothing, Nothing, False, Nothing)
                rueckmeldungen.InitRueckmeldungenForPalette(pal.Versandeinheit, pal.Belegjahr)

                If rueckmeldungen.Count > 0 Then
                    Dim rm As Rueckmeldung = PalettenConvertor.ToPPSFertigmeldung(_man, pal, pal.ProdAuftragNummer, stateInfo)

                    If stateInfo.Count > 0 Then
                        stateInfo.CopyTo(pal.Errors)

                        Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                    End If

                    Dim palMgr As PalettenManager = BasicFunctions.GetPalettenManager(_man, rm)
                    palMgr.AddPalette(pal.Positionen.Item(0), PalettenConvertor.ToLagerPosition(pal.Positionen.Item(0)), Nothing, Nothing, rm)

                    rm.Meldung = Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PaletteLang$ ") & pal.Versandeinheit & ":" & pal.Belegjahr

                    rm.Save(False, True, False)

                    If (rm.Errors.NumberOfErrors > 0) Then
                        rm.Errors.CopyTo(pal.Errors)

                        If (rm.Bag.ExistParameter("CancelSave")) Then
                            If (rm.Bag.ShortValues.Item("CancelSave") = -1) Then

                                Throw New OfficeLineException(rm.Errors.GetDescriptionSummary)
                            End If
                        End If
                    End If
                    If (rueckmeldungen.processRueckmeldungen(stateInfo) = False) Then
                        Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                    End If
                    If (stateInfo.Count > 0) Then
                        stateInfo.CopyTo(pal.Errors)
                    End If
                Else
                    ' Charge and place are read from the applicator pallet row of this unit. A
                    ' failed lookup leaves an empty charge and place 0, and an empty charge leads
                    ' to the retrograde path below.
                    Dim lagerCharge As String = ""
                    Dim rueckverfolgbar As Boolean = False
                    Dim kurzbez As String = ""
                    Dim laplatzid As Integer
                    Try
                        lagerCharge = ConversionHelper.ToString(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_VerwCharge", "abaPalEtiApplikatorPaletten", String.Format(" Versandeinheit = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(pal.Versandeinheit))))
                        laplatzid = ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.GetValue("PlatzID", "abaPalEtiApplikatorPaletten", String.Format(" Versandeinheit = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(pal.Versandeinheit))))
                    Catch ex As Exception
                        'Null
                    End Try
                    If Not String.IsNullOrEmpty(lagerCharge) Then

                        ' feststellen, ob Halbfabrikat (= Artnummer beginnt nicht mit 1)
                        Dim position As PalettePosition = pal.Positionen.Item(0)
                        kurzbez = position.Artikelnummer

                        ' The semi-finished article number is the pallet article with its first
                        ' character replaced by "0"; e.g. "123456" becomes "023456".
                        kurzbez = "0" & kurzbez.Substring(1)

                        fa = New Beleg(_man)
                        ' The pallet counts as traceable only if the loaded order has a position
                        ' of resource type MA whose resource number is that semi-finished number.
                        If (fa.Load(pal.ProdAuftragNummer)) Then

                            ' Ist Kurzbezeichung/ "Artikel" MA?? = kurzbez in RessourceNummer?
                            For Each fapos As BelegPosition In fa.Positionen

                                If fapos.RessourceTyp = "MA" And fapos.RessourceNummer = kurzbez Then
                                    rueckverfolgbar = True
                                    Exit For
                                End If
                            Next

                        End If

                    End If

                    ' Not traceable: GesamtFmRetrograd books the first position with the third
                    ' argument False, where type 3 passes True. Its errors go to Errors, not to
                    ' the pallet, and do not throw.
                    If Not rueckverfolgbar Then
                        'Retrograd stattdessen abbuchen
                        Dim gesamtFertigMeldung As belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd = New belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd(_man)
                        gesamtFertigMeldung.ProcessGesamtFertigMeldung(pal.ProdAuftragNummer, PalettenConvertor.ToLagerPositionWithArtikelnummer(pal.Positionen.Item(0)), False, False)
                        If gesamtFertigMeldung.Errors.Count > 0 Then
                            gesamtFertigMeldung.Errors.CopyTo(Me.Errors)
                        End If
                    Else

                        ' Traceable: the order was loaded above, so fa is set for the loop below.
                        ' The total report runs without automatic material booking; the material
                        ' positions are then reported one by one.
                        Dim gesamtFertigmeldung As GesamtRueckmeldung = PalettenConvertor.ToPPSGesamtfertigmeldung(_man, pal, pal.ProdAuftragNummer, stateInfo, False, 0)

                        If (gesamtFertigmeldung Is Nothing) Then
                            Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                        End If

                        gesamtFertigmeldung.AutomatischBuchenMaterial = False

                        Dim ok As Boolean = gesamtFertigmeldung.Execute(False)

                        ' The tracking event is written only if the total report succeeded.
                        If (ok) Then
                            trackGesamtFa(pal, gesamtFertigmeldung)
                        End If

                        For Each fapos As BelegPosition In fa.Positionen

                            If fapos.RessourceTyp = "MA" Then

                                Dim whereAbaSachVerw As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", _man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(fapos.RessourceNummer))

                                ' Only material positions whose article has USER_RetrogradBuchen
                                ' set get a consumption report.
                                Dim rückDrucken As Boolean = Renlarex.Core.Tools.ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_RetrogradBuchen", "ELBELORArtikel WITH (ReadUnCommitted)", whereAbaSachVerw))

                                If Not rückDrucken Then
                                    Continue For
                                End If

                                ' Each material report takes its date, employee and year from the
                                ' total report and its stock place from the order position.
                                Dim rm As Rueckmeldung = New Rueckmeldung

                                rm.Init(_man)
                                rm.RueckmeldungTyp = 2
                                rm.BelegHandle = fa.BelegHandle
                                rm.BelegPositionsHandle = fapos.BelegPositionsHandle
                                rm.Artikelnummer = fapos.RessourceNummer
                                rm.AuspraegungsHandle = fapos.AuspraegungsHandle
                                rm.DatumZeitStart = gesamtFertigmeldung.DatumGesamtfertigmeldung
                                rm.DatumZeitEnde = gesamtFertigmeldung.DatumGesamtfertigmeldung
                                rm.LagerplatzHandle = fapos.PlatzHandle
                                rm.Mitarbeiternummer = gesamtFertigmeldung.Mitarbeiternummer
                                rm.MandantenJahr = gesamtFertigmeldung.MandantenJahr

                                rm.Lagerplaetze = New LagerPositionCollection

                                Dim laposi As New LagerPosition

                                laposi.PlatzHandle = fapos.PlatzHandle

                                ' A position without a place handle gets "*" as its key in
                                ' Lagerplaetze.
                                If laposi.PlatzHandle = 0 Then

                                    laposi.Kurzbezeichnung = "*"

                                Else
                                    laposi.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(_man, laposi.PlatzHandle)

                                End If

                                ' Conversion factor and stock decimals of the material; a missing
                                ' row leaves factor 0 and 0 decimals.
                                Dim whereArtikel As String = String.Format("SELECT UmrechnungsFaktorLME, DezimalstellenLager FROM ELBELORArtikel WITH (ReadUnCommitted) Where Mandant = {0} AND Artikelnummer = {1}", _man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(rm.Artikelnummer))

                                Dim rsArtLag As IGenericRecordset = Nothing

                                Dim EM As Decimal
                                Dim dez As Short

                                Try
                                    rsArtLag = _man.MainDevice.GenericConnection.OpenRecordset(whereArtikel)

                                    If Not (rsArtLag.EOF And rsArtLag.BOF) Then
                                        EM = Renlarex.Core.Tools.ConversionHelper.ToDecimal(rsArtLag("UmrechnungsFaktorLME"))
                                        dez = Renlarex.Core.Tools.ConversionHelper.ToInt16(rsArtLag("DezimalstellenLager"))
                                    End If
                                Catch ex As Exception
                                    Throw ex
                                Finally
                                    DisposeRecordset(rsArtLag)
                                End Try

                                ' As above, a zero factor counts as 1 for Transform.
                                If EM = 0 Then
                                    EM = 1
                                End If

                                ' Consumed quantity = produced quantity × quantity per unit,
                                ' rounded to dez decimals. Example: IstMenge 200, position Menge
                                ' 0.5 and dez 2 give 100.00. MengeBasis is then derived from it
                                ' with Transform.
                                rm.Menge = Renlarex.OfficeLine.Shared.Mathematic.Round(gesamtFertigmeldung.IstMenge * fapos.Menge, dez)
                                laposi.Menge = Renlarex.OfficeLine.Shared.Mathematic.Round(gesamtFertigmeldung.IstMenge * fapos.Menge, dez)
                                laposi.MengeBasis = ArtikelMengen.Transform(laposi.Menge, EM, True, dez, 0)

                                laposi.ChargenCollection = New ChargenEintragCollection


                                ' For the semi-finished material itself, the booking uses the base
                                ' quantity, the applicator pallet's place and one charge carrying
                                ' the whole base quantity.
                                If rm.Artikelnummer = kurzbez Then
                                    laposi.Menge = laposi.MengeBasis
                                    laposi.PlatzHandle = laplatzid
                                    rm.LagerplatzHandle = laplatzid
                                    Dim cha As New ChargenEintrag
                                    cha.Charge = lagerCharge
                                    cha.Menge = laposi.MengeBasis
                                    laposi.ChargenCollection.Add(cha)

                                End If


                                rm.Lagerplaetze.Add(laposi, laposi.Kurzbezeichnung)


                                ' skip serien/charge; doppelt 

                                rm.Save(False, True, False)

                                If rm.Errors.NumberOfErrors > 0 Then
                                    rm.Errors.CopyTo(pal.Errors)

                                    If rm.Bag.ExistParameter("CancelSave") Then

                                        If rm.Bag.ShortValues.Item("CancelSave") = -1 Then

                                            Throw New OfficeLineException(rm.Errors.GetDescriptionSummary)

                                        End If

                                    End If

                                End If

                            End If
                        Next
                    End If
                End If

            ElseIf (rueckmeldungsTyp = 3) Then
                ' Type 3 follows type 2, except that the pallet report is saved without
                ' PalettenManager. The retrograde and total reports are also called with True
                ' where type 2 passes False.
                rueckmeldungen = New PalettenRueckmeldungen(_man, 0, Nothing, Nothing, False, Nothing)
                rueckmeldungen.InitRueckmeldungenForPalette(pal.Versandeinheit, pal.Belegjahr)

                If rueckmeldungen.Count > 0 Then
                    Dim rm As Rueckmeldung = PalettenConvertor.ToPPSFertigmeldung(_man, pal, pal.ProdAuftragNummer, stateInfo)

                    If stateInfo.Count > 0 Then
                        stateInfo.CopyTo(pal.Errors)

                        Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                    End If

                    rm.Meldung = Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PaletteLang$ ") & pal.Versandeinheit & ":" & pal.Belegjahr

                    rm.Save(False, True, False)

                    If (rm.Errors.NumberOfErrors > 0) Then
                        rm.Errors.CopyTo(pal.Errors)

                        If (rm.Bag.ExistParameter("CancelSave")) Then
                            If (rm.Bag.ShortValues.Item("CancelSave") = -1) Then
                                Throw New OfficeLineException(rm.Errors.GetDescriptionSummary)
                            End If
                        End If
                    End If
                    If (rueckmeldungen.processRueckmeldungen(stateInfo) = False) Then
                        Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                    End If
                    If (stateInfo.Count > 0) Then
                        stateInfo.CopyTo(pal.Errors)
                    End If
                Else
                    Dim lagerCharge As String = ""
                    Dim rueckverfolgbar As Boolean = False
                    Dim kurzbez As String = ""
                    Dim laplatzid As Integer
                    Try
                        lagerCharge = ConversionHelper.ToString(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_VerwCharge", "abaPalEtiApplikatorPaletten", String.Format(" Versandeinheit = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(pal.Versandeinheit))))
                        laplatzid = ConversionHelper.ToInt32(_man.MainDevice.GenericConnection.Lookup.GetValue("PlatzID", "abaPalEtiApplikatorPaletten", String.Format(" Versandeinheit = {0}", Renlarex.Core.Tools.SqlStrings.ToSqlString(pal.Versandeinheit))))
                    Catch ex As Exception
                        'Null
                    End Try
                    If Not String.IsNullOrEmpty(lagerCharge) Then

                        ' feststellen, ob Halbfabrikat (= Artnummer beginnt nicht mit 1)
                        Dim position As PalettePosition = pal.Positionen.Item(0)
                        kurzbez = position.Artikelnummer

                        kurzbez = "0" & kurzbez.Substring(1)

                        fa = New Beleg(_man)
                        If (fa.Load(pal.ProdAuftragNummer)) Then

                            ' Ist Kurzbezeichung/ "Artikel" MA?? = kurzbez in RessourceNummer?
                            For Each fapos As BelegPosition In fa.Positionen

                                If fapos.RessourceTyp = "MA" And fapos.RessourceNummer = kurzbez Then
                                    rueckverfolgbar = True
                                    Exit For
                                End If
                            Next

                        End If

                    End If

                    If Not rueckverfolgbar Then
                        'Retrograd stattdessen abbuchen
                        Dim gesamtFertigMeldung As belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd = New belnetor.OfficeLine.Wawi.RENROZO.PPS.GesamtFmRetrograd(_man)
                        gesamtFertigMeldung.ProcessGesamtFertigMeldung(pal.ProdAuftragNummer, PalettenConvertor.ToLagerPositionWithArtikelnummer(pal.Positionen.Item(0)), True, False)
                        If gesamtFertigMeldung.Errors.Count > 0 Then
                            gesamtFertigMeldung.Errors.CopyTo(Me.Errors)
                        End If
                    Else
                        Dim gesamtFertigmeldung As GesamtRueckmeldung = PalettenConvertor.ToPPSGesamtfertigmeldung(_man, pal, pal.ProdAuftragNummer, stateInfo, True, 0)

                        If (gesamtFertigmeldung Is Nothing) Then
                            Throw New OfficeLineException(stateInfo.GetDescriptionSummary)
                        End If

                        ' rueckverfolgbar is always True in this branch, so automatic material
                        ' booking is off, as in type 2.
                        gesamtFertigmeldung.AutomatischBuchenMaterial = Not rueckverfolgbar

                        Dim ok As Boolean = gesamtFertigmeldung.Execute(False)

                        If (ok) Then
                            trackGesamtFa(pal, gesamtFertigmeldung)
                        End If

                        For Each fapos As BelegPosition In fa.Positionen

                            If fapos.RessourceTyp = "MA" Then

                                Dim whereAbaSachVerw As String = String.Format("Mandant = {0} AND Artikelnummer = {1}", _man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(fapos.RessourceNummer))

                                Dim rückDrucken As Boolean = Renlarex.Core.Tools.ConversionHelper.ToBoolean(_man.MainDevice.GenericConnection.Lookup.GetValue("USER_RetrogradBuchen", "ELBELORArtikel WITH (ReadUnCommitted)", whereAbaSachVerw))

                                If Not rückDrucken Then
                                    Continue For
                                End If

                                Dim rm As Rueckmeldung = New Rueckmeldung

                                rm.Init(_man)
                                rm.RueckmeldungTyp = 2
                                rm.BelegHandle = fa.BelegHandle
                                rm.BelegPositionsHandle = fapos.BelegPositionsHandle
                                rm.Artikelnummer = fapos.RessourceNummer
                                rm.AuspraegungsHandle = fapos.AuspraegungsHandle
                                rm.DatumZeitStart = gesamtFertigmeldung.DatumGesamtfertigmeldung
                                rm.DatumZeitEnde = gesamtFertigmeldung.DatumGesamtfertigmeldung
                                rm.LagerplatzHandle = fapos.PlatzHandle
                                rm.Mitarbeiternummer = gesamtFertigmeldung.Mitarbeiternummer
                                rm.MandantenJahr = gesamtFertigmeldung.MandantenJahr

                                rm.Lagerplaetze = New LagerPositionCollection

                                Dim laposi As New LagerPosition

                                laposi.PlatzHandle = fapos.PlatzHandle

                                If laposi.PlatzHandle = 0 Then

                                    laposi.Kurzbezeichnung = "*"

                                Else
                                    laposi.Kurzbezeichnung = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(_man, laposi.PlatzHandle)

                                End If

                                Dim whereArtikel As String = String.Format("SELECT UmrechnungsFaktorLME, DezimalstellenLager FROM ELBELORArtikel WITH (ReadUnCommitted) Where Mandant = {0} AND Artikelnummer = {1}", _man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(rm.Artikelnummer))

                                Dim rsArtLag As IGenericRecordset = Nothing

                                Dim EM As Decimal
                                Dim dez As Short

                                Try
                                    rsArtLag = _man.MainDevice.GenericConnection.OpenRecordset(whereArtikel)

                                    If Not (rsArtLag.EOF And rsArtLag.BOF) Then
                                        EM = Renlarex.Core.Tools.ConversionHelper.ToDecimal(rsArtLag("UmrechnungsFaktorLME"))
                                        dez = Renlarex.Core.Tools.ConversionHelper.ToInt16(rsArtLag("DezimalstellenLager"))
                                    End If
                                    rsArtLag.Close()
                                    rsArtLag = Nothing
                                Catch ex As Exception
                                    Throw ex
                                Finally
                                    DisposeRecordset(rsArtLag)
                                End Try

                                If EM = 0 Then
                                    EM = 1
                                End If

                                rm.Menge = Renlarex.OfficeLine.Shared.Mathematic.Round(gesamtFertigmeldung.IstMenge * fapos.Menge, dez)
                                laposi.Menge = Renlarex.OfficeLine.Shared.Mathematic.Round(gesamtFertigmeldung.IstMenge * fapos.Menge, dez)
                                laposi.MengeBasis = ArtikelMengen.Transform(laposi.Menge, EM, True, dez, 0)

                                laposi.ChargenCollection = New ChargenEintragCollection


                                If rm.Artikelnummer = kurzbez Then
                                    laposi.Menge = laposi.MengeBasis
                                    laposi.PlatzHandle = laplatzid
                                    rm.LagerplatzHandle = laplatzid

                                    Dim cha As New ChargenEintrag
                                    cha.Charge = lagerCharge
                                    cha.Menge = laposi.MengeBasis
                                    laposi.ChargenCollection.Add(cha)
                                End If


                                rm.Lagerplaetze.Add(laposi, laposi.Kurzbezeichnung)


                                ' skip serien/charge; doppelt 

                                rm.Save(False, True, False)

                                If rm.Errors.NumberOfErrors > 0 Then
                                    rm.Errors.CopyTo(pal.Errors)

                                    If rm.Bag.ExistParameter("CancelSave") Then

                                        If rm.Bag.ShortValues.Item("CancelSave") = -1 Then

                                            Throw New OfficeLineException(rm.Errors.GetDescriptionSummary)

                                        End If

                                    End If

                                End If

                            End If

                        Next
                    End If
                End If
            End If

            ' The order reopened at the start is ended again once all bookings have run without an
            ' exception.
            If (fallbackReopen) Then
                fa.BelegBeenden(pal.ProdAuftragNummer, _man)
            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Books one pallet of an internal order. First comes the production report through
    ''' abaIFA.Fertigmeldung; type 1 adds nothing after it. Types 2 and 3 then process either
    ''' pending reports or a material withdrawal (flag False for type 2, True for type 3). Any
    ''' failure throws, so Execute1 rolls the pallet back.
    ''' </summary>
    Private Sub executeIFa(pal As Palette, rueckmeldungsTyp As Short)
        Dim ifabuchung As abaIFA = New abaIFA

        Try
            ifabuchung.Initialize(_man, Nothing, Me._silentMode)

            ' If Init fails, no production report is made, but the final check on
            ' ifabuchung.Errors still runs.
            If ifabuchung.Init(pal.ProdAuftragNummer, False, False) Then
                If (ifabuchung.Fertigmeldung(pal) = False) Then
                    Throw New OfficeLineException(ifabuchung.Errors.GetDescriptionSummary)
                End If
            End If

            If (rueckmeldungsTyp = 1) Then
            ElseIf (rueckmeldungsTyp = 2) Then
                Dim rueckmeldungen As PalettenRueckmeldungen = New PalettenRueckmeldungen(_man, 0, Nothing, Nothing, False, Nothing)
                rueckmeldungen.InitRueckmeldungenForPalette(pal.Versandeinheit, pal.Belegjahr)

                If (rueckmeldungen.Count > 0) Then
                    ' Pending reports write into the shared Errors, which is copied to the pallet
                    ' before throwing.
                    If (rueckmeldungen.processRueckmeldungen(Errors) = False) Then
                        Errors.CopyTo(pal.Errors)

                        Throw New OfficeLineException(Errors.GetDescriptionSummary)

                    End If
                Else
                    If (ifabuchung.MaterialEntnahme(pal, False) = False) Then
                        Throw New OfficeLineException(ifabuchung.Errors.GetDescriptionSummary)
                    End If
                End If
            ElseIf (rueckmeldungsTyp = 3) Then
                Dim rueckmeldungen As PalettenRueckmeldungen = New PalettenRueckmeldungen(_man, 0, Nothing, Nothing, False, Nothing)
                rueckmeldungen.InitRueckmeldungenForPalette(pal.Versandeinheit, pal.Belegjahr)

                If (rueckmeldungen.Count > 0) Then
                    If (rueckmeldungen.processRueckmeldungen(Errors) = False) Then
                        Errors.CopyTo(pal.Errors)

                        Throw New OfficeLineException(Errors.GetDescriptionSummary)
                    End If
                Else
                    If (ifabuchung.MaterialEntnahme(pal, True) = False) Then
                        Throw New OfficeLineException(ifabuchung.Errors.GetDescriptionSummary)
                    End If
                End If
            End If

            ' Any error left in the booking object aborts the pallet, even if every step returned
            ' True.
            If ifabuchung.Errors.NumberOfErrors > 0 Then
                Throw New OfficeLineException(ifabuchung.Errors.GetDescriptionSummary)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Books a pallet as plain stock movements of the given movement type. The pallet is turned
    ''' into place bookings, and a stock job is saved. Each booking is then saved under that job
    ''' together with its matching pallet position. Finally the PalettenManager runs its before and
    ''' after steps with GARRITIX switched off.
    ''' </summary>
    Private Sub executeLager(pal As Palette, jobReferenz As String, lagerBewegungsart As String)
        Dim palManager As PalettenManager
        Dim buchungHandle As Integer
        Dim job As LagerJob = Nothing

        ' The jobReferenz argument is replaced by the pallet's production order number.
        jobReferenz = pal.ProdAuftragNummer

        Dim palleBuchungen As LagerplatzBuchungCollection = New LagerplatzBuchungCollection

        If Not PalettenConvertor.ToLagerPlatzBuchungen(_man, palleBuchungen, pal, lagerBewegungsart, jobReferenz, pal.LagerplatzID, Errors) Then
            Throw New OfficeLineException(Errors.GetDescriptionSummary)
        End If

        ' Errors is the shared collection, so messages recorded earlier for this pallet, such as a
        ' failed transport unit creation in Execute1, also abort here.
        If Errors.Count > 0 Then
            Throw New OfficeLineException(Errors.GetDescriptionSummary)
        End If

        ' Without bookings nothing is saved, not even the job.
        If (palleBuchungen.Count <= 0) Then
            Exit Sub
        End If

        ' The job is saved before the bookings so that its handle can be passed to each
        ' booking through GarritixProperties.
        job = New LagerJob(_man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)

        With job
            .JobHandle = Nothing
            .Erfassungsdatum = DateTime.Now
            .Benutzer = _man.Benutzer.Name
            .Standardtext = Basic.BasicFunctions.ReplaceBezRueckverfolgbarkeitPlatzhalter(_man, "$PalettenLang$ - Lagerbuchung")
            .Memo = pal.ToString

            If (.SaveJob() = False) Then
                job.Errors.CopyTo(pal.Errors)
                Throw New OfficeLineException(job.Errors.GetDescriptionSummary)
            End If
        End With


        palManager = New PalettenManager(_man, BehaviourConfigurationDataProvider.Create(_man, Integration.TrackingEventType.LagerBew, lagerBewegungsart, Errors, ""), SilentMode)

        For Each palleBuchung As belnetorLagerplatzBuchung In palleBuchungen

            ' Split is reset before every booking, so no value from the previous booking carries
            ' over.
            palManager.BehaviorConfig.Split = Nothing

            Dim palPos As PalettePosition = Nothing
            Try
                ' The position is matched by article number and variant handle. A failed lookup is
                ' ignored and leaves the booking without pallet data.
                palPos = pal.Positionen.FirstOrDefault(Function(x) x.Artikelnummer = palleBuchung.Artikelnummer And x.AuspraegungID = palleBuchung.AuspraegungsHandle)
            Catch ex As Exception
            End Try

            If Not palPos Is Nothing Then

                Dim palStammPos As PalettePosition = palManager.GetPalettePosStamm(palPos.Versandeinheit, palPos.Belegjahr, palPos.StID)
                ' The position is registered with the booking's target place and its stock
                ' quantity is written to the master position. That position's movement id is then
                ' copied to the pallet.
                palManager.AddPalette(palPos, palPos.ToLagerPosition, palPos.Collis, Nothing, palleBuchung, palleBuchung.ZielLagerPlatz.PlatzHandle)

                palStammPos.SetMenge(palPos.ToLagerPosition, Nothing)
                pal.BewegungsId = palStammPos.ParentPalette.BewegungsId

            End If


            ' The source place is cleared before every save, whatever ToLagerPlatzBuchungen set.
            palleBuchung.HerkunftsLagerPlatz.PlatzHandle = Nothing

            palleBuchung.Message = New Message
            ' Dialogs raised while saving are answered by _message_MessageBox instead of a user.
            AddHandler palleBuchung.Message.MessageBox, AddressOf _message_MessageBox

            palleBuchung.GarritixProperties.IntegerValues.Item("belnetorLagerJobID") = (job.JobHandle)

            ' BuchungsHandle is kept only for a successful save; any error still aborts through
            ' the check below.
            If (palleBuchung.Save(palleBuchung.HerkunftsLagerPlatz, palleBuchung.ZielLagerPlatz, job, True, False, True, True, False)) Then
                buchungHandle = palleBuchung.BuchungsHandle
            End If

            If palleBuchung.Errors.Count > 0 Then
                palleBuchung.Errors.CopyTo(pal.Errors)

                Throw New OfficeLineException(palleBuchung.Errors.GetDescriptionSummary)
            End If

        Next
        ' GARRITIX is switched off for the manager before ExecuteBeforeOL and ExecuteAfterOL run,
        ' in that order.
        palManager.IgnoreGARRITIX = True

        palManager.ExecuteBeforeOL()
        palManager.ExecuteAfterOL()

    End Sub


    ''' <summary>
    ''' Rebuilds a saved stock job from its row by job number. It returns Nothing when no row
    ''' exists, rethrows failures with their original stack and always disposes the reader.
    ''' </summary>
    Private Function lagerjobInit(man As Mandant, lagerjobID As Long) As LagerJob
        Dim rs As IGenericReader = Nothing
        Dim job As LagerJob

        Try
            Dim whereLagerjob As String = String.Format("SELECT * FROM ELBELORLagerplatzbuchungenJobs WITH(ReadUncommitted) WHERE Mandant = {0} AND Job = {1}", man.Id, lagerjobID)
            rs = man.MainDevice.GenericConnection.ExecuteReader(whereLagerjob)

            If rs.Read Then
                job = New LagerJob(man, Integration.BasicFunctions.AppDate, Integration.BasicFunctions.ManJahr)

                job.JobHandle = ConversionHelper.ToInt32(rs.Item("Job"))
                job.Benutzer = ConversionHelper.ToString(rs.Item("Benutzer"))
                job.Memo = ConversionHelper.ToString(rs.Item("Memo"))
                job.Standardtext = ConversionHelper.ToString(rs.Item("Standardtext"))
                job.Erfassungsdatum = ConversionHelper.ToDateTime(rs.Item("Erfassungsdatum"))

                Return job
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw
        Finally
            DisposeReader(rs)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns a handle locked under SEMA_NAME_PALETTEN_SCAN_VERARBEITEN through the mandant's
    ''' multi-user service.
    ''' </summary>
    Private Function serialisierungPalettenVerarbeiten(oMan As Mandant) As SerializationWaitHandle
        Return SerializationWaitHandle.GetLockedHandle(oMan.MultiUserServiceMain, SEMA_NAME_PALETTEN_SCAN_VERARBEITEN)
    End Function

#End Region

    ''' <summary>
    ''' Queues a tracking event for the order of a total report, but only when setting 50861 equals
    ''' Nur_aus_Scanner_buchen.
    ''' </summary>
    Private Sub trackGesamtFa(pal As Palette, rmGesamt As GesamtRueckmeldung)

        Dim varTrackingAktivieren As Integer = 50861

        Dim numTrackingAktivierenRueckmeldung As Int32 = _man.PropertyManager.PropertiesAllUsers.GetInt32(varTrackingAktivieren)

        If (numTrackingAktivierenRueckmeldung <> PaletteTrackingFilter.Nur_aus_Scanner_buchen) Then
            Exit Sub
        End If

        Dim tqueue As TrackingQueue = New TrackingQueue()

        ' The event carries the order type, the order handle as main id, the detail "GES" and a
        ' consumption effect; the queue is saved at once.
        Dim ev As TrackingEvent = New TrackingEvent(False)
        ev.EventType = Integration.TrackingEventType.ProdAuftrag
        ev.EventHauptId = rmGesamt.BelegHandleFA
        ev.Palette = pal
        ev.EventTypDetaliert = "GES"
        ev.LagerWirkung = PalLagerWirkung.Verbrauch

        ev.MandantId = _man.Id

        tqueue.enqueue(_man, ev)
        TrackingQueueDataProvider.Save(_man, tqueue)

    End Sub

    ''' <summary>
    ''' Answers known message numbers automatically so bookings run without user interaction. Any
    ''' other number leaves the result as the sender set it.
    ''' </summary>
    Private Sub _message_MessageBox(sender As Object, e As Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs)
        Select Case e.MessageNumber
            Case 42700
                e.Result = MsgBoxResult.Yes
            Case 41034
                e.Result = MsgBoxResult.Yes
            Case 41183, 41184
                e.Result = MsgBoxResult.No
            'From 42700: Eine Dezimalstellenangabe besitzt die Zahl XX Stellen. Soll der erf. Wert XX auf XX gerundet werden ?
            Case 42703
                e.Result = MsgBoxResult.Yes
        End Select
    End Sub

    ''' <summary>
    ''' Signature of the Status event: one message text.
    ''' </summary>
    Public Delegate Sub StatusEventHandler(ByVal message As String)

End Class
