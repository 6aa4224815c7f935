' Holds the settings and run state for filling a picking target area (Standort, Kommissionierzone,
' Lager or Lagerplatz) with MDE Soll-Belege, and drives a run through Initialize, Validate,
' Prepare and Execute in that order. Initialize must come first, because the lazy MdeProtokoll,
' the target-slot lookups and the status counts all read the Mandant it stores. Validate collects
' every configuration problem into Errors instead of stopping at the first one. Prepare either
' clears or reloads the working tables and may delete earlier Soll-Belege. Execute calls
' ExecuteByBedarf in demand mode and ExecuteByBestand for any other mode, and GetStatusText makes
' the same split, counting Soll-Belege or active Lagerbestandsgrenzen; Initialize, Validate and
' Prepare log failures instead of throwing, while GetStatusText rethrows.
Imports System.Collections.Generic
Imports System.Data
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.abaTools
Imports belnetor.OfficeLine.Wawi.Extension

''' <summary>
''' Soll-Bestellungen aus stehenden Kommissionierungsaufträgen anhand von Lagerbestandsgrenzen (Min/Max Bestand) erstellen.
''' </summary>
Partial Public Class MdeKommLagerFuellen
    Implements IDisposable
    ''' <summary>
    ''' Set only by Initialize and read by MdeProtokoll, GetZielLagerMode, GetZiellagerplatzId and
    ''' the counts, so none of those may be used before Initialize has run.
    ''' </summary>
    Private _mandant As Mandant
    Friend WithEvents _message As Message
    Private _mdeProtokoll As MdeProtokoll
    Private _mdeSollBelege As MdeBelege
    Private _errors As ApplicationStateInfo
    Private _mrsArtikelLagerMengen As IGenericRecordset
    Private _mdePositionen As Dictionary(Of String, MdeBelegPosition)
    ''' <summary>
    ''' SQL ORDER BY fragment that stays Nothing unless Initialize finds the marker text in Mandant
    ''' property 1.
    ''' </summary>
    Private _userDefinedSortOrder As String
    Private _artikelHelperOlList As Dictionary(Of String, ArtikelHelperOL)
    Private _sollChargen As IDictionary(Of String, ChargenBestandsItem)
    Private _chargenBestand As IDictionary(Of String, ChargenBestandsItem)
    Private _chargeMitArtikelvarianten As Boolean
    Private _filterMdePos As New List(Of String)
    ''' <summary>
    ''' Initialize sets both to True; Prepare reads PrepareData to decide between clearing the
    ''' working tables (True) and calling Load (False).
    ''' </summary>
    Private _prepareData, _executeData As Boolean
    Private _connId As Integer
    Private _mdeKommLagerPropertyId As Integer
    Private _modeMengenBerechnung As MdeKommLagerCalcMode
    Private _lagerplatzzuordnungsArt As MdeKommLagerplatzZuordnungsart
    ''' <summary>
    ''' Until a caller assigns MdeSollbelegLagerposMode or ChargenMode, the cumulative Lagerplatz
    ''' position mode and the None Chargen mode apply.
    ''' </summary>
    Private _mdeSollbelegLagerposMode As MdeKommLagerSollbelegLagerposMode = MdeKommLagerSollbelegLagerposMode.LagerposModeKumuliert
    Private _chargenMode As MdeKommissionierlagerChargenMode = MdeKommissionierlagerChargenMode.None

    Private Const SollbelegPosMitFarbe As Boolean = True
    Private _zielStandort, _zielKommissionierzone, _ziellager As String
    Private _zielLagerplatzId As Integer
    Private _ziellagerplatz As String
    Private _mdeBelegart, _mdeBelegartBez As String
    Private _lagerbewegungsart, _lagerbewegungsartBez As String
    Private _anzahlGeraete As Short
    Private _mdeQuellbelegartenLieferterminZeitraumTage As Short
    Private _sollbelegeLoeschen As Boolean
    Private _stuecklistenAufloesen As Boolean
    Private _artikelMitPickplatz As Boolean
    Private _lagerbestandQuellagerPruefen As Boolean

    Private _verkaufSollbelege As Boolean
    Private _ppsSollbelege As Boolean
    Private _komSollbelege As Boolean

    Private _mdeQuellbelegarten As String
    Private _mdeQuellbelegeFilternZiellager As Boolean

    Public Event MessageBox As EventHandler(Of belnetor.OfficeLine.Integration.MessageBoxEventArgs)
    Public Event MeterInit As MeterInitEventHandler
    Public Event MeterRemove As MeterRemoveEventHandler
    Public Event MeterUpdate As MeterUpdateEventHandler
    Public Event StatusReset As StatusResetEventHandler
    Public Event StatusSet As StatusSetEventHandler

    Public Sub New()
        InitializeObjects()
    End Sub

    Friend ReadOnly Property ArtikelTestAktiv() As Boolean
        Get
            Return False
        End Get
    End Property

    Friend ReadOnly Property ArtikelnummerTest() As String
        Get
            Return "12300000"
        End Get
    End Property

    Public ReadOnly Property Mandant() As Mandant
        Get
            Return _mandant
        End Get
    End Property

    Public Property Message() As Message
        Get
            Return _message
        End Get
        Set(ByVal value As Message)
            _message = value
        End Set
    End Property

    Public Property Errors() As ApplicationStateInfo
        Get
            ' Lazy creation means Errors is never Nothing when read, even if Initialize received
            ' Nothing for err, so Validate, Prepare and Execute can clear it and append to it
            ' without a check.
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
        Set(ByVal value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property

    Public ReadOnly Property MdeSollBelege() As MdeBelege
        Get
            If _mdeSollBelege Is Nothing Then _mdeSollBelege = New MdeBelege
            Return _mdeSollBelege
        End Get
    End Property

    Public ReadOnly Property MdeProtokoll() As MdeProtokoll
        Get
            ' Created on first access rather than in Initialize, and it passes _mandant, so the
            ' first access must come after Initialize; later accesses reuse the same protocol and
            ' the JobID drawn once from GetBelnetorTan.
            If _mdeProtokoll Is Nothing Then
                _mdeProtokoll = New MdeProtokoll
                _mdeProtokoll.Initialize(_mandant)
                _mdeProtokoll.JobID = Integration.BasicFunctions.GetBelnetorTan(_mandant, "abaMdeProtokoll", 1)
                _mdeProtokoll.lProtokollTyp = MdeEnum.MDE_PROTOKOLL_TYPEN.MDE_PROTOKOLL_TYP_MDE_BELEG
            End If
            Return _mdeProtokoll
        End Get
    End Property

    Public ReadOnly Property ChargeMitArtikelvarianten() As Boolean
        Get
            Return _chargeMitArtikelvarianten
        End Get
    End Property

    Public Property PrepareData() As Boolean
        Get
            Return _prepareData
        End Get
        Set(ByVal value As Boolean)
            _prepareData = value
        End Set
    End Property

    Public Property ExecuteData() As Boolean
        Get
            Return _executeData
        End Get
        Set(ByVal value As Boolean)
            _executeData = value
        End Set
    End Property

    Public ReadOnly Property ConnID() As Integer
        Get
            Return _connId
        End Get
    End Property

    Public ReadOnly Property MdeKommLagerPropertyID() As Integer
        Get
            Return _mdeKommLagerPropertyId
        End Get
    End Property

    Public Property ModeMengenBerechnung() As MdeKommLagerCalcMode
        Get
            Return _modeMengenBerechnung
        End Get
        Set(value As MdeKommLagerCalcMode)
            _modeMengenBerechnung = value
        End Set
    End Property

    Public Property LagerplatzzuordnungArt() As MdeKommLagerplatzZuordnungsart
        Get
            Return _lagerplatzzuordnungsArt
        End Get
        Set(value As MdeKommLagerplatzZuordnungsart)
            _lagerplatzzuordnungsArt = value
        End Set
    End Property

    Public Property MdeSollbelegLagerposMode() As MdeKommLagerSollbelegLagerposMode
        Get
            Return _mdeSollbelegLagerposMode
        End Get
        Set(value As MdeKommLagerSollbelegLagerposMode)
            _mdeSollbelegLagerposMode = value
        End Set
    End Property

    Public Property ChargenMode() As MdeKommissionierlagerChargenMode
        Get
            Return _chargenMode
        End Get
        Set(value As MdeKommissionierlagerChargenMode)
            _chargenMode = value
        End Set
    End Property

    Public Property ZielStandort() As String
        Get
            Return _zielStandort
        End Get
        Set(ByVal value As String)
            ' The shared String.Equals compares ordinally and case-sensitively and treats Nothing
            ' as equal only to Nothing, so the setter runs only on a real change: repeating "Nord"
            ' does nothing, while "Nord" to "nord" or Nothing to "" still calls SetZielStandort;
            ' the other string setters below use the same check.
            If String.Equals(value, _zielStandort) Then Exit Property
            SetZielStandort(value)
        End Set
    End Property

    Public Property ZielKommissionierzone() As String
        Get
            Return _zielKommissionierzone
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _zielKommissionierzone) Then Exit Property
            SetZielKommissionierzone(value)
        End Set
    End Property

    Public Property Ziellager() As String
        Get
            Return _ziellager
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _ziellager) Then Exit Property
            SetZiellager(value)
        End Set
    End Property

    Public Property ZielLagerplatzId() As Integer
        Get
            Return _zielLagerplatzId
        End Get
        Set(ByVal value As Integer)
            ' Object.Equals compares the boxed integers by value, so assigning the current ID
            ' skips SetZiellagerplatzId.
            If Object.Equals(value, _zielLagerplatzId) Then Exit Property
            SetZiellagerplatzId(value)
        End Set
    End Property

    Public Property Ziellagerplatz() As String
        Get
            Return _ziellagerplatz
        End Get
        Set(ByVal value As String)
            Throw New NotImplementedException("Ziellagerplatz")
        End Set
    End Property

    Public Property MdeBelegart() As String
        Get
            Return _mdeBelegart
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _mdeBelegart) Then Exit Property
            SetMdeBelegart(value)
        End Set
    End Property

    Public ReadOnly Property MdeBelegartBez() As String
        Get
            Return _mdeBelegartBez
        End Get
    End Property

    Public Property Lagerbewegungsart() As String
        Get
            Return _lagerbewegungsart
        End Get
        Set(ByVal value As String)
            If String.Equals(value, _lagerbewegungsart) Then Exit Property
            SetLagerbewegungsart(value)
        End Set
    End Property

    Public ReadOnly Property LagerbewegungsartBez() As String
        Get
            Return _lagerbewegungsartBez
        End Get
    End Property

    Public Property AnzahlGeraete() As Short
        Get
            Return _anzahlGeraete
        End Get
        Set(ByVal value As Short)
            _anzahlGeraete = value
        End Set
    End Property

    Public Property MdeQuellbelegartenLieferterminZeitraumTage() As Short
        Get
            Return _mdeQuellbelegartenLieferterminZeitraumTage
        End Get
        Set(ByVal value As Short)
            _mdeQuellbelegartenLieferterminZeitraumTage = value
        End Set
    End Property

    Public Property SollbelegeLoeschen() As Boolean
        Get
            Return _sollbelegeLoeschen
        End Get
        Set(value As Boolean)
            _sollbelegeLoeschen = value
        End Set
    End Property

    Public Property StuecklistenAufloesen() As Boolean
        Get
            Return _stuecklistenAufloesen
        End Get
        Set(value As Boolean)
            _stuecklistenAufloesen = value
        End Set
    End Property

    Public Property ArtikelMitPickplatz() As Boolean
        Get
            Return _artikelMitPickplatz
        End Get
        Set(ByVal value As Boolean)
            _artikelMitPickplatz = value
        End Set
    End Property

    Public Property LagerbestandQuellagerPruefen() As Boolean
        Get
            Return _lagerbestandQuellagerPruefen
        End Get
        Set(value As Boolean)
            _lagerbestandQuellagerPruefen = value
        End Set
    End Property

    Public Property VerkaufSollbelege() As Boolean
        Get
            Return _verkaufSollbelege
        End Get
        Set(value As Boolean)
            _verkaufSollbelege = value
        End Set
    End Property

    Public Property PpsSollbelege() As Boolean
        Get
            Return _ppsSollbelege
        End Get
        Set(value As Boolean)
            _ppsSollbelege = value
        End Set
    End Property

    Public Property KomSollbelege() As Boolean
        Get
            Return _komSollbelege
        End Get
        Set(value As Boolean)
            _komSollbelege = value
        End Set
    End Property

    Public Property MdeQuellbelegarten() As String
        Get
            Return _mdeQuellbelegarten
        End Get
        Set(ByVal value As String)
            _mdeQuellbelegarten = value
        End Set
    End Property

    Public Property MdeQuellbelegeFilternZiellager() As Boolean
        Get
            Return _mdeQuellbelegeFilternZiellager
        End Get
        Set(ByVal value As Boolean)
            _mdeQuellbelegeFilternZiellager = value
        End Set
    End Property

    Private _auffuellenAufLagerbestandsgrenzeMaximum As Boolean
    ''' <summary>
    ''' Gibt bei Mengenberechnung per Bedarf an, ob der Ziellagerplatz bis zum Lagerbestandsgrenze Maximum aufgefüllt werden soll.
    ''' </summary>
    ''' <value>True, bis zum Lagerbestandsgrenze Maximum, False nur bis zum Lagerbestandsgrenze Minimum.</value>
    ''' <returns>True, bis zum Lagerbestandsgrenze Maximum, False nur bis zum Lagerbestandsgrenze Minimum.</returns>
    Public Property AuffuellenAufLagerbestandsgrenzeMaximum() As Boolean
        Get
            Return _auffuellenAufLagerbestandsgrenzeMaximum
        End Get
        Set(ByVal value As Boolean)
            _auffuellenAufLagerbestandsgrenzeMaximum = value
        End Set
    End Property

    Private _freigabeStatusZulaessigModusZiellager As Integer
    ''' <summary>
    ''' Gibt an welcher Freigabestatus bzw. welche Freigabestatii bei der Ermittlung der Soll-Menge für das Zielgebiet zulässig sind.
    ''' </summary>
    ''' <value>
    ''' 0: keine Prüfung auf Freigabestatus. 
    ''' 1: nur Artikel mit Status "gesperrt" werden akzeptiert.
    ''' 2: nur Artikel mit Status "bestellt" werden akzeptiert.
    ''' 3: nur Artikel mit Status "gesperrt" und "bestellt" werden akzeptiert.
    ''' 4: nur Artikel mit Status "freigegeben" die im Freigabecode als "Als Bestand zählen" hinterlegt sind werden akzeptiert.
    ''' </value>
    ''' <returns>
    ''' 0: keine Prüfung auf Freigabestatus. 
    ''' 1: nur Artikel mit Status "gesperrt" werden akzeptiert.
    ''' 2: nur Artikel mit Status "bestellt" werden akzeptiert.
    ''' 3: nur Artikel mit Status "gesperrt" und "bestellt" werden akzeptiert.
    ''' </returns>
    Public Property FreigabeStatusZulaessigModusZiellager() As Integer
        Get
            Return _freigabeStatusZulaessigModusZiellager
        End Get
        Set(ByVal value As Integer)
            _freigabeStatusZulaessigModusZiellager = value
        End Set
    End Property


    Public ReadOnly Property GetZielLagerMode() As MdeLagerMode
        Get
            ' The order of the checks sets precedence: a non-empty ZielStandort wins over zone,
            ' Lager and Lagerplatz, so Standort "" with Kommissionierzone "Z1" and Ziellager "L1"
            ' gives LagerModeKommissionierzone.
            If Not Info.IsNullOrEmpty(ZielStandort) Then Return MdeLagerMode.LagerModeStandort
            If Not Info.IsNullOrEmpty(ZielKommissionierzone) Then Return MdeLagerMode.LagerModeKommissionierzone
            ' Without a Lagerplatz name, or with ID 0, the whole Lager is the target; Or evaluates
            ' both operands before deciding.
            If Info.IsNullOrEmpty(Ziellagerplatz) Or ZielLagerplatzId = 0 Then Return MdeLagerMode.LagerModeLager
            ' A Lagerplatz ID that equals the Ziellager's basis Lagerplatz still counts as
            ' whole-Lager mode, so only a different slot yields LagerModeLagerplatz.
            If ZielLagerplatzId = LagerIntegration.GetBasisLagerplatzID(_mandant, Ziellager) Then Return MdeLagerMode.LagerModeLager
            Return MdeLagerMode.LagerModeLagerplatz
        End Get
    End Property

    ''' <summary>
    ''' Chooses the slot that Soll-Belege target, depending on _lagerplatzzuordnungsArt and, for the
    ''' article-based variant, on the article's Hauptlagerplatz passed in.
    ''' </summary>
    Private ReadOnly Property GetZiellagerplatzId(hauptlagerplatzId As Integer) As Integer
        Get
            ' Stays 0 and is returned as such when the Zuordnungsart is neither Manuell nor
            ' HauptlagerplatzArtikel.
            Dim result As Integer = 0
            If _lagerplatzzuordnungsArt = MdeKommLagerplatzZuordnungsart.MdeKommLagerplatzZuordnungsartManuell Then
                ' Bei Hauptlagerplatz-Zuordnung manuell, Ziellagerplatzes anhand eingestellten Zielgebiets (Standort, Kommissionierzone, Lager) ermitteln.
                Select Case GetZielLagerMode
                    Case MdeLagerMode.LagerModeStandort

                        Dim lagerkennungen As String = LagerIntegration.Lagerstandort2LagerkennungenList(_mandant, ZielStandort, ";")
                        Dim lagerkennung As String
                        ' Only the entry at index 1 of the Standort's Lagerkennungen is used,
                        ' because the loop exits after its first pass; if Count yields less than
                        ' 1, the body never runs and the result stays 0.
                        For idx As Integer = 1 To Expression.Count(lagerkennungen, ";")
                            lagerkennung = Expression.Parse(lagerkennungen, CShort(idx), ";")
                            result = LagerIntegration.GetBasisLagerplatzID(_mandant, lagerkennung)
                            Exit For
                        Next

                    Case MdeLagerMode.LagerModeKommissionierzone

                        ' FirstOrDefault takes the first Lagerplatz returned for the zone; a zone
                        ' without Lagerplätze yields the element type's default value.
                        result = Sage100.Integration.Lager.LagerData.GetLagerplaetzeByKommissionierzone(_mandant, ZielKommissionierzone).FirstOrDefault()

                    Case MdeLagerMode.LagerModeLager

                        result = LagerIntegration.GetBasisLagerplatzID(_mandant, Ziellager)

                    Case MdeLagerMode.LagerModeLagerplatz

                        result = ZielLagerplatzId

                End Select

            ElseIf _lagerplatzzuordnungsArt = MdeKommLagerplatzZuordnungsart.MdeKommLagerplatzZuordnungsartHauptlagerplatzArtikel Then
                ' Bei Hauptlagerplatz-Zuordnung aus Artikelstamm, Ziellagerplatzes nur ermitteln, wenn Hauptlagerplatz vorhanden ist, und Ziellager übereinstimmt.
                If hauptlagerplatzId > 0 Then
                    ' The Hauptlagerplatz is used only when it lies in the Ziellager:
                    ' Hauptlagerplatz 17 in Lager "L2" with Ziellager "L1" gives the basis
                    ' Lagerplatz of "L1", and so does a hauptlagerplatzId of 0.
                    If LagerIntegration.Lagerplatz2Lagerkennung(_mandant, hauptlagerplatzId) = Ziellager Then
                        ' Zielagerplatz ist Hauptlagerplatz
                        result = hauptlagerplatzId

                    Else
                        ' Basislagerplatz
                        result = LagerIntegration.GetBasisLagerplatzID(_mandant, Ziellager)
                    End If
                Else
                    ' Basislagerplatz
                    result = LagerIntegration.GetBasisLagerplatzID(_mandant, Ziellager)

                End If
            End If
            Return result
        End Get
    End Property

    ''' <summary>
    ''' The null checks sit before the Try, so their ArgumentNullException reaches the caller; any
    ''' later failure is logged into err and reported as False.
    ''' </summary>
    Public Function Initialize(ByVal man As Mandant, ByVal connectionId As Integer, ByVal mdeKommLagerPropertyId As Integer, ByVal msg As Message, ByVal err As ApplicationStateInfo) As Boolean
        If man Is Nothing Then Throw New ArgumentNullException("man")
        If msg Is Nothing Then Throw New ArgumentNullException("msg")

        Try
            _mandant = man
            _connId = connectionId
            ' A connectionId of 0 falls back to the Mandant's main multi-user connection ID.
            If _connId = 0 Then _connId = man.MultiUserServiceMain.ConnectionId
            _mdeKommLagerPropertyId = mdeKommLagerPropertyId
            ' Each Initialize resets both flags to True, so Prepare clears the working tables
            ' unless the caller sets PrepareData to False afterwards.
            _prepareData = True
            _executeData = True
            _message = msg
            ' err may be Nothing here; the Errors getter then creates a fresh instance on first
            ' use.
            _errors = err

            ' InStr returns 0 when the text is absent, so the empty Then branch handles "no match"
            ' and the custom sort order is set only when the string value of property 1 contains
            ' the marker text, compared case-insensitively.
            If InStr(1, ConversionHelper.ToString(_mandant.PropertyManager.GetValue(1, True)), "Fenbetec", vbTextCompare) < 1 Then
            Else
                ' Correlated subquery that sorts working-table rows by the KommissionierPrio of
                ' the MDE position whose RowGuid equals the row's Guid within the same Mandant,
                ' ascending; ReadUncommitted reads without waiting for locks.
                _userDefinedSortOrder = "(SELECT mbp1.USER_KommissionierPrio FROM abaMdeBelegePositionen mbp1 WITH(ReadUncommitted) WHERE mbp1.Mandant = abaTmpMdeKommissionierlagerFuellen.Mandant AND mbp1.RowGuid = abaTmpMdeKommissionierlagerFuellen.Guid) ASC"
            End If

            _chargeMitArtikelvarianten = MdeChargenFunctions.ChargeMitArtikelVarianten(man)

            Return True
        Catch ex As Exception
            LogError(ex, err)
            Return False
        End Try
    End Function

    Public Function Validate() As Boolean
        Try
            ' Clears earlier messages so the result reflects this call only; every check still
            ' runs, and each failure is appended with code 5405.
            Errors.Clear()
            ' Sind ALLE Zielgebietsinfos leer
            If Info.IsNullOrEmpty(_zielStandort) AndAlso Info.IsNullOrEmpty(_zielKommissionierzone) AndAlso Info.IsNullOrEmpty(_ziellager) AndAlso Info.IsNullOrEmpty(_zielLagerplatzId) Then
                Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Ziel-Standort, Ziel-Komm.-Zone, Ziellager oder Ziellagerplatz"))
            End If

            ' Ist eine MDE-Belegart angegeben?
            If Info.IsNullOrEmpty(_mdeBelegart) Then
                Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "MDE-Belegart"))
            Else
                ' The inner Try swallows lookup failures, so a Belegart that cannot be loaded adds
                ' no error at this step.
                Try
                    ' Ist die angegebene MDE-Belegart auch aktiv (Darf nur bei Neuanlage eines Soll-Belegs oder eines Protokoll-Belegs geprüft werden (s.u.))?
                    If Not MdeBelegarten.MdeBelegArt(_mandant, _mdeBelegart).Aktiv Then
                        Errors.AppendError(5405, $"MDE-Belegart '{_mdeBelegart}' ist nicht aktiv!")
                    End If
                Catch
                End Try
            End If

            ' Bei einer MDE-Belegart mit Lagerbewegung muss eine Lagerbewegungsart angegeben sein
            If Info.IsNullOrEmpty(_lagerbewegungsart) And MdeBelegarten.MdeBelegArt(_mandant, _mdeBelegart).IstLagerbewegung Then
                Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Lagerbewegungsart"))
            End If

            ' Ist eine gültige Anzahl Kommissionier-Geräte angegeben?
            If Info.IsNullOrEmpty(_anzahlGeraete) Then
                Errors.AppendError(5405, String.Format(My.Resources.DerWertInX0IstNichtZulaessig, "Anzahl mobiler Geräte"))
            End If

            Return Errors.NumberOfErrors = 0
        Catch ex As Exception
            LogError(ex, Errors)
            Return False
        End Try
    End Function


    Public Sub Prepare()

        Try

            If PrepareData Then
                ' PrepareData True starts fresh by emptying the working tables for this Mandant
                ' and connection; False skips that and calls Load.
                MdeKommLagerFuellenDataProvider.ClearTables(Mandant, ConnID)
            Else
                Load()
            End If

            ' Runs only after clearing or loading succeeded, because an exception from either
            ' jumps straight to the Catch.
            If _sollbelegeLoeschen Then
                DeleteSollbelege()
            End If

        Catch ex As Exception
            ' The exception is swallowed after logging, so a caller learns of the failure only by
            ' inspecting Errors.
            LogError(ex, Errors)
            Exit Sub
        End Try

    End Sub

    Public Function GetStatusText() As String

        Try
            If ModeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBedarf Then
                ' Bestellmodus: Bedarf
                Dim count As Integer
                ' With MdeQuellbelegeFilternZiellager set, the count receives the target
                ' Lagerplatz ID, Lager, Standort and zone; otherwise 0 and empty strings take
                ' their place.
                If MdeQuellbelegeFilternZiellager Then
                    count = CountSollbelege(False, _verkaufSollbelege, False, _komSollbelege, _ppsSollbelege, GetUserFilterMdeQuellbelegarten(), _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, _zielLagerplatzId, _ziellager, _zielStandort, _zielKommissionierzone)
                Else
                    count = CountSollbelege(False, _verkaufSollbelege, False, _komSollbelege, _ppsSollbelege, GetUserFilterMdeQuellbelegarten(), _mdeKommLagerPropertyId, _mdeQuellbelegartenLieferterminZeitraumTage, 0, "", "", "")
                End If
                Return String.Format(My.Resources.X0FreigegebeneSollbelege, count)

            Else
                ' Bestellmodus: Bestand
                Dim count As Integer = LagerplatzbestandsGrenzenDataProvider.CountLagerplatzbestandsGrenzen(_mandant, _zielStandort, _zielKommissionierzone, _ziellager, _zielLagerplatzId, "", 0, True)
                Return $"{count} Lagerbestandsgrenzen aktiv."

            End If

        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace, so unlike Validate and Prepare,
            ' failures here reach the caller and are not recorded in Errors.
            Throw
        End Try
    End Function

    Public Sub Execute()

        ' Clearing here discards messages left by Validate or Prepare, so those must be checked
        ' before Execute is called.
        Errors.Clear()
        ' Any value other than MdeKommLagerCalcModeBedarf, including an unassigned field, takes
        ' the Bestand path.
        If ModeMengenBerechnung = MdeKommLagerCalcMode.MdeKommLagerCalcModeBedarf Then
            ExecuteByBedarf()
        Else
            ExecuteByBestand()
        End If

    End Sub

End Class
