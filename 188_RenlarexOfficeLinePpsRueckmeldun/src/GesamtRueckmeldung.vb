' Books a complete completion report for a production order. It loads the order, can first repeat
' the whole run for the order's active sub-orders, then creates one report per active position by
' resource type, and finally a Fertigmeldung report. Init must run before Execute: Execute returns
' False while no Mandant is set, and Init fills the booking options from the all-user settings
' unless IstIntern is set. Execute queues through a chain of numbered semaphores when sequential
' saving is on, then saves the shared Globals batch run in one transaction and rolls it back on
' any exception. The private Rueckmeldung*Execute methods derive quantities and durations from
' MaterialZeitBuchungsArt, add their errors to Errors and throw to abort the run.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag
Imports Renlarex.OfficeLine.Pps.Kapazitaetsplanung
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.Core.MultiUser
Imports Renlarex.OfficeLine.Wawi.Utilities.ClassHelper
Imports Renlarex.Core.Tools
Public Class GesamtRueckmeldung

    Private _belegHandleFA As Integer
    ''' <summary>
    ''' RueckmeldungArbeitsgangExecute and RueckmeldungFremdfertigungExecute use only the date part,
    ''' so their times are counted from midnight. The material, Verschnitt and Fertigmeldung reports
    ''' take the full value.
    ''' </summary>
    Private _datumGesamtfertigmeldung As Date = Nothing
    ''' <summary>
    ''' Used as-is by the proportional mode. It is also the base for sub-order quantities and for
    ''' the durations of external positions.
    ''' </summary>
    Private _istMenge As Decimal
    Private _mitFertigungsauftragBeenden As Boolean
    Private _mitTransaction As Boolean = True
    Private _mitUnterbaugruppenFertigmelden As Boolean
    ''' <summary>
    ''' Init does not reset this, so a reused instance keeps the employee number of its previous
    ''' run.
    ''' </summary>
    Private _mitarbeiternummer As String = String.Empty
    Private _mandantenJahr As Short
    Private _errors As ApplicationStateInfo
    Private _materialEntnahmeArt As Rueckmeldung.MaterialEntnahmeArten
    Private _materialZugangArt As Rueckmeldung.MaterialZugangArten
    Private _materialZeitBuchungsArt As MaterialZeitBuchungsArten
    Private _automatischBuchenMaterial As Boolean
    Private _automatischBuchenArbeitsplatz As Boolean
    Private _automatischBuchenFremdfertigung As Boolean
    Private _mitRuestzeitenBuchen As Boolean
    ''' <summary>
    ''' A parent run sets this on the instance it creates for a sub-order, before calling Init. Init
    ''' then leaves the booking options unloaded, and the parent copies its own options in
    ''' afterwards. Init does not reset this flag.
    ''' </summary>
    Private _istIntern As Boolean
    ''' <summary>
    ''' Passed on only to the Arbeitsgang and Fertigmeldung reports.
    ''' </summary>
    Private _lagerplaetze As LagerPositionCollection
    Private _mandant As Mandant
    ''' <summary>
    ''' When already set, Execute uses it instead of loading BelegHandleFA. Sub-order runs receive
    ''' their loaded sub Beleg this way.
    ''' </summary>
    Private _faBeleg As Beleg
    Private _anteilsmaessigBuchen As Boolean
    Private _istGleichSollBuchen As Boolean
    Private _istDialogErfassung As Boolean = True

    Friend Property IstDialogErfassung() As Boolean
        Get
            Return _istDialogErfassung
        End Get

        Set(ByVal value As Boolean)
            _istDialogErfassung = value
        End Set
    End Property

    Public Property BelegHandleFA() As Integer
        Get
            Return _belegHandleFA
        End Get

        Set(ByVal value As Integer)
            _belegHandleFA = value
        End Set
    End Property

    Public Property DatumGesamtfertigmeldung() As Date
        Get
            Return _datumGesamtfertigmeldung
        End Get

        Set(ByVal value As Date)
            _datumGesamtfertigmeldung = value
        End Set
    End Property

    Public Property IstMenge() As Decimal
        Get
            Return _istMenge
        End Get

        Set(ByVal value As Decimal)
            _istMenge = value
        End Set
    End Property

    Public Property MitFertigungsauftragBeenden() As Boolean
        Get
            Return _mitFertigungsauftragBeenden
        End Get

        Set(ByVal value As Boolean)
            _mitFertigungsauftragBeenden = value
        End Set
    End Property

    Public Property MitTransaktion() As Boolean
        Get
            Return _mitTransaction
        End Get

        Set(ByVal value As Boolean)
            _mitTransaction = value
        End Set
    End Property

    Public Property MitUnterbaugruppenFertigmelden() As Boolean
        Get
            Return _mitUnterbaugruppenFertigmelden
        End Get

        Set(ByVal value As Boolean)
            _mitUnterbaugruppenFertigmelden = value
        End Set
    End Property

    Public Property Mitarbeiternummer() As String
        Get
            Return _mitarbeiternummer
        End Get

        Set(ByVal value As String)
            _mitarbeiternummer = value
        End Set
    End Property

    Public Property MandantenJahr() As Short
        Get
            Return _mandantenJahr
        End Get

        Set(ByVal value As Short)
            _mandantenJahr = value
        End Set
    End Property

    Public Property Errors() As ApplicationStateInfo
        Get
            Return _errors
        End Get

        Set(ByVal value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    Public Property MaterialEntnahmeArt() As Rueckmeldung.MaterialEntnahmeArten
        Get
            Return _materialEntnahmeArt
        End Get

        Set(ByVal value As Rueckmeldung.MaterialEntnahmeArten)
            _materialEntnahmeArt = value
        End Set
    End Property

    Public Property MaterialZugangArt() As Rueckmeldung.MaterialZugangArten
        Get
            Return _materialZugangArt
        End Get

        Set(ByVal value As Rueckmeldung.MaterialZugangArten)
            _materialZugangArt = value
        End Set
    End Property

    Public Property MaterialZeitBuchungsArt() As MaterialZeitBuchungsArten
        Get
            Return _materialZeitBuchungsArt
        End Get

        Set(ByVal value As MaterialZeitBuchungsArten)
            _materialZeitBuchungsArt = value
        End Set
    End Property

    Public Property AutomatischBuchenMaterial() As Boolean
        Get
            Return _automatischBuchenMaterial
        End Get

        Set(ByVal value As Boolean)
            _automatischBuchenMaterial = value
        End Set
    End Property

    Public Property AutomatischBuchenArbeitsplatz() As Boolean
        Get
            Return _automatischBuchenArbeitsplatz
        End Get

        Set(ByVal value As Boolean)
            _automatischBuchenArbeitsplatz = value
        End Set
    End Property

    Public Property AutomatischBuchenFremdfertigung() As Boolean
        Get
            Return _automatischBuchenFremdfertigung
        End Get

        Set(ByVal value As Boolean)
            _automatischBuchenFremdfertigung = value
        End Set
    End Property

    Public Property MitRuestzeitenBuchen() As Boolean
        Get
            Return _mitRuestzeitenBuchen
        End Get

        Set(ByVal value As Boolean)
            _mitRuestzeitenBuchen = value
        End Set
    End Property

    Public Property IstIntern() As Boolean
        Get
            Return _istIntern
        End Get

        Set(ByVal value As Boolean)
            _istIntern = value
        End Set
    End Property

    Public Property Lagerplaetze() As LagerPositionCollection
        Get
            Return _lagerplaetze
        End Get

        Set(ByVal value As LagerPositionCollection)
            _lagerplaetze = value
        End Set
    End Property

    Public Property FABeleg() As Beleg
        Get
            Return _faBeleg
        End Get

        Set(ByVal value As Beleg)
            _faBeleg = value
        End Set
    End Property

    ''' <summary>
    ''' Clears the per-run values so an instance can be reused. For non-internal instances it then
    ''' reads the booking options from the all-user settings, where a Short setting counts as on
    ''' when it is non-zero. Assigning Nothing gives False or zero, and gives Date.MinValue for
    ''' DatumGesamtfertigmeldung. A null mandant throws; every other path returns True.
    ''' </summary>
    Public Function Init(ByVal mandant As Mandant) As Boolean

        If mandant Is Nothing Then Throw New ArgumentNullException("mandant")

        _mandant = mandant

        Me.BelegHandleFA = 0
        ' Errors is recreated by Execute when it is Nothing. Reports get no storage list unless
        ' the caller sets Lagerplaetze again after Init.
        Me.Lagerplaetze = Nothing
        Me.Errors = Nothing
        Me.DatumGesamtfertigmeldung = Nothing
        Me.IstMenge = Nothing
        Me.MitFertigungsauftragBeenden = Nothing
        Me.MitTransaktion = True
        Me.MitUnterbaugruppenFertigmelden = Nothing
        Me.MandantenJahr = Nothing
        Me.IstDialogErfassung = True
        Me.FABeleg = Nothing

        If Not _istIntern Then
            Me.MaterialEntnahmeArt = _mandant.PropertyManager.PropertiesAllUsers.PpsMaterialentnahmeBuchen
            Me.MaterialZugangArt = _mandant.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenTeilezugang
            Me.MaterialZeitBuchungsArt = _mandant.PropertyManager.PropertiesAllUsers.PpsGesamtfertigMeldungBuchungsArt
            Me.AutomatischBuchenMaterial = (_mandant.PropertyManager.PropertiesAllUsers.PpsMaterialrueckmeldungenGesamtrueckmeldung <> 0S)
            Me.AutomatischBuchenArbeitsplatz = (_mandant.PropertyManager.PropertiesAllUsers.PpsArbeitsplatzrueckmeldungenGesamtrueckmeldung <> 0S)
            Me.AutomatischBuchenFremdfertigung = (_mandant.PropertyManager.PropertiesAllUsers.PpsFFRueckmeldungenGesamtrueckmeldung <> 0S)
            Me.MitRuestzeitenBuchen = (_mandant.PropertyManager.PropertiesAllUsers.GetPpsRueckmeldungenRuestzeiten(-1) <> 0S)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns True only when the order was loaded, was active and not ended, and the transaction
    ''' committed. A failure to end the order afterwards is only added to Errors and still returns
    ''' True. No Mandant, a failed load, an ended order (warning 5037) or an inactive order (warning
    ''' 5044) return False.
    ''' </summary>
    Public Function Execute(ByVal istDialogErfassung As Boolean) As Boolean

        Dim erfolgreich As Boolean
        Dim isTransactionStarted As Boolean
        Dim semaphoreMainDb As Semaphore = Nothing
        Dim sems As Semaphore
        Dim anzahl As Integer
        Dim semName As String = String.Empty

        Me.IstDialogErfassung = istDialogErfassung

        If _mandant Is Nothing Then Exit Function

        Try

            ' Cleared at the start so no storage positions from an earlier run or a sub-order run
            ' carry over. It is refilled with a new dictionary just before the positions are
            ' booked.
            Globals.LagerPositionCollection = Nothing

            If Me.FABeleg Is Nothing Then
                Me.FABeleg = New Beleg(_mandant)
                Me.FABeleg.Initialize()
                ' A failed load leaves the run with False and leaves Errors unchanged.
                If Me.FABeleg.Load(Me.BelegHandleFA, Me.MitUnterbaugruppenFertigmelden) = False Then Exit Try
            End If

            If Me.Errors Is Nothing Then Me.Errors = New ApplicationStateInfo()

            If Me.FABeleg.IstBeendet Then
                Me.Errors.AppendWarning(5037, My.Resources.ErrorFaEndedFormat(Me.BelegHandleFA))
                Exit Try
            End If

            If Not Me.FABeleg.IstAktiv Then
                Me.Errors.AppendWarning(5044, My.Resources.ErrorFaInaktivFormat(Me.BelegHandleFA))
                Exit Try
            End If

            ' Switched on for the whole run and switched off again after the commit or in the
            ' rollback path.
            _mandant.MainDevice.Use2ndConnection = True

            ' Sub-orders are booked first. Each gets a full recursive Execute with its own
            ' transaction, which replaces the Globals batch runs. That is why this run creates its
            ' own batch runs only after the loop.
            If Me.MitUnterbaugruppenFertigmelden Then

                For Each bel As Beleg In Me.FABeleg.Belege
                    If bel.IstAktiv Then

                        ' AndAlso binds tighter than OrElse. Setting 0 books every active
                        ' sub-order, setting 1 only those whose IstMenge is still below
                        ' Fertigungsmenge, and any other value books none.
                        If _mandant.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenUnterbaugruppen = 0 OrElse _mandant.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenUnterbaugruppen = 1 AndAlso bel.IstMenge < bel.Fertigungsmenge Then

                            Dim ubMenge As Decimal

                            ' The sub quantity scales with the parent's. Sub Fertigungsmenge 20,
                            ' order Fertigungsmenge 10 and IstMenge 4 give 20 * 4 / 10 = 8. A zero
                            ' Sollmenge on the sub-order, or a zero Fertigungsmenge on the order,
                            ' gives 0 and also avoids the division.
                            If CDec(bel.Sollmenge) = CDec(0) OrElse CDec(Me.FABeleg.Fertigungsmenge) = CDec(0) Then
                                ubMenge = Nothing
                            Else
                                ubMenge = bel.Fertigungsmenge * Me.IstMenge / Me.FABeleg.Fertigungsmenge
                            End If

                            ' RestZuSoll replaces the proportional value with the sub-order's open
                            ' rest, e.g. 20 - 5 = 15.
                            If Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.RestZuSoll Then
                                ubMenge = bel.Fertigungsmenge - bel.IstMenge
                            End If

                            ' Negative values, such as from an over-reported sub-order under
                            ' RestZuSoll, are clamped to 0.
                            If ubMenge <= Nothing Then ubMenge = Nothing

                            ' Rounded to the article's stock decimals from ELBELORArtikel,
                            ' with 0 decimals when no article row is found.
                            ubMenge = _
                                BasicFunctions.RoundFix(ubMenge, _
                                    CType(_mandant.MainDevice.Lookup.GetInt16("DezimalstellenLager", "ELBELORArtikel", _
                                            "Mandant = " & CInt(_mandant.Id) & " AND Artikelnummer = " & SqlStrings.ToSqlString(bel.Artikelnummer), 0S), Short), 2S)

                            ' IstIntern is set before Init so Init loads no settings and the
                            ' parent's options copied below stay unchanged. FABeleg is set so the
                            ' sub Beleg is not loaded a second time.
                            Dim rm As New GesamtRueckmeldung
                            rm.IstIntern = True
                            rm.Init(_mandant)
                            rm.MaterialEntnahmeArt = Me.MaterialEntnahmeArt
                            rm.MaterialZugangArt = Me.MaterialZugangArt
                            rm.MaterialZeitBuchungsArt = Me.MaterialZeitBuchungsArt
                            rm.AutomatischBuchenMaterial = Me.AutomatischBuchenMaterial
                            rm.AutomatischBuchenArbeitsplatz = Me.AutomatischBuchenArbeitsplatz
                            rm.AutomatischBuchenFremdfertigung = Me.AutomatischBuchenFremdfertigung
                            rm.MitRuestzeitenBuchen = Me.MitRuestzeitenBuchen

                            rm.BelegHandleFA = bel.BelegHandle
                            rm.MitFertigungsauftragBeenden = Me.MitFertigungsauftragBeenden
                            rm.MitUnterbaugruppenFertigmelden = Me.MitUnterbaugruppenFertigmelden
                            rm.MitTransaktion = False
                            rm.DatumGesamtfertigmeldung = Me.DatumGesamtfertigmeldung
                            rm.IstMenge = ubMenge
                            rm.Mitarbeiternummer = Me.Mitarbeiternummer
                            rm.MandantenJahr = Me.MandantenJahr
                            rm.FABeleg = bel
                            rm.Execute(Me.IstDialogErfassung)
                            ' The sub-run's warnings and errors move into this run's list, which
                            ' already exists because it is created before the sub-order loop.
                            rm.Errors.MoveTo(Me.Errors)
                            ' The sub-run switches the second connection off when it finishes, so
                            ' it is turned back on for the rest of this run.
                            _mandant.MainDevice.Use2ndConnection = True
                        End If

                    End If
                Next

            End If


            ' With sequential saving on, runs queue on numbered semaphores. A run takes the first
            ' free number, then waits for each lower number, polling every 100 ms, and releases
            ' the higher one. If others hold 1 and 2, this run takes 3, waits for 2 and drops 3,
            ' then waits for 1 and drops 2, so it saves only while holding 1. Finally releases
            ' whichever one it holds.
            If _mandant.PropertyManager.PropertiesAllUsers.AuftragsbearbeitungSequentielleSpeicherung = True Then
                anzahl = 0
                Do
                    anzahl += 1
                    semName = "Beleg speichern " & CStr(anzahl)
                    semaphoreMainDb = _mandant.MultiUserServiceMain.AquireSemaphore("Beleg", semName, SemaphoreLockMode.Exclusive)
                Loop While semaphoreMainDb.Failed

                Do While anzahl > 1
                    anzahl -= 1
                    Do
                        semName = "Beleg speichern " & CStr(anzahl)
                        System.Threading.Thread.Sleep(100) ' Jeder manchmal kurz warten
                        sems = _mandant.MultiUserServiceMain.AquireSemaphore("Beleg", semName, SemaphoreLockMode.Exclusive)
                    Loop While sems.Failed
                    semaphoreMainDb.Dispose()
                    semaphoreMainDb = Nothing
                    semaphoreMainDb = sems
                    sems = Nothing
                Loop
            End If

            ' Fresh shared batch runs for this order. They are created after the sub-order loop
            ' because each sub-run replaces them with its own.
            Globals.RueckmeldungenBatchlauf = New Batchlauf
            Globals.RueckmeldungenBatchlauf.Init(_mandant)

            Globals.LagerbuchungBatchlauf = New LagerbuchungBatchlauf
            Globals.LagerbuchungBatchlauf.Initialize(False, True, True, True)
            Globals.LagerPositionCollection = New Dictionary(Of String, LagerPositionCollection)

            ' Rueckmeldung erzeugen

            For Each bp As BelegPosition In Me.FABeleg.Positionen

                ' Each active position is dispatched by RessourceTyp, and other types are skipped.
                ' A booking runs only when the matching AutomatischBuchen option is on. For "MA"
                ' and "VS" it also needs MaterialEntnahmeArt to be something other than
                ' AutomatischMitArbeitsgang.
                If bp.IstAktiv Then
                    Select Case bp.RessourceTyp
                        Case "MA"
                            If Me.AutomatischBuchenMaterial Then
                                If Not Me.MaterialEntnahmeArt = Rueckmeldung.MaterialEntnahmeArten.AutomatischMitArbeitsgang Then
                                    Select Case Me.MaterialZeitBuchungsArt
                                        Case MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung
                                            ' Ist-gleich-Soll books a material position only
                                            ' when ELBELORPpsRueckmeldungen holds no report for
                                            ' it. RestZuSoll and the proportional mode always
                                            ' call the booking, which works out its own
                                            ' quantity.
                                            If _mandant.MainDevice.Lookup.GetInt32("BelPosID", "ELBELORPpsRueckmeldungen", _
                                                    "BelPosID=" & bp.BelegPositionsHandle & " AND Mandant=" & CInt(_mandant.Id), 0) = 0 Then
                                                RueckmeldungMaterialExecute(bp)
                                            End If
                                        Case MaterialZeitBuchungsArten.RestZuSoll
                                            RueckmeldungMaterialExecute(bp)
                                        Case Else
                                            RueckmeldungMaterialExecute(bp)
                                    End Select
                                End If
                            End If
                        Case "VS"
                            If Me.AutomatischBuchenMaterial Then
                                If Not Me.MaterialEntnahmeArt = Rueckmeldung.MaterialEntnahmeArten.AutomatischMitArbeitsgang Then
                                    Select Case Me.MaterialZeitBuchungsArt
                                        ' "VS" positions use the position's own IstMenge instead
                                        ' of a table lookup, so they are booked only while nothing
                                        ' is booked on them yet.
                                        Case MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung
                                            If bp.IstMenge = Nothing Then
                                                RueckmeldungVerschnittExecute(bp)
                                            End If
                                        Case MaterialZeitBuchungsArten.RestZuSoll
                                            RueckmeldungVerschnittExecute(bp)
                                        Case Else
                                            RueckmeldungVerschnittExecute(bp)
                                    End Select
                                End If
                            End If
                        Case "FF"
                            If ConversionHelper.ToBoolean(Me.AutomatischBuchenFremdfertigung) Then
                                Select Case Me.MaterialZeitBuchungsArt
                                    ' "FF" and "AG" positions skip the booking in this mode if
                                    ' RueckmeldungVorhanden finds any report row, of any type, for
                                    ' the order position.
                                    Case MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung
                                        If Not RueckmeldungVorhanden(bp) Then
                                            Me.RueckmeldungFremdfertigungExecute(bp)
                                        End If
                                    Case MaterialZeitBuchungsArten.RestZuSoll
                                        Me.RueckmeldungFremdfertigungExecute(bp)
                                    Case Else
                                        Me.RueckmeldungFremdfertigungExecute(bp)
                                End Select
                            End If
                        Case "AG"
                            If Me.AutomatischBuchenArbeitsplatz Then
                                Select Case Me.MaterialZeitBuchungsArt
                                    Case MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung
                                        If Not RueckmeldungVorhanden(bp) Then
                                            Me.RueckmeldungArbeitsgangExecute(bp)
                                        End If
                                    Case MaterialZeitBuchungsArten.RestZuSoll
                                        Me.RueckmeldungArbeitsgangExecute(bp)
                                    Case Else
                                        Me.RueckmeldungArbeitsgangExecute(bp)
                                End Select
                            End If
                    End Select
                End If

            Next

            ' The Fertigmeldung report is created only when MaterialZugangArt is
            ' BeiGesamtRueckmeldung and the order's Fertigungsart is not "FF".
            If Me.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.BeiGesamtRueckmeldung AndAlso Me.FABeleg.Fertigungsart <> "FF" Then
                ' Rueckmeldung Fertigmeldung erzeugen
                RueckmeldungFertigmeldungExecute()
            End If

            ' The transaction starts only after all reports have been prepared. Exceptions thrown
            ' before this point reach Catch with nothing to roll back.
            _mandant.MainDevice.GenericConnection.BeginTransaction()
            isTransactionStarted = True

            ' A failed save with a missing or empty error list does not abort the run. When errors
            ' exist, they are copied under this method's name, and exception 5007 leads to the
            ' rollback without the generic 5000 message.
            If Not Globals.RueckmeldungenBatchlauf.Save() Then
                If Not Globals.RueckmeldungenBatchlauf.Errors Is Nothing Then
                    If Globals.RueckmeldungenBatchlauf.Errors.Count Then
                        For Each item As ApplicationStateInfoItem In Globals.RueckmeldungenBatchlauf.Errors
                            Me.Errors.Add(New ApplicationStateInfoItem(item.Number, item.Description, System.Reflection.MethodBase.GetCurrentMethod.Name))
                        Next
                        Throw New RueckmeldungOfficeLineException(5007)
                    End If
                End If
            End If

            If Me.Errors Is Nothing Then Me.Errors = New ApplicationStateInfo()
            Dim anzahlErrors As Integer
            Dim counter As Integer

            ' The errors of each saved report are copied too, in order and tagged with the current
            ' method name. They do not prevent the commit.
            For Each savedRm As Rueckmeldung In Globals.RueckmeldungenBatchlauf.RueckmeldungenSaved.Values
                If savedRm.Errors.Count > 0 Then
                    anzahlErrors = savedRm.Errors.Count
                    For counter = 1 To anzahlErrors
                        Me.Errors.Add(New ApplicationStateInfoItem(savedRm.Errors(counter - 1).Number, savedRm.Errors(counter - 1).Description, System.Reflection.MethodBase.GetCurrentMethod.Name))
                    Next

                End If
            Next

            _mandant.MainDevice.GenericConnection.CommitTransaction()
            isTransactionStarted = False

            _mandant.MainDevice.Use2ndConnection = False

            ' Ending the order happens after the commit, outside the transaction. Its errors are
            ' added, but the run still counts as successful.
            If Me.MitFertigungsauftragBeenden Then
                If Not Me.FABeleg.BelegBeenden(Me.FABeleg.BelegHandle, _mandant, False) Then
                    If Me.FABeleg.Errors.Count Then
                        For Each item As ApplicationStateInfoItem In Me.FABeleg.Errors
                            Me.Errors.AppendError(item.Number, item.Description)
                        Next
                    End If
                End If
            End If

            erfolgreich = True

        Catch ex As Exception
            ' Errors can still be Nothing when the exception came before it was created.
            If Me.Errors Is Nothing Then Me.Errors = New ApplicationStateInfo()
            ' 5036 is always added. 5000, carrying Err.Number and the message, is added only for
            ' exceptions other than RueckmeldungOfficeLineException.
            Me.Errors.AppendError(5036, My.Resources.ErrorTransactionRollbackFormat(Me.BelegHandleFA))

            If Not TypeOf ex Is RueckmeldungOfficeLineException Then
                Me.Errors.AppendError(5000, My.Resources.ErrorRueckmeldungSaveFormat(Err.Number, ex.Message))
            End If

            ' Rolls back only if BeginTransaction was reached.
            If isTransactionStarted Then
                _mandant.MainDevice.GenericConnection.RollbackTransaction()
                isTransactionStarted = False
            End If

            _mandant.MainDevice.Use2ndConnection = False

        Finally
            ' Releases the numbered semaphore this run ended up holding, on every path.
            If semaphoreMainDb IsNot Nothing Then
                semaphoreMainDb.Dispose()
                semaphoreMainDb = Nothing
            End If
        End Try

        Return erfolgreich

    End Function

    ''' <summary>
    ''' Books the work-step reports of one "AG" position, one per capacity station that has
    ''' Belegungen: an optional setup report for the setup time not yet booked, then a production
    ''' report. Any personnel station sets istSoll to False, which goes to every report of the
    ''' position as LohnKostenArbeitsplatzGet. Machine stations are counted so the duration can be
    ''' split among them. A failed production save throws 5090 and aborts Execute, while a failed
    ''' setup save only adds its errors.
    ''' </summary>
    Private Sub RueckmeldungArbeitsgangExecute(ByVal faPosition As BelegPosition)

        Dim rm As Rueckmeldung
        Dim istZeiten As Decimal
        Dim istAnzahlMaschinen As Short
        Dim istSoll As Boolean

        Dim agMenge As Decimal

        Dim listArbeitsgangPositionen As New List(Of ArbeitsgangPosition)


        istSoll = True
        istAnzahlMaschinen = 0

        For Each agp As ArbeitsgangPosition In faPosition.ArbeitsgangPositionen
            If agp.Belegungen.Count > 0 Then

                If CType(agp.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Pers Then
                    istSoll = False
                ElseIf CType(agp.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Masch Then
                    istAnzahlMaschinen += 1S
                End If

                listArbeitsgangPositionen.Add(agp)
            End If
        Next

        ' Fallback: with no booked station and exactly one station, that station is used and
        ' counted as one machine. With several stations and none booked, error 51549 is added and
        ' nothing is booked. With no stations at all, nothing happens.
        If listArbeitsgangPositionen.Count < 1 AndAlso faPosition.ArbeitsgangPositionen.Count = 1 Then

            listArbeitsgangPositionen.Add(faPosition.ArbeitsgangPositionen(0))
            istAnzahlMaschinen = 1S

        ElseIf faPosition.ArbeitsgangPositionen.Count > 1 AndAlso listArbeitsgangPositionen.Count < 1 Then
            Me.Errors.AppendError(51549, My.Resources.WarningNotExistsKapStelleFormat(faPosition.Position, faPosition.BelegHandle))
        End If

        For Each agPosition As ArbeitsgangPosition In listArbeitsgangPositionen

            If ConversionHelper.ToBoolean(Me.MitRuestzeitenBuchen) Then

                rm = New Rueckmeldung
                rm.LohnKostenArbeitsplatzGet = istSoll
                rm.GetMandantenPropertiesOnInit = True
                rm.Init(_mandant)
                rm.MaterialEntnahmeArt = Me.MaterialEntnahmeArt
                rm.MaterialZugangArt = Me.MaterialZugangArt
                rm.RueckmeldungTyp = Rueckmeldung.RueckmeldungsTypen.Arbeitsgang
                rm.MandantenJahr = Me.MandantenJahr
                rm.BelegHandle = Me.FABeleg.BelegHandle
                rm.BelegPositionsHandle = faPosition.BelegPositionsHandle

                If CType(agPosition.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Masch Then
                    rm.Arbeitsplatznummer = agPosition.RessourceNummerAG
                    rm.Mitarbeiternummer = Me.Mitarbeiternummer
                ElseIf CType(agPosition.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Pers Then
                    rm.Mitarbeiternummer = agPosition.RessourceNummerAG
                End If
                rm.DatumZeitStart = Me.DatumGesamtfertigmeldung.Date

                ' Only the missing setup time is booked. A target of 1800 s with 600 s already
                ' reported gives 1200 s, booked from midnight of the report date to 00:20. Setup
                ' that is already fully or over-booked gives 0, and no setup report is made.
                istZeiten = CDec(ZeitKonvertierung.TextToTimeSeconds(faPosition.SollRuestzeitText, _mandant)) - Me.GetIstZeitforKapazitaetsstelle(agPosition, True)
                If istZeiten < 0 Then istZeiten = 0

                If istZeiten > 0 Then
                    rm.DatumZeitEnde = rm.DatumZeitStart.AddSeconds(CDbl(istZeiten))
                    rm.IstRuesten = True
                    rm.IstEnde = True
                    rm.Menge = 0
                    rm.MengeGut = 0
                    rm.MitPausenabzug = False
                    rm.IstExternerAufruf = False

                    rm.Save(False, True, Me.IstDialogErfassung)
                    Me.Errors.Add(rm.Errors)
                End If
            End If

            rm = New Rueckmeldung
            rm.LohnKostenArbeitsplatzGet = istSoll
            rm.GetMandantenPropertiesOnInit = True
            rm.Init(_mandant)
            rm.MaterialEntnahmeArt = Me.MaterialEntnahmeArt
            rm.MaterialZugangArt = Me.MaterialZugangArt
            rm.RueckmeldungTyp = Rueckmeldung.RueckmeldungsTypen.Arbeitsgang
            rm.BelegHandle = Me.FABeleg.BelegHandle
            rm.BelegPositionsHandle = faPosition.BelegPositionsHandle
            rm.MandantenJahr = Me.MandantenJahr
            rm.IstRuesten = False
            rm.IstEnde = Me.MitFertigungsauftragBeenden
            rm.DatumZeitStart = Me.DatumGesamtfertigmeldung.Date


            If CType(agPosition.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Masch Then
                rm.Arbeitsplatznummer = agPosition.RessourceNummerAG
            ElseIf CType(agPosition.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Pers Then
                rm.Mitarbeiternummer = agPosition.RessourceNummerAG
            End If

            ' agMenge starts at 0, so the whole quantity goes to the first station in the list.
            ' Later stations get Menge 0 but still use agMenge to work out their duration.
            If agMenge = 0 Then

                ' IstGleichSollBeiNichtVorhandenerRueckmeldung books the position's full
                ' Fertigungsmenge. RestZuSoll books its open rest clamped at 0 (10 - 4 = 6). Every
                ' other mode books the run's IstMenge.
                If Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung Then
                    rm.Menge = faPosition.Fertigungsmenge
                    rm.MengeGut = rm.Menge
                ElseIf Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.RestZuSoll Then
                    rm.Menge = faPosition.Fertigungsmenge - faPosition.IstMenge
                    If rm.Menge < 0 Then rm.Menge = 0
                    rm.MengeGut = rm.Menge
                Else
                    rm.Menge = Me.IstMenge
                    rm.MengeGut = Me.IstMenge
                End If
                agMenge = rm.Menge
            Else
                rm.Menge = 0
                rm.MengeGut = 0
            End If

            ' Machines share the time for the quantity: agMenge 10 on 2 machine stations gives
            ' each the duration for 5 pieces. With only personnel stations, the report has zero
            ' duration.
            If istAnzahlMaschinen = 0 Then
                rm.DatumZeitEnde = rm.DatumZeitStart
            Else
                rm.DatumZeitEnde = rm.DatumZeitStart.AddSeconds(CDbl(IstZeitCalculate(faPosition, agMenge / istAnzahlMaschinen, agPosition.Leistungsgrad)))
            End If

            rm.Lagerplaetze = Me.Lagerplaetze

            ' A report with no good quantity and no end flag is marked FertigmeldungDoNotEnd.
            If rm.MengeGut = 0 AndAlso Not rm.IstEnde Then
                rm.FertigmeldungDoNotEnd = True
            End If

            ' Machine stations get the run's employee number here. Personnel stations already
            ' carry their own number.
            If rm.Mitarbeiternummer = String.Empty Then
                rm.Mitarbeiternummer = Me.Mitarbeiternummer
            End If

            rm.MitPausenabzug = False
            rm.IstExternerAufruf = False

            ' A report with no quantity and zero duration is not saved, e.g. the second of two
            ' personnel stations.
            If Not (rm.Menge = 0 AndAlso rm.DatumZeitEnde.Subtract(rm.DatumZeitStart).TotalSeconds = 0) Then

                If Not rm.Save(False, True, Me.IstDialogErfassung) Then

                    Dim cnt As Integer

                    ' The report's errors are copied from last to first under number 5090 before
                    ' the throw ends the run.
                    For cnt = rm.Errors.Count To 1 Step -1
                        Me.Errors.AppendError(5090, rm.Errors(cnt - 1).Description)
                    Next cnt

                    Throw New RueckmeldungGesamtOfficeLineException(5090)
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Checks for a report row on the station's order position and resource. Machine stations match
    ''' on Arbeitsplatznummer, all others on Mitarbeiternummer. IstRuesten is compared with
    ''' CShort(ruesten), which gives -1 for True.
    ''' </summary>
    Private Function ExistsArbeitsgangPositionsRueckmeldung(ByVal agPosition As ArbeitsgangPosition, ByVal ruesten As Boolean) As Boolean

        If CType(agPosition.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Masch Then
            Return _mandant.MainDevice.Lookup.RowExists("RueckmeldungID", "ELBELORPpsRueckmeldungen", _
                    "Mandant = " & CInt(_mandant.Id) & " AND BelPosID = " & agPosition.BelegPositionsHandle & " AND Arbeitsplatznummer = " & SqlStrings.ToSqlString(agPosition.RessourceNummerAG) & _
                    " AND IstRuesten = " & CShort(ruesten))
        Else
            Return _mandant.MainDevice.Lookup.RowExists("RueckmeldungID", "ELBELORPpsRueckmeldungen", _
                    "Mandant = " & CInt(_mandant.Id) & " AND BelPosID = " & agPosition.BelegPositionsHandle & " AND Mitarbeiternummer = " & SqlStrings.ToSqlString(agPosition.RessourceNummerAG) & _
                    " AND IstRuesten = " & CShort(ruesten))
        End If


    End Function

    ''' <summary>
    ''' Sums the reported seconds for one station on its order position. Setup or production rows
    ''' are chosen by ruesten, and the resource is matched as in
    ''' ExistsArbeitsgangPositionsRueckmeldung. Rows are read with Readuncommitted, and rows lacking
    ''' a start or an end are skipped.
    ''' </summary>
    Private Function GetIstZeitforKapazitaetsstelle(ByVal agPosition As ArbeitsgangPosition, ByVal ruesten As Boolean) As Decimal

        Dim command As IGenericCommand

        Dim sql As String = "SELECT DatumZeitStart, DatumZeitEnde, IstPausenabzug, Mitarbeiternummer, Arbeitsplatznummer " &
                            "FROM ELBELORPpsRueckmeldungen WITH(Readuncommitted) WHERE Mandant = @mandantId AND BelPosID = @belegPositionId AND IstRuesten = @istRuesten"
        If CType(agPosition.RessourceTypAG, Konstanten.RessourcenListeTypKapazitaetsstellenArten) = Konstanten.RessourcenListeTypKapazitaetsstellenArten.Masch Then
            sql = sql & " AND Arbeitsplatznummer = @ressourcenummerAg"
        Else
            sql = sql & " AND Mitarbeiternummer = @ressourcenummerAg"
        End If

        command = _mandant.MainDevice.GenericConnection.CreateSqlStringCommand(sql)

        With command
            .AppendInParameter("mandantId", GetType(Int32), _mandant.Id)
            .AppendInParameter("belegPositionId", GetType(Int32), agPosition.BelegPositionsHandle)
            .AppendInParameter("istRuesten", GetType(Int16), ConversionHelper.ToDBBoolean(ruesten))
            .AppendInParameter("ressourcenummerAg", GetType(String), agPosition.RessourceNummerAG)
        End With

        Dim ist, secs As Decimal
        Dim reader As IGenericReader = command.ExecuteReader

        Using reader

            Do While reader.Read()
                If reader.GetNullableDateTime("DatumZeitStart").HasValue AndAlso reader.GetNullableDateTime("DatumZeitEnde").HasValue Then
                    secs = CDec(reader.GetDateTime("DatumZeitEnde").Subtract(reader.GetDateTime("DatumZeitStart")).TotalSeconds)
                    If secs > 0 Then
                        ' For rows with break deduction, the Tools.PauseGet value is multiplied by
                        ' 60 and subtracted. A span from 08:00 to 09:00 is 3600 s, and a value of
                        ' 15 reduces it to 2700 s.
                        If reader.GetDBBoolean("IstPausenAbzug") Then
                            secs = secs - (Tools.PauseGet(_mandant, _
                                    reader.GetString("Mitarbeiternummer"), _
                                    reader.GetString("Arbeitsplatznummer"), _
                                    reader.GetDateTime("DatumZeitStart"), _
                                    reader.GetDateTime("datumzeitende"), 2) * 60)

                        End If
                    End If
                    ' A break longer than the span adds 0 rather than lowering the sum.
                    If secs < 0 Then secs = Nothing

                    ist = ist + secs
                End If
            Loop

        End Using

        Return ist

    End Function

    ''' <summary>
    ''' Books the withdrawal for one "MA" position. It runs for orders with an empty Fertigungsart,
    ''' and for "EF" orders unless the position's Materialteileart is "IT". Any other Fertigungsart
    ''' skips it.
    ''' </summary>
    Private Sub RueckmeldungMaterialExecute(ByVal faPosition As BelegPosition)

        If Me.FABeleg.Fertigungsart <> String.Empty AndAlso (Me.FABeleg.Fertigungsart <> "EF" OrElse faPosition.Materialteileart = "IT") Then Exit Sub

        Dim rm As New Rueckmeldung

        rm.Init(_mandant)
        rm.RueckmeldungTyp = Rueckmeldung.RueckmeldungsTypen.Entnahme
        rm.BelegHandle = Me.FABeleg.BelegHandle
        rm.BelegPositionsHandle = faPosition.BelegPositionsHandle
        rm.Artikelnummer = faPosition.RessourceNummer
        rm.AuspraegungsHandle = faPosition.AuspraegungsHandle
        rm.DatumZeitStart = Me.DatumGesamtfertigmeldung
        rm.DatumZeitEnde = Me.DatumGesamtfertigmeldung
        rm.LagerplatzHandle = faPosition.PlatzHandle
        rm.Mitarbeiternummer = Me.Mitarbeiternummer
        rm.MandantenJahr = Me.MandantenJahr

        ' Menge ermiteln
        If Me.FABeleg.Fertigungsmenge > 0 Then

            ' A quantity is derived only when the order's Fertigungsmenge is positive, and the
            ' zero check below decides whether anything is saved.
            If Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung Then

                rm.Menge = faPosition.Fertigungsmenge

            Else

                ' For RestZuSoll: take the target for everything reported including this run.
                ' Subtract what the position has booked beyond the target for the order's rest
                ' still open after this run. Negative results become 0. The proportional mode
                ' takes the target for IstMenge alone.
                If Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.RestZuSoll Then
                    rm.Menge = BasicFunctions.Sollmenge(faPosition.Menge, Me.IstMenge + Me.FABeleg.IstMenge, _
                                            faPosition.Umrechnungsfaktor, BasicFunctions.CBool2(faPosition.IstEinmalmenge))
                    rm.Menge -= (faPosition.IstMenge - BasicFunctions.Sollmenge(faPosition.Menge, Me.FABeleg.Fertigungsmenge - Me.FABeleg.IstMenge - Me.IstMenge, faPosition.Umrechnungsfaktor, BasicFunctions.CBool2(faPosition.IstEinmalmenge)))
                    If rm.Menge < 0 Then rm.Menge = 0
                Else
                    rm.Menge = BasicFunctions.Sollmenge(faPosition.Menge, Me.IstMenge, faPosition.Umrechnungsfaktor, False)
                End If

            End If

            ' A one-time quantity is booked whole only while the position has nothing booked, and
            ' as 0 afterwards, whatever the mode.
            If BasicFunctions.CBool2(faPosition.IstEinmalmenge) Then
                If faPosition.IstMenge > 0 Then
                    rm.Menge = 0
                Else
                    rm.Menge = faPosition.Menge
                End If
            End If


            ' Rounded to the position's MengeNks decimals before the zero check.
            rm.Menge = BasicFunctions.RoundFix(rm.Menge, faPosition.MengeNks, 1S)

        End If

        ' 0-Rueckmeldung nicht speichern
        If rm.Menge = 0 Then Exit Sub

        ' IstEnde of each material report follows MitFertigungsauftragBeenden.
        rm.IstEnde = Me.MitFertigungsauftragBeenden
        rm.IstExternerAufruf = False

        ' On a failed save the errors are copied from last to first under 5002, then the throw
        ' aborts Execute before its transaction starts.
        If Not rm.Save(False, True, Me.IstDialogErfassung) Then

            Dim cnt As Integer

            For cnt = rm.Errors.Count To 1 Step -1
                Me.Errors.AppendError(5002, rm.Errors(cnt - 1).Description)
            Next cnt

            Throw New RueckmeldungGesamtOfficeLineException(5002)
        End If

    End Sub

    ''' <summary>
    ''' Books one "VS" position, only for "EF" orders. Unlike the material booking, the target
    ''' calculation here ignores the one-time flag, and MengeGut is set equal to Menge.
    ''' </summary>
    Private Sub RueckmeldungVerschnittExecute(ByVal faPosition As BelegPosition)

        If Me.FABeleg.Fertigungsart <> "EF" Then Exit Sub

        Dim rm As New Rueckmeldung

        rm.Init(_mandant)

        rm.RueckmeldungTyp = Rueckmeldung.RueckmeldungsTypen.Verschnitt
        rm.BelegHandle = Me.FABeleg.BelegHandle
        rm.BelegPositionsHandle = faPosition.BelegPositionsHandle
        rm.Artikelnummer = faPosition.RessourceNummer
        rm.AuspraegungsHandle = faPosition.AuspraegungsHandle
        rm.DatumZeitStart = Me.DatumGesamtfertigmeldung
        rm.DatumZeitEnde = Me.DatumGesamtfertigmeldung
        rm.LagerplatzHandle = faPosition.PlatzHandle
        rm.Mitarbeiternummer = Me.Mitarbeiternummer
        rm.MandantenJahr = Me.MandantenJahr

        ' Menge ermiteln
        If Me.FABeleg.Fertigungsmenge > 0 Then

            If Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung Then

                rm.Menge = faPosition.Fertigungsmenge

            Else

                If Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.RestZuSoll Then
                    rm.Menge = BasicFunctions.Sollmenge(faPosition.Menge, Me.IstMenge + Me.FABeleg.IstMenge, faPosition.Umrechnungsfaktor, False)
                    rm.Menge -= (faPosition.IstMenge - BasicFunctions.Sollmenge(faPosition.Menge, Me.FABeleg.Fertigungsmenge - Me.FABeleg.IstMenge - Me.IstMenge, faPosition.Umrechnungsfaktor, False))
                    If rm.Menge < 0 Then rm.Menge = 0
                Else
                    ' Proportional share: Sollmenge 6 on Fertigungsmenge 12 with IstMenge 4 gives
                    ' 6 / 12 * 4 = 2. The outer check keeps the divisor positive.
                    rm.Menge = (faPosition.Sollmenge / Me.FABeleg.Fertigungsmenge) * Me.IstMenge
                End If

            End If

        End If

        ' 0-Rueckmeldung nicht speichern
        If rm.Menge = 0 Then Exit Sub

        rm.MengeGut = rm.Menge
        rm.IstEnde = Me.MitFertigungsauftragBeenden
        rm.IstExternerAufruf = False

        If Not rm.Save(False, True, Me.IstDialogErfassung) Then

            Dim cnt As Integer

            For cnt = rm.Errors.Count To 1 Step -1
                Me.Errors.AppendError(5002, rm.Errors(cnt - 1).Description)
            Next cnt

            Throw New RueckmeldungGesamtOfficeLineException(5002)
        End If

    End Sub

    ''' <summary>
    ''' Books one "FF" position, only for "EF" orders, with supplier account and price. Its duration
    ''' is always computed for the run's IstMenge at the position's Leistungsgrad, whatever the
    ''' booking mode.
    ''' </summary>
    Private Sub RueckmeldungFremdfertigungExecute(ByVal faPosition As BelegPosition)

        If Me.FABeleg.Fertigungsart <> "EF" Then Exit Sub

        Dim rm As New Rueckmeldung

        rm.GetMandantenPropertiesOnInit = True

        rm.Init(_mandant)
        rm.MaterialEntnahmeArt = Me.MaterialEntnahmeArt
        rm.MaterialZugangArt = Me.MaterialZugangArt
        rm.MandantenJahr = Me.MandantenJahr
        rm.RueckmeldungTyp = Rueckmeldung.RueckmeldungsTypen.Fremdarbeit
        rm.BelegHandle = Me.FABeleg.BelegHandle
        rm.BelegPositionsHandle = faPosition.BelegPositionsHandle
        rm.LieferantKonto = faPosition.FremdfertigerKonto
        rm.Artikelnummer = faPosition.RessourceNummer
        rm.IstRuesten = False
        rm.Mitarbeiternummer = Me.Mitarbeiternummer
        ' Only the order's last "AP", "FF" or "AG" position follows MitFertigungsauftragBeenden.
        ' Every other external position is always ended.
        If rm.BelegPositionsHandle = Me.BelegPositionIdLastGet(rm.BelegHandle) Then
            rm.IstEnde = Me.MitFertigungsauftragBeenden
        Else
            rm.IstEnde = True
        End If

        rm.DatumZeitStart = Me.DatumGesamtfertigmeldung.Date

        rm.DatumZeitEnde = rm.DatumZeitStart.AddSeconds(CDbl(IstZeitCalculate(faPosition, Me.IstMenge, faPosition.Leistungsgrad)))

        If Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung Then
            rm.Menge = faPosition.Fertigungsmenge
            rm.MengeGut = faPosition.Fertigungsmenge
        ElseIf Me.MaterialZeitBuchungsArt = MaterialZeitBuchungsArten.RestZuSoll Then
            rm.Menge = faPosition.Fertigungsmenge - faPosition.IstMenge
            If rm.Menge < 0 Then rm.Menge = 0
            rm.MengeGut = rm.Menge
        Else
            rm.Menge = Me.IstMenge
            rm.MengeGut = Me.IstMenge
        End If


        rm.EinzelpreisIst = faPosition.Preis
        rm.IstExternerAufruf = False

        ' On a failed save the errors are copied from last to first under 5004, and the throw
        ' aborts Execute.
        If Not rm.Save(False, True, Me.IstDialogErfassung) Then

            Dim cnt As Integer

            For cnt = rm.Errors.Count To 1 Step -1
                Me.Errors.AppendError(5004, rm.Errors(cnt - 1).Description)
            Next cnt

            Throw New RueckmeldungGesamtOfficeLineException(5004)

        End If

    End Sub

    ''' <summary>
    ''' Books the Fertigmeldung for the order's article, variant and storage place. It exits when
    ''' MaterialZugangArt is BeiFertigmeldung.
    ''' </summary>
    Private Sub RueckmeldungFertigmeldungExecute()

        If Me.MaterialZugangArt = Rueckmeldung.MaterialZugangArten.BeiFertigmeldung Then Exit Sub

        Dim rm As New Rueckmeldung

        rm.Init(_mandant)

        rm.RueckmeldungTyp = Rueckmeldung.RueckmeldungsTypen.Fertigung
        rm.BelegHandle = Me.FABeleg.BelegHandle
        rm.DatumZeitStart = Me.DatumGesamtfertigmeldung
        rm.DatumZeitEnde = rm.DatumZeitStart
        rm.IstEnde = Me.MitFertigungsauftragBeenden
        rm.LagerplatzHandle = Me.FABeleg.PlatzHandle
        rm.AuspraegungsHandle = Me.FABeleg.AuspraegungsHandle
        rm.Artikelnummer = Me.FABeleg.Artikelnummer
        rm.MandantenJahr = Me.MandantenJahr
        rm.Mitarbeiternummer = Me.Mitarbeiternummer

        Select Case Me.MaterialZeitBuchungsArt
            ' IstGleichSollBeiNichtVorhandenerRueckmeldung books the full Fertigungsmenge only
            ' while the order has no IstMenge, and 0 otherwise. RestZuSoll books the open rest,
            ' e.g. 10 - 7 = 3, clamped at 0.
            Case MaterialZeitBuchungsArten.IstGleichSollBeiNichtVorhandenerRueckmeldung
                If Me.FABeleg.IstMenge <> Nothing Then
                    rm.Menge = 0
                    rm.MengeGut = 0
                Else
                    rm.Menge = Me.FABeleg.Fertigungsmenge
                    rm.MengeGut = rm.Menge
                End If

            Case MaterialZeitBuchungsArten.RestZuSoll

                rm.Menge = Me.FABeleg.Fertigungsmenge - Me.FABeleg.IstMenge
                If rm.Menge < 0 Then rm.Menge = 0
                rm.MengeGut = rm.Menge

            Case Else
                rm.Menge = Me.IstMenge
                rm.MengeGut = Me.IstMenge

        End Select

        ' Unlike the material and Verschnitt reports, there is no zero check here, so a zero
        ' quantity is still saved.
        rm.Menge = Mathematic.Round(rm.Menge, _mandant.MainDevice.Lookup.GetInt16("DezimalstellenLager", "ELBELORArtikel", _
                                "Mandant = " & CInt(_mandant.Id) & " AND Artikelnummer = " & SqlStrings.ToSqlString(Me.FABeleg.Artikelnummer), 0S))
        rm.MengeGut = rm.Menge
        rm.Lagerplaetze = Me.Lagerplaetze
        rm.IstExternerAufruf = False

        ' On a failed save the errors are copied from last to first under 5006, and the throw
        ' aborts Execute.
        If Not rm.Save(False, True, Me.IstDialogErfassung) Then

            Dim cnt As Integer

            For cnt = rm.Errors.Count To 1 Step -1
                Me.Errors.AppendError(5006, rm.Errors(cnt - 1).Description)
            Next cnt

            Throw New RueckmeldungGesamtOfficeLineException(5006)
        End If

    End Sub


    ''' <summary>
    ''' Duration in seconds for a quantity. The piece time from StueckzeitText is divided by the
    ''' converted Umrechnungsfaktor, multiplied by menge, and divided by Leistungsgrad as a
    ''' percentage, then rounded to 4 decimals. For example, 60 s per piece, a factor converting to
    ''' 1, and 10 pieces at 80 give 60 * 10 / 0.8 = 750 s. A Leistungsgrad of 0 makes the Decimal
    ''' division throw.
    ''' </summary>
    Private Function IstZeitCalculate(ByVal faPosition As BelegPosition, ByVal menge As Decimal, ByVal leistungsgrad As Decimal) As Decimal

        Dim sekunden As Decimal

        sekunden = CDec(ZeitKonvertierung.TextToTimeSeconds(faPosition.StueckzeitText, _mandant))
        sekunden = sekunden / BasicFunctions.UmrechnungsfaktorKonvertieren(faPosition.Umrechnungsfaktor)
        sekunden = sekunden * (menge / (0.01D * leistungsgrad))

        Return Mathematic.Round(sekunden, 4)

    End Function

    ''' <summary>
    ''' True when any report row of any type exists for the order and position, read with
    ''' Readuncommitted.
    ''' </summary>
    Private Function RueckmeldungVorhanden(ByVal faPosition As BelegPosition) As Boolean

        Dim sql As String

        sql = "SELECT RueckmeldungID " & _
                "FROM ELBELORPpsRueckmeldungen WITH(Readuncommitted) " & _
                "WHERE Mandant = " & CInt(_mandant.Id) & _
                    " AND BelID = " & CInt(faPosition.BelegHandle) & _
                    " AND BelPosID = " & CInt(faPosition.BelegPositionsHandle)

        Using reader As IGenericReader = _mandant.MainDevice.GenericConnection.ExecuteReader(sql)
            Return reader.HasRows
        End Using

    End Function

    ''' <summary>
    ''' Returns the BelPosId of the last "AP", "FF" or "AG" position in Position order, walking back
    ''' from the end. With none of those it returns the last position's id, and with no positions it
    ''' returns 0. Positions 10 AG, 20 MA and 30 VS give the id of 10.
    ''' </summary>
    Private Function BelegPositionIdLastGet(ByVal belegHandle As Integer) As Integer
        Dim sql As String
        Dim istMoveLast As Boolean

        sql = _
            "SELECT BelPosId, " & _
                    "Ressourcetyp  " & _
            "FROM ELBELORPpsFaBelegePositionen WITH(Readuncommitted) " & _
            "WHERE Mandant=" & CInt(_mandant.Id) & _
                    " AND BelID = " & belegHandle & _
            " ORDER BY Position"

        Using recordSet As IGenericRecordset = _mandant.MainDevice.GenericConnection.OpenRecordset(sql, False)

            If recordSet.RecordCount = Nothing Then Return 0
            recordSet.MoveLast()

            Do

                If recordSet.GetString("RessourceTyp") = "AP" OrElse recordSet.GetString("RessourceTyp") = "FF" OrElse recordSet.GetString("RessourceTyp") = "AG" Then
                    istMoveLast = True
                    Exit Do
                Else
                    recordSet.MovePrevious()
                End If

                If recordSet.BOF Then
                    Exit Do
                End If
            Loop

            If Not istMoveLast Then recordSet.MoveLast()

            Return recordSet.GetInt32("BelPosId")

        End Using

    End Function

    ''' <summary>
    ''' The aliases share Short values, so Einmal and MaterialFertigmengeEntnehmen act like
    ''' IstGleichSollBeiNichtVorhandenerRueckmeldung, and Standard acts like RestZuSoll. Every value
    ''' other than 1 and 2, including 0 and 3 to 9, takes the Case Else or proportional branch
    ''' everywhere in this class.
    ''' </summary>
    Public Enum MaterialZeitBuchungsArten As Short
        AnteiligMaterialZeitGemaessFertigungsmenge = 0
        IstGleichSollBeiNichtVorhandenerRueckmeldung = 1
        RestZuSoll = 2
        ' the names another engine version gives the booking kinds (034 GesamtFm/RueckmeldungProvider)
        Material = 3
        Fertigmeldung = 4
        Beides = 5
        NurZeit = 6
        Hauptmenge = 7
        ' the names 155 GesamtFM gives: once (full quantity if nothing booked yet), the open remainder
        Einmal = IstGleichSollBeiNichtVorhandenerRueckmeldung
        Standard = RestZuSoll
        ' name of 078 (online production): the remainder with every completion
        BeiJederRueckmeldung = RestZuSoll
        ' names of 021 (GesamtFmRetrograd): the full quantity once, the target of the reported quantity, the
        ' target of the whole calculation, no material booking
        MaterialFertigmengeEntnehmen = IstGleichSollBeiNichtVorhandenerRueckmeldung
        MaterialRMSollEntnehmen = RestZuSoll
        MaterialGesamtkalkulationSollEntnehmen = 8
        KeineBuchung = 9
    End Enum

End Class
