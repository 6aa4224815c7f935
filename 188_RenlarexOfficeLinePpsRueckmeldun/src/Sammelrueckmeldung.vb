' Combines bookings for several FA positions worked at one Arbeitsplatz into a single run. Init
' must be called first. It stores the Mandant that every query, lookup, semaphore and save uses,
' and it resets the identity fields and the error list. FaPositionSearch fills
' ArbeitsplatzPositionen with the operations at a given Arbeitsplatz that use every entry in
' MaterialPositionen. Execute works inside one database transaction: it turns both time windows
' into net minutes, sums target times over FAPositionen, then saves material bookings,
' Arbeitsplatz bookings and completion bookings in that order. Each save holds an exclusive
' Fertigungsauftrag semaphore, and failed saves are collected in Errors rather than thrown.
Imports Renlarex.OfficeLine.Pps.Pelriro
Imports Renlarex.OfficeLine.Engine
Imports System.Collections.Generic
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.Core.MultiUser
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data

''' <summary>
''' Sammelrueckmeldung
''' </summary>
Public Class Sammelrueckmeldung
    ''' <summary>
    ''' The four DateTime fields start at DateTime.MinValue. Execute subtracts start from end for
    ''' each pair. RueckmeldungCreateArbeitsplatz books the Ruesten part only when its start and end
    ''' differ, so leaving both Ruesten values unset skips that booking.
    ''' </summary>
    Private _datumZeitStartRuesten As DateTime = New DateTime()
    Private _datumZeitEndeRuesten As DateTime = New DateTime()
    Private _datumZeitStartStueckzeit As DateTime = New DateTime()
    Private _datumZeitEndeStueckzeit As DateTime = New DateTime()
    ''' <summary>
    ''' Mitarbeiternummer and Arbeitsplatznummer feed the pause lookup in Execute, the
    ''' Verrechnungssatz lookup and every saved booking. Clear resets both to empty strings.
    ''' </summary>
    Private _mitarbeiternummer As String = String.Empty
    Private _arbeitsplatznummer As String = String.Empty
    Private _mandantenJahr As Short
    ''' <summary>
    ''' Replaced by Clear and again at the start of each Execute, so callers see only the errors of
    ''' the latest run.
    ''' </summary>
    Private _errors As ApplicationStateInfo
    ''' <summary>
    ''' Actual net minutes computed by Execute, which subtracts pauses and rounds to 3 places.
    ''' RueckmeldungCreateArbeitsplatz splits these across positions.
    ''' </summary>
    Private _zeitStueck As Decimal
    Private _zeitRuesten As Decimal
    ''' <summary>
    ''' Target-minute sums over all FAPositionen, rebuilt from zero by every Execute. They are the
    ''' denominators for the proportional time split.
    ''' </summary>
    Private _sollzeitStueck As Decimal
    Private _sollzeitRuesten As Decimal
    ''' <summary>
    ''' Backing fields for the three collections. The properties create them on first access, so
    ''' they are never Nothing to callers.
    ''' </summary>
    Private _materialPositionen As SammelRueckmeldungMaterialCollection
    Private _faPositionen As SammelRueckmeldungFaPositionCollection
    Private _arbeitsplatzPositionen As SammelRueckmeldungArbeitsplatzCollection

    ''' <summary>
    ''' Set only by Init. Until then every query and save dereferences Nothing and throws
    ''' NullReferenceException.
    ''' </summary>
    Private _mandant As Mandant
    ''' <summary>
    ''' Execute raises MeterInit once per FA position with a growing total, MeterUpdate before each
    ''' booking step, and MeterRemove when it finishes or fails.
    ''' </summary>
    Public Event MeterInit As EventHandler(Of TaskMeterInitEventArgs)
    Public Event MeterUpdate As EventHandler(Of TaskMeterUpdateEventArgs)
    Public Event MeterRemove As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Materialpositionen für die Sammelrueckmeldung
    ''' </summary>
    Public ReadOnly Property MaterialPositionen() As SammelRueckmeldungMaterialCollection
        Get
            ' Created lazily so callers can add material entries without setup. FaPositionSearch
            ' turns each entry into a filter, and RueckmeldungCreateMaterial looks entries up by
            ' article and AuspraegungId.
            If _materialPositionen Is Nothing Then
                _materialPositionen = New SammelRueckmeldungMaterialCollection
            End If
            Return _materialPositionen
        End Get
    End Property

    ''' <summary>
    ''' Fertigungsauftrags Positionen für die Sammelrueckmeldung
    ''' </summary>
    Public ReadOnly Property FAPositionen() As SammelRueckmeldungFaPositionCollection
        Get
            ' The caller must fill each entry's handles, Menge, Gutmenge and flags before Execute.
            ' Execute walks this collection four times, and the loops must see the same entries
            ' each time.
            If _faPositionen Is Nothing Then
                _faPositionen = New SammelRueckmeldungFaPositionCollection()
            End If
            Return _faPositionen
        End Get
    End Property

    ''' <summary>
    ''' Arbeitsplatzpositionen für die Sammelrueckmeldung
    ''' </summary>
    Public ReadOnly Property ArbeitsplatzPositionen() As SammelRueckmeldungArbeitsplatzCollection
        Get
            ' FaPositionSearch replaces this backing field on every call, so a reference taken
            ' before a search still points at the older entries.
            If _arbeitsplatzPositionen Is Nothing Then
                _arbeitsplatzPositionen = New SammelRueckmeldungArbeitsplatzCollection()
            End If
            Return _arbeitsplatzPositionen
        End Get
    End Property

    ''' <summary>
    ''' Startzeit réwé Zeit
    ''' </summary>
    Public Property DatumZeitStartRuesten() As DateTime
        Get
            Return _datumZeitStartRuesten
        End Get
        Set(ByVal value As DateTime)
            _datumZeitStartRuesten = value
        End Set
    End Property

    ''' <summary>
    ''' Endezeit réwé Zeit
    ''' </summary>
    Public Property DatumZeitEndeRuesten() As DateTime
        Get
            Return _datumZeitEndeRuesten
        End Get
        Set(ByVal value As DateTime)
            _datumZeitEndeRuesten = value
        End Set
    End Property

    ''' <summary>
    ''' Startzeit Stückzeit
    ''' </summary>
    Public Property DatumZeitStartStueckzeit() As DateTime
        Get
            Return _datumZeitStartStueckzeit
        End Get
        Set(ByVal value As DateTime)
            _datumZeitStartStueckzeit = value
        End Set
    End Property

    ''' <summary>
    ''' Endezeit Stückzeit
    ''' </summary>
    Public Property DatumZeitEndeStueckzeit() As DateTime
        Get
            Return _datumZeitEndeStueckzeit
        End Get
        Set(ByVal value As DateTime)
            _datumZeitEndeStueckzeit = value
        End Set
    End Property
    ''' <summary>
    ''' Mitarbeiternummer
    ''' </summary>
    Public Property Mitarbeiternummer() As String
        Get
            Return _mitarbeiternummer
        End Get
        Set(ByVal value As String)
            _mitarbeiternummer = value
        End Set
    End Property


    ''' <summary>
    ''' Arbeitsplatznummer
    ''' </summary>
    Public Property Arbeitsplatznummer() As String
        Get
            Return _arbeitsplatznummer
        End Get
        Set(ByVal value As String)
            _arbeitsplatznummer = value
        End Set
    End Property


    ''' <summary>
    ''' Mandantenjahr
    ''' </summary>
    Public Property MandantenJahr() As Short
        Get
            ' Copied into every booking that Execute saves. Clear resets it to 0.
            Return _mandantenJahr
        End Get
        Set(ByVal value As Short)
            _mandantenJahr = value
        End Set
    End Property

    ''' <summary>
    ''' Fehler
    ''' </summary>
    Public Property Errors() As ApplicationStateInfo
        Get
            ' Execute assigns a new ApplicationStateInfo here, so an instance read before Execute
            ' does not receive that run's errors.
            Return _errors
        End Get
        Set(ByVal value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    ''' <summary>
    ''' Daten initialisieren
    ''' </summary>
    ''' <param name="mandant">Mandant</param>
    Public Function Init(ByVal mandant As Mandant) As Boolean
        ' The Mandant is stored before Clear runs. Clear leaves the positions, the dates and the
        ' computed times untouched, so those survive a repeated Init. The result is always True.
        _mandant = mandant
        Clear()
        Return True
    End Function

    ''' <summary>
    ''' FA-Positionssuche bezüglich des Arbeitsplatzes und der vorhandenen Materialpositionen
    ''' </summary>
    ''' <param name="arbeitsplatz">Arbeitsplatz</param>
    Public Function FaPositionSearch(ByVal arbeitsplatz As String) As Boolean
        Dim ret As Boolean
        Dim item As SammelRueckmeldungMaterial
        Dim pos As SammelrueckmeldungArbeitsplatz
        Dim reader As IGenericReader
        Dim sql As String

        ' Starting a new collection means the result holds only rows from this search.
        _arbeitsplatzPositionen = New SammelRueckmeldungArbeitsplatzCollection()
        ' Selects operation positions of type 1 at the given Arbeitsplatz. The header joins keep
        ' only FA documents with IstEingelastet nonzero, IstBeendet 0 and Aktiv -1, and the
        ' position join requires an active 'AG' position. The Arbeitsplatz value is quoted through
        ' SqlStrings.ToSqlString.
        sql = "SELECT Ag.BelId, Ag.BelPosId, Ag.BelAgPosId, Fa.Artikelnummer, Fa.Matchcode " & _
              "FROM ELBELORPpsFaBelegeAGPositionen Ag WITH(READUNCOMMITTED) " & _
              "INNER JOIN KHKPPSFaBelegePositionen AS POS WITH(READUNCOMMITTED) ON Ag.Mandant=POS.Mandant AND Ag.BelId=POS.BelId AND Ag.BelPosId=POS.BelPosId  " & _
              "INNER JOIN KHKPPSFaBelege Fa WITH(READUNCOMMITTED) ON Ag.Mandant=Fa.Mandant AND Ag.BelId=Fa.BelId " & _
              "WHERE Ag.Mandant=" & _mandant.Id & " AND Ag.RessourcetypAg=" & 1 & " AND Ag.RessourceNummerAg=" & SqlStrings.ToSqlString(arbeitsplatz) & " AND Fa.IstEingelastet<>0 AND Fa.IstBeendet=0 AND Fa.Aktiv = -1 AND POS.Aktiv = -1 AND POS.RessourceTyp = 'AG'"

        ' Each material entry appends one AND EXISTS clause, so an operation matches only if it
        ' has an active MA position for every listed article and AuspraegungId. With two entries,
        ' both pairs must appear under the same operation. With no entries, no material filter is
        ' added and every qualifying operation at the Arbeitsplatz matches.
        For i = 0 To MaterialPositionen.Count - 1
            item = MaterialPositionen(i)
            sql = sql & " AND EXISTS ( SELECT BelPosID FROM KHKPPSFaBelegePositionen WITH(READUNCOMMITTED) WHERE Mandant=Ag.Mandant AND BelPosIdAp=Ag.BelPosID AND Aktiv = -1 AND Ressourcetyp='MA' AND Ressourcenummer=" & Global.Renlarex.Core.Tools.SqlStrings.ToSqlString(item.Artikelnummer) & " AND AuspraegungId=" & item.AuspraegungsHandle & ")"
        Next
        ' ORDER BY is appended after all EXISTS clauses so it closes the statement. Results come
        ' back grouped by document, then by position.
        sql = sql & " ORDER BY Ag.BelId, Ag.BelPosId"

        ' The Finally block disposes the reader even when ReadBasisDaten throws partway through
        ' the rows.
        reader = _mandant.MainDevice.GenericConnection.ExecuteReader(sql, GenericReaderBehaviour.ReadUncommited)
        Try
            While reader.Read
                ' Each row becomes one entry bound to the same Mandant. ReadBasisDaten copies the
                ' row's columns into it.
                pos = New SammelrueckmeldungArbeitsplatz(_mandant)
                pos.ReadBasisDaten(reader)
                _arbeitsplatzPositionen.Add(pos)
            End While
        Finally
            If reader IsNot Nothing Then
                reader.Dispose()
            End If
        End Try

        ' Inactive entries are removed first, and only the remaining ones load their full data.
        ArbeitsplatzPositionenRead()
        ' Returns True whenever no exception escapes, including when no rows matched.
        ret = True
        Return ret
    End Function

    ''' <summary>
    ''' Sammelrueckmeldung ausführen
    ''' </summary>
    Public Function Execute() As Boolean
        Dim ret As Boolean
        Dim posFa As SammelRueckmeldungFa
        Dim faors As Decimal
        Dim reader As IGenericReader
        Dim sqlSollZeiten As String
        Dim pausezeit As Double

        ' Every booking below shares this transaction, so an exception anywhere rolls back all of
        ' them. Save failures that do not throw are recorded in Errors and still get committed
        ' with the rest.
        Try
            ' Transaction starten
            _mandant.MainDevice.GenericConnection.BeginTransaction()

            ' Zeit und Pausen in Minuten ermitteln
            pausezeit = Convert.ToDouble(Tools.PauseGet(_mandant, Me.Mitarbeiternummer, Me.Arbeitsplatznummer, DatumZeitStartRuesten, DatumZeitEndeRuesten, 2))
            ' Example: Ruesten from 08:00 to 08:45 with 10 pause minutes gives 45 − 10 = 35.000. A
            ' pause longer than the window would make the value negative, so it is clamped to 0.
            _zeitRuesten = CDec(Mathematic.Round(DatumZeitEndeRuesten.Subtract(DatumZeitStartRuesten).TotalMinutes - pausezeit, 3))
            If _zeitRuesten < 0 Then
                _zeitRuesten = 0
            End If
            pausezeit = Convert.ToDouble(Tools.PauseGet(_mandant, Me.Mitarbeiternummer, Me.Arbeitsplatznummer, DatumZeitStartStueckzeit, DatumZeitEndeStueckzeit, 2))
            ' The same calculation for the Stueck window. A result of 0 or less becomes 1 instead
            ' of 0, so at least one minute is always available to distribute.
            _zeitStueck = CDec(Mathematic.Round(DatumZeitEndeStueckzeit.Subtract(DatumZeitStartStueckzeit).TotalMinutes - pausezeit, 3))
            If _zeitStueck <= 0 Then
                _zeitStueck = 1
            End If

            ' Sollzeiten aufsummieren
            _sollzeitStueck = 0
            ' Both sums are reset so a repeated Execute does not add onto the previous run's
            ' totals.
            _sollzeitRuesten = 0

            ' The new error list is created before any booking, so helper errors land in it. An
            ' exception thrown before this point appends to the older list instead.
            Me.Errors = New ApplicationStateInfo()

            For Each posFa In FAPositionen
                ' Marked OK before any booking. The helpers only ever set this flag to False,
                ' never back to True.
                posFa.RueckmeldungOK = True
                ' Reads the target times of this position's own operation line by document handle
                ' and position handle.
                sqlSollZeiten = "SELECT Ruestzeit, Stueckzeit, Ruestzeittext, Stueckzeittext, Umrechnungsfaktor " & _
                                "FROM KHKPPSFaBelegePositionen WITH(Readuncommitted) WHERE Aktiv = -1 AND Mandant = " & Me._mandant.Id & " AND BelId = " & posFa.BelegHandleFA & " AND BelPosId = " & posFa.BelegPositionsHandleFA
                reader = _mandant.MainDevice.GenericConnection.ExecuteReader(sqlSollZeiten, GenericReaderBehaviour.NoLocks Or GenericReaderBehaviour.ReadUncommited)
                Try
                    If reader.Read Then
                        ' A NULL Umrechnungsfaktor counts as 1.
                        faors = reader.GetNullableDecimal("Umrechnungsfaktor").GetValueOrDefault(1)
                        'Sollzeiten kumulieren:Stückzeit und Rüstzeit in Stunden umrechnen und Sollzeit für Menge anhand Umrechnungsfaktor anpassen
                        _sollzeitStueck += CDec(Tool.ZeitKonvertierung.TextToTimeHours(reader.GetString("Stueckzeittext"), _mandant) * 60 / faors * Convert.ToDouble(posFa.Menge))
                        ' Example: a Stueckzeittext of 0.5 hours gives 30 minutes. With
                        ' Umrechnungsfaktor 10 and Menge 20, 30 / 10 × 20 = 60 minutes are added
                        ' to the Stueck sum. The Ruesten text adds its minutes once per position,
                        ' whatever the Menge.
                        _sollzeitRuesten += CDec(Tool.ZeitKonvertierung.TextToTimeHours(reader.GetString("Ruestzeittext"), _mandant) * 60)
                        ' The stored per-position values are unscaled minutes.
                        ' RueckmeldungCreateArbeitsplatz itself divides by Umrechnungsfaktor and
                        ' multiplies by Menge. When no row matches, these fields keep their
                        ' earlier values and nothing is added to the sums.
                        posFa.SollStueckzeit = CDec(Tool.ZeitKonvertierung.TextToTimeHours(reader.GetString("Stueckzeittext"), _mandant) * 60)
                        posFa.SollRuestzeit = CDec(Tool.ZeitKonvertierung.TextToTimeHours(reader.GetString("Ruestzeittext"), _mandant) * 60)
                        posFa.Umrechnungsfaktor = faors
                    End If
                Finally
                    If reader IsNot Nothing Then
                        reader.Dispose()
                    End If
                End Try
            Next
            ' Ende Sollzeiten

            Dim lRueckMeldungCount As Integer
            Dim reader2 As IGenericRecordset
            Dim sql As String
            ' The progress total counts one Arbeitsplatz step per position plus one completion
            ' step for each last operation. For example, 3 positions with 1 last operation give 4;
            ' the material rows are added in the next loop.
            lRueckMeldungCount = 0

            For Each posFa In FAPositionen
                If posFa.IstLetzterArbeitsgang Then
                    lRueckMeldungCount += 1
                End If
                lRueckMeldungCount += 1
            Next

            For Each posFa In FAPositionen
                ' Fetches the active MA material lines under this operation, excluding
                ' Materialteileart 'IT' but keeping rows where it is NULL, in Position order.
                sql = "SELECT * FROM KHKPPSFaBelegePositionen WITH(Readuncommitted) " & _
                      "WHERE Mandant = " & _mandant.Id & " AND BelId = " & posFa.BelegHandleFA & " AND BelPosIdAp = " & posFa.BelegPositionsHandleFA & " AND Aktiv = -1 AND Ressourcetyp = 'MA' AND (Materialteileart <> 'IT' OR Materialteileart IS NULL) " & _
                      "ORDER BY Position"
                reader2 = _mandant.MainDevice.GenericConnection.OpenRecordset(sql, False)

                Try
                    ' The total grows by each position's material rows, and MeterInit is raised
                    ' again with the new value. For example, a start of 4 followed by 2 and 3 rows
                    ' gives 6, then 9.
                    lRueckMeldungCount = lRueckMeldungCount + reader2.RecordCount
                    RaiseEvent MeterInit(Me, New TaskMeterInitEventArgs(My.Resources.MessageRueckmeldungenProcess, lRueckMeldungCount))

                    ' RueckmeldungCreateMaterial reads the recordset's current row, so MoveNext
                    ' must come after the call.
                    While Not reader2.EOF
                        RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
                        RueckmeldungCreateMaterial(reader2, posFa)
                        reader2.MoveNext()
                    End While
                Finally
                    If reader2 IsNot Nothing Then
                        reader2.Dispose()
                    End If
                End Try

            Next

            ' Arbeitsplatz bookings run only after the material bookings of every position are
            ' done.
            For Each posFa In FAPositionen
                RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
                RueckmeldungCreateArbeitsplatz(posFa)
            Next

            ' Completion bookings come last and only for positions flagged as the last operation.
            For Each posFa In FAPositionen
                If posFa.IstLetzterArbeitsgang Then
                    RaiseEvent MeterUpdate(Me, New TaskMeterUpdateEventArgs())
                    RueckmeldungCreateFertigmeldung(posFa)
                End If
            Next

            ' Transaction beenden
            _mandant.MainDevice.GenericConnection.CommitTransaction()

            RaiseEvent MeterRemove(Me, New EventArgs())

            ' Reached only when no exception occurred. Because the helpers report failed saves
            ' through Errors and RueckmeldungOK instead of throwing, this can be True while Errors
            ' holds entries.
            ret = True
        Catch
            ' Raised on both paths so the progress display is always removed.
            RaiseEvent MeterRemove(Me, New EventArgs())
            ' Transaction rückrollen
            _mandant.MainDevice.GenericConnection.RollbackTransaction()
            ' Appends error 5039 with the text of the caught exception. The rollback above has
            ' already discarded every booking of this run.
            Errors.AppendError(5039, My.Resources.ErrorSammelrueckmeldungCreate, Err.Description)
        End Try
        Return ret
    End Function
    
    ''' <summary>
    ''' Resets only the identity fields and the error list. The dates, positions and computed
    ''' minutes are left as they are.
    ''' </summary>
    Private Sub Clear()
        _mitarbeiternummer = String.Empty
        _arbeitsplatznummer = String.Empty
        _mandantenJahr = 0
        _errors = New ApplicationStateInfo()
    End Sub

    ''' <summary>
    ''' Saves a Fertigmeldung for the FA document. It returns True at once unless the all-users
    ''' property PpsRueckmeldungenTeilezugang equals 1. A failed save or lock sets RueckmeldungOK to
    ''' False and returns False.
    ''' </summary>
    Private Function RueckmeldungCreateFertigmeldung(ByVal sammelrueckmeldungPosition As SammelRueckmeldungFa) As Boolean
        Dim ret As Boolean
        Dim rueckmeldung As Rueckmeldung
        Dim lagerpos As LagerPosition
        Dim split As Split
        lagerpos = New LagerPosition()

        ' Teileablieferung nur konsolidieren, wenn Einstellung in der Anmeldung es vorsahen
        split = sammelrueckmeldungPosition.Split
        If _mandant.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenTeilezugang <> 1 Then
            Return True

        Else

            rueckmeldung = New Rueckmeldung()
            With rueckmeldung
                .Init(_mandant)
                split = sammelrueckmeldungPosition.Split
                ' With more than one split position, the whole Split is passed on and
                ' LagerplatzHandle is 0. Otherwise the storage places are taken from
                ' Positionen(1).
                If split.Positionen.Count > 1 Then
                    .Split = split
                    .LagerplatzHandle = 0
                Else
                    ' If reading Positionen(1) throws, the booking gets an empty Lagerplaetze
                    ' collection and LagerplatzHandle stays as Init left it.
                    Try
                        Dim splitData As SplitPosition = split.Positionen(1)
                        .Lagerplaetze = splitData.Lagerplaetze
                        ' A single place with Menge 0 takes the split position's Menge.
                        If .Lagerplaetze.Count = 1 AndAlso .Lagerplaetze(0).Menge = 0 Then
                            .Lagerplaetze(0).Menge = splitData.Menge
                        End If
                    Catch ex As Exception
                        .Lagerplaetze = New LagerPositionCollection()
                    End Try
                    If .Lagerplaetze.Count > 0 Then
                        .LagerplatzHandle = .Lagerplaetze(0).PlatzHandle
                    End If
                End If
                .RueckmeldungTyp = RueckmeldungTypEnum.Fertigmeldung
                .BelegHandle = sammelrueckmeldungPosition.BelegHandleFA
                .DatumZeitStart = DatumZeitStartStueckzeit
                ' The end is set to the same instant as the start, so this booking carries no
                ' duration.
                .DatumZeitEnde = rueckmeldung.DatumZeitStart
                ' Whether the FA is ended follows the position's FABeenden flag.
                .IstEnde = sammelrueckmeldungPosition.FABeenden
                .Menge = sammelrueckmeldungPosition.Menge
                .MengeGut = sammelrueckmeldungPosition.Gutmenge
                .Mitarbeiternummer = _mitarbeiternummer
                .RueckmeldungsHandleVerursacher = 0
                .Artikelnummer = sammelrueckmeldungPosition.ArtikelnummerFA
                .AuspraegungsHandle = sammelrueckmeldungPosition.AuspraegungsHandleFA
                .MandantenJahr = Me.MandantenJahr
                .CreateRueckmeldungenSubAuto = False
                .Referenz = My.Resources.MessageSammelrueckmeldung
            End With

            ' The Using block releases the semaphore on every path out, including the Return
            ' below.
            Using lock As Semaphore = _mandant.MultiUserServiceMain.AquireSemaphore("Fertigungsauftrag", rueckmeldung.BelegHandle, SemaphoreLockMode.Exclusive)
                If Not lock.Failed Then
                    ' When a save fails, its own errors are copied first and then 5040 is
                    ' appended. When a save succeeds but reports errors, the position is only
                    ' marked not OK, and True is returned.
                    If Not rueckmeldung.Save(True, True, False) Then
                        If rueckmeldung.Errors.Count > 0 Then
                            _errors.Add(rueckmeldung.Errors)
                        End If

                        Errors.AppendError(5040, My.Resources.ErrorFertigmeldungCreate)
                    Else
                        If rueckmeldung.Errors.Count > 0 Then
                            sammelrueckmeldungPosition.RueckmeldungOK = False
                        End If
                        Return True
                    End If
                Else
                    ' When the lock fails, error 1017 with the lock's description is added to the
                    ' booking, the booking is saved through SaveBatch, and its errors are copied.
                    rueckmeldung.Errors.AppendError(1017, lock.LockDescription)
                    rueckmeldung.SaveBatch()
                    Errors.Add(rueckmeldung.Errors)
                End If
            End Using

            ' Reached after a failed save or a failed lock. The method then returns False.
            sammelrueckmeldungPosition.RueckmeldungOK = False
        End If
        Return ret

    End Function

    ''' <summary>
    ''' Saves up to two bookings per position: a Ruesten booking when its window is non-empty, then
    ''' always a Stueck booking. One semaphore covers both bookings and is disposed in Finally. The
    ''' method returns True only when the Stueck save succeeds.
    ''' </summary>
    Private Function RueckmeldungCreateArbeitsplatz(ByVal sammelrueckmeldungPosition As SammelRueckmeldungFa) As Boolean
        Dim ret As Boolean
        Dim rueckmeldung As Rueckmeldung
        Dim time As Double
        Dim hours As Decimal
        ' The Verrechnungssatz of the Mitarbeiter defaults to 0 when no record matches.
        Dim lohnKostenIst As Decimal = _mandant.MainDevice.Lookup.GetDecimal("Verrechnungssatz", "ELBELORMitarbeiter", "Mandant = " + _mandant.Id.ToString() + " AND Nummer = " + Global.Renlarex.Core.Tools.SqlStrings.ToSqlString(Mitarbeiternummer), CDec(0))	 ' Aus Stammdaten MA
        ' Acquired before the Try block. The Finally disposes it whether or not the lock
        ' succeeded.
        Dim fertigungsAuftragSemaphore As Renlarex.Core.MultiUser.Semaphore = _mandant.MultiUserServiceMain.AquireSemaphore("Fertigungsauftrag", sammelrueckmeldungPosition.BelegHandleFA, SemaphoreLockMode.Exclusive)
        Try
            lohnKostenIst = lohnKostenIst * 60 ' Pro Stunde ist im Lookup !
            ' Equal Ruesten start and end skip the whole Ruesten booking, including the default
            ' case where neither was set.
            If DatumZeitStartRuesten <> DatumZeitEndeRuesten Then
                rueckmeldung = New Rueckmeldung
                rueckmeldung.Init(_mandant)
                rueckmeldung.RueckmeldungTyp = RueckmeldungTypEnum.ArbeitsplatzRuesten
                rueckmeldung.MandantenJahr = MandantenJahr
                rueckmeldung.BelegHandle = sammelrueckmeldungPosition.BelegHandleFA
                rueckmeldung.BelegPositionsHandle = sammelrueckmeldungPosition.BelegPositionsHandleFA
                rueckmeldung.Arbeitsplatznummer = Arbeitsplatznummer
                rueckmeldung.DatumZeitStart = DatumZeitStartRuesten

                time = 0
                ' Bei Überleitung E-Zeiten auf andere Positionen verteilen
                If FAPositionen.Count > 1 And _sollzeitRuesten > 0 Then
                    time = _zeitRuesten / _sollzeitRuesten * sammelrueckmeldungPosition.SollRuestzeit
                    ' Bei D-Mitnahme Sollwert auf Anzahl positionen verteilen
                ElseIf FAPositionen.Count > 1 And _sollzeitRuesten = 0 Then
                    time = _zeitRuesten / FAPositionen.Count
                ElseIf FAPositionen.Count > 1 Then
                    time = _zeitRuesten
                End If
                ' A time of 0 keeps the entered Ruesten end instead of computing one.
                If time = 0 Then
                    rueckmeldung.DatumZeitEnde = DatumZeitEndeRuesten
                Else
                    If time < 0 Then
                        hours = 0
                    Else
                        ' Minutes are turned into days for AddDays and rounded to 4 places. For
                        ' example, 10 minutes become 10 / 1440 ≈ 0.0069 days, which is about 9.94
                        ' minutes. A negative time gives an end equal to the start.
                        hours = Mathematic.Round(CDec(time) / 24 / 60, 4)
                    End If
                    rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart.AddDays(Convert.ToDouble(hours))
                End If

                rueckmeldung.IstRuesten = True
                rueckmeldung.IstEnde = True
                rueckmeldung.Menge = 0
                rueckmeldung.MengeGut = 0
                rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
                rueckmeldung.LohnKostenRuestenIst = lohnKostenIst

                ' The actual minutes already had pauses subtracted in Execute, and the booking is
                ' marked not to deduct pauses.
                rueckmeldung.MitPausenabzug = False
                rueckmeldung.Referenz = My.Resources.MessageSammelrueckmeldung
                ' Semaphore verriegeln

                If Not fertigungsAuftragSemaphore.Failed Then
                    ' A failed save copies its errors and adds 5041, and the position is marked
                    ' not OK only if the booking reported errors. In every case the method
                    ' continues to the Stueck booking.
                    If Not rueckmeldung.Save(True, True, False) Then
                        If rueckmeldung.Errors.Count > 0 Then
                            _errors.Add(rueckmeldung.Errors)
                        End If

                        Errors.AppendError(5041, My.Resources.ErrorRueckmeldungArbeitsplatzRuesten)
                        If rueckmeldung.Errors.Count > 0 Then
                            sammelrueckmeldungPosition.RueckmeldungOK = False
                        End If
                    End If
                Else
                    ' On a lock failure, the Ruesten booking is saved through SaveBatch with error
                    ' 1017, and the position is marked not OK.
                    rueckmeldung.Errors.AppendError(1017, fertigungsAuftragSemaphore.LockDescription)
                    rueckmeldung.SaveBatch()
                    Errors.Add(rueckmeldung.Errors)
                    sammelrueckmeldungPosition.RueckmeldungOK = False
                End If
            End If

            ' The Stueck booking is always built, even when the Ruesten part was skipped.
            rueckmeldung = New Rueckmeldung()
            rueckmeldung.Init(_mandant)
            rueckmeldung.RueckmeldungTyp = RueckmeldungTypEnum.ArbeitsplatzStueck
            rueckmeldung.MandantenJahr = MandantenJahr
            rueckmeldung.BelegHandle = sammelrueckmeldungPosition.BelegHandleFA
            rueckmeldung.BelegPositionsHandle = sammelrueckmeldungPosition.BelegPositionsHandleFA
            rueckmeldung.Arbeitsplatznummer = Arbeitsplatznummer
            rueckmeldung.IstRuesten = False
            rueckmeldung.IstEnde = sammelrueckmeldungPosition.FABeenden
            rueckmeldung.DatumZeitStart = DatumZeitStartStueckzeit
            rueckmeldung.Menge = sammelrueckmeldungPosition.Menge
            rueckmeldung.MengeGut = sammelrueckmeldungPosition.Gutmenge

            time = 0
            ' Bei Überleitung E-Zeiten auf andere Positionen verteilen
            If FAPositionen.Count > 1 And _sollzeitStueck > 0 Then
                ' The share is this position's Menge-scaled target. With sums of 60 and 40 minutes
                ' and 120 actual minutes, the position whose scaled target is 60 gets 120 / 100 ×
                ' 60 = 72 minutes.
                time = _zeitStueck / _sollzeitStueck * CDec(sammelrueckmeldungPosition.SollStueckzeit / sammelrueckmeldungPosition.Umrechnungsfaktor) * sammelrueckmeldungPosition.Menge
                ' Bei D-Mitnahme Sollwert auf Anzahl positionen verteilen
            ElseIf FAPositionen.Count > 1 And _sollzeitStueck = 0 Then
                ' When no targets exist, the Stueck minutes are split evenly. With a single
                ' position the time stays 0 and the entered Stueck end is used.
                time = _zeitStueck / FAPositionen.Count
            ElseIf FAPositionen.Count > 1 Then
                time = _zeitStueck
            End If
            If time = 0 Then
                rueckmeldung.DatumZeitEnde = DatumZeitEndeStueckzeit
            Else
                If time < 0 Then
                    hours = 0
                Else
                    ' Unlike the Ruesten part, the day fraction here is not rounded.
                    hours = CDec(time) / 24 / 60
                End If
                rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart.AddDays(Convert.ToDouble(hours))
            End If

            rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
            rueckmeldung.LohnKostenBetriebIst = lohnKostenIst

            rueckmeldung.MitPausenabzug = False
            rueckmeldung.CreateRueckmeldungenSubAuto = False
            rueckmeldung.Referenz = My.Resources.MessageSammelrueckmeldung

            ' The Stueck booking reuses the semaphore acquired at the start of the method.
            If Not fertigungsAuftragSemaphore.Failed Then
                If Not rueckmeldung.Save(True, True, False) Then
                    If rueckmeldung.Errors.Count > 0 Then
                        _errors.Add(rueckmeldung.Errors)
                    End If

                    Errors.AppendError(5042, My.Resources.ErrorRueckmeldungArbeitsplatzCreate)
                Else
                    If rueckmeldung.Errors.Count > 0 Then
                        sammelrueckmeldungPosition.RueckmeldungOK = False
                    End If
                    ' The only True result. The Finally block still disposes the semaphore.
                    Return True
                End If
            Else
                rueckmeldung.Errors.AppendError(1017, fertigungsAuftragSemaphore.LockDescription)
                rueckmeldung.SaveBatch()
                Errors.Add(rueckmeldung.Errors)
            End If
        Finally
            If fertigungsAuftragSemaphore IsNot Nothing Then
                fertigungsAuftragSemaphore.Dispose()
            End If
        End Try
        ' Reached after a failed Stueck save or a failed lock, and the method returns False.
        sammelrueckmeldungPosition.RueckmeldungOK = False

        Return ret
    End Function

    ''' <summary>
    ''' Books one material line from the recordset's current row for the given position. When the
    ''' line has no matching entry in MaterialPositionen, it is skipped if the
    ''' PpsMaterialentnahmeBuchen property is 0 and booked at its planned quantity otherwise.
    ''' </summary>
    Private Function RueckmeldungCreateMaterial(ByVal recordsetPositionen As IGenericRecordset, ByVal sammelrueckmeldungPosition As SammelRueckmeldungFa) As Boolean
        Dim ret As Boolean
        Dim rueckmeldung As Rueckmeldung
        Dim material As SammelRueckmeldungMaterial = Nothing

        Dim rueckmeldungsMengeSoll As Decimal
        Dim chargenpflicht As Boolean
        Dim charge As String
        Dim lagerort As Integer
        Dim lagerplatzHandle As Integer

        Dim rueckmeldungMengeFaktor As Decimal
        Dim faktorVerteilteMenge As Decimal

        Dim lagerpostChargen As ChargenEintrag
        Dim lagerpos As LagerPosition

        Dim dezimalstellen As Short
        Dim umrechnungsfaktor As Decimal

        charge = String.Empty
        ' The match uses the row's RessourceNummer and AuspraegungId.
        material = MaterialPositionen.Find(recordsetPositionen.GetString("RessourceNummer"), recordsetPositionen.GetInt32("AuspraegungId"))

        If material Is Nothing Then
            If _mandant.PropertyManager.PropertiesAllUsers.PpsMaterialentnahmeBuchen = 0 Then
                Return True
            End If
        End If

        umrechnungsfaktor = recordsetPositionen.GetNullableDecimal("Umrechnungsfaktor").GetValueOrDefault(1)
        ' Per-unit quantities are divided by Umrechnungsfaktor. Lines with IstEinmalmenge keep
        ' their Menge undivided, but both kinds are multiplied by the position's Menge further
        ' down.
        If Not recordsetPositionen.GetDBBoolean("IstEinmalmenge") Then
            rueckmeldungsMengeSoll = recordsetPositionen.GetDecimal("Menge") / umrechnungsfaktor
        Else
            rueckmeldungsMengeSoll = recordsetPositionen.GetDecimal("Menge")
        End If

        ' Menge Basiseinheit
        If material IsNot Nothing Then
            ' Scales the planned quantity by how much was actually taken. For example, an
            ' EntnahmeMenge of 12 against a VerteilteMenge of 10 gives 1.2.
            faktorVerteilteMenge = Mathematic.Round(material.EntnahmeMenge / material.VerteilteMenge, 4)
            rueckmeldungsMengeSoll = rueckmeldungsMengeSoll * faktorVerteilteMenge
            rueckmeldungsMengeSoll = Mathematic.Round(rueckmeldungsMengeSoll, 4)
            charge = material.Charge
            chargenpflicht = material.Chargenpflicht
            lagerplatzHandle = material.LagerplatzHandle

            ' RestMenge is initialised from EntnahmeMenge only on the first booking of this
            ' material. Later positions that use the same material draw from the same remainder.
            If Not material.RestmengeInit Then
                material.RestMenge = material.EntnahmeMenge
            End If
            material.RestmengeInit = True

            ' Example: a row Menge of 2 with factor 1.2 gives 2.4 per unit. A position Menge of 5
            ' then gives 12, rounded to the material's MengeNks places.
            rueckmeldungsMengeSoll = Mathematic.Round(rueckmeldungsMengeSoll * sammelrueckmeldungPosition.Menge, material.MengeNks)
            material.RestMenge -= rueckmeldungsMengeSoll

            ' If this booking overshoots the remainder, it is cut back to what was left. For
            ' example, a remainder of 5 and a booking of 8 book 5 and leave the remainder at
            ' 0.
            If material.RestMenge < 0 Then
                rueckmeldungsMengeSoll += material.RestMenge
                material.RestMenge = 0
            End If
        Else
            ' In Lagereinheit umrechnen mit Artikelnummer aus Positionstabelle
            dezimalstellen = _mandant.MainDevice.Lookup.GetInt16("DezimalstellenLager", "ELBELORArtikel", "Mandant = " + _mandant.Id.ToString() + " AND Artikelnummer = " + Global.Renlarex.Core.Tools.SqlStrings.ToSqlString(recordsetPositionen("RessourceNummer")), 0)	 ' Aus Stammdaten Artikel )
            rueckmeldungsMengeSoll = Mathematic.Round(rueckmeldungsMengeSoll * sammelrueckmeldungPosition.Menge, dezimalstellen)
        End If
        rueckmeldung = New Rueckmeldung()
        rueckmeldung.Init(_mandant)
        rueckmeldung.RueckmeldungTyp = RueckmeldungTypEnum.Materialrueckmeldung
        rueckmeldung.BelegHandle = sammelrueckmeldungPosition.BelegHandleFA
        rueckmeldung.BelegPositionsHandle = recordsetPositionen.GetInt32("BelPosId")
        rueckmeldung.Artikelnummer = recordsetPositionen.GetString("RessourceNummer")

        ' The material entry's storage place is used when it has one. Otherwise the PlatzID stored
        ' on the position row is used.
        If lagerplatzHandle <> 0 Then
            rueckmeldung.LagerplatzHandle = lagerplatzHandle
        Else
            rueckmeldung.LagerplatzHandle = recordsetPositionen.GetInt32("PlatzID") ' Steht in der Positionstabelle
        End If
        rueckmeldung.AuspraegungsHandle = recordsetPositionen.GetInt32("AuspraegungId")
        ' Material bookings use only the date of the Stueck start, with the end equal to the
        ' start.
        rueckmeldung.DatumZeitStart = _datumZeitStartStueckzeit.Date
        rueckmeldung.DatumZeitEnde = rueckmeldung.DatumZeitStart
        rueckmeldung.Menge = rueckmeldungsMengeSoll
        rueckmeldung.Mitarbeiternummer = Mitarbeiternummer
        rueckmeldung.RueckmeldungsHandleVerursacher = 0

        'Lagerpositionen setzen
        rueckmeldung.Lagerplaetze = New LagerPositionCollection()
        ' One storage position carries the full quantity as both Menge and MengeBasis.
        lagerpos = New LagerPosition()
        lagerpos.Menge = rueckmeldungsMengeSoll
        lagerpos.MengeBasis = rueckmeldungsMengeSoll
        lagerpos.PlatzHandle = rueckmeldung.LagerplatzHandle
        ' A charge entry is added only when the material entry supplied a non-empty charge and
        ' requires one. Without a matching entry the charge stays empty.
        If charge <> String.Empty And chargenpflicht Then
            lagerpos.ChargenCollection = New ChargenEintragCollection()
            lagerpostChargen = New ChargenEintrag()
            lagerpostChargen.Charge = charge
            lagerpostChargen.Menge = rueckmeldungsMengeSoll
            CType(lagerpos.ChargenCollection, List(Of ChargenEintrag)).Add(lagerpostChargen)
        End If
        rueckmeldung.Lagerplaetze.Add(lagerpos, lagerpos.Kurzbezeichnung)

        rueckmeldung.CreateRueckmeldungenSubAuto = False
        rueckmeldung.Referenz = My.Resources.MessageSammelrueckmeldung

        ' Each material booking takes its own exclusive semaphore on the FA document, which the
        ' Using block releases.
        Using lock As Semaphore = _mandant.MultiUserServiceMain.AquireSemaphore("Fertigungsauftrag", rueckmeldung.BelegHandle, SemaphoreLockMode.Exclusive)
            If Not lock.Failed Then
                ' A failed save copies its errors and appends 5043. A successful save that reports
                ' errors only clears RueckmeldungOK and returns True.
                If Not rueckmeldung.Save(True, True, False) Then
                    If rueckmeldung.Errors.Count > 0 Then
                        _errors.Add(rueckmeldung.Errors)
                    End If

                    Errors.AppendError(5043, My.Resources.ErrorRueckmeldungMaterialCreate)
                Else
                    If rueckmeldung.Errors.Count > 0 Then
                        sammelrueckmeldungPosition.RueckmeldungOK = False
                    End If
                    Return True
                End If
            Else
                rueckmeldung.Errors.AppendError(1017, lock.LockDescription)
                rueckmeldung.SaveBatch()
                Errors.Add(rueckmeldung.Errors)
            End If
        End Using

        ' Reached after a failed save or a failed lock, and the method returns False.
        sammelrueckmeldungPosition.RueckmeldungOK = False
        Return ret
    End Function

    ''' <summary>
    ''' Inactive entries are removed first, so Read runs only on active ones.
    ''' </summary>
    Private Sub ArbeitsplatzPositionenRead()
        Dim posArp As SammelrueckmeldungArbeitsplatz

        'Inaktive Arbeitsplatzpositionen löschen
        DeleteInactivePositions()
        For Each posArp In ArbeitsplatzPositionen
            posArp.Read()
        Next
    End Sub

    ''' <summary>
    ''' Restarts the index scan after each removal, because removing while the For loop continues
    ''' would shift the later indexes. For example, [active, inactive, inactive] needs three passes:
    ''' two that each remove one entry and a final one that finds nothing.
    ''' </summary>
    Private Sub DeleteInactivePositions()
        Dim delOK As Boolean
        Dim posAP As SammelrueckmeldungArbeitsplatz

        'Inaktive Arbeitsplatzpositionen löschen
        delOK = False
        While Not delOK
            delOK = True
            For i = 0 To ArbeitsplatzPositionen.Count - 1
                posAP = ArbeitsplatzPositionen.Item(i)
                If Not posAP.IstAktiv Then
                    ArbeitsplatzPositionen.Remove(posAP)
                    delOK = False
                    Exit For
                End If
            Next
        End While
    End Sub

End Class
