' Holds the data of one Rueckmeldung: the view's column values, cost and price figures, and
' runtime switches used while it is saved. Init must run first: it clears the object, stores the
' Mandant that lazily created members such as SerienNummerZuordnung capture, may copy the material
' posting modes from the Mandant's all-user properties and starts an empty Verursacher collection.
' Errors and the two Verursacher collections are created on first read, so their getters never
' hand out Nothing. LagerplatzzuordnungAutoCreate then uses RueckmeldungTyp, the quantities and
' Split to either reset storage-location allocations or have LagerplatzzuordnungAutoCreateSub
' build them, for the record itself or per split position.
Imports Renlarex.OfficeLine.Data.Database
Imports Renlarex.OfficeLine.Engine
Imports System.Data.SqlClient
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Pps.SernrZuordnung
Imports Renlarex.OfficeLine.Pps.WawiFct
Imports Renlarex.OfficeLine.Pps.Tool
Imports Renlarex.OfficeLine.Pps.Fertigungsauftrag

Partial Public Class Rueckmeldung

#Region "Properties"
#Region "Nicht DB Properties"

    Friend Property IstDialogErfassung As Boolean
    Friend Property IstExternerAufruf As Boolean
    Friend Property IsInSaveProcess As Boolean
    ''' <summary>
    ''' Public read-only view of the Friend flag IsInSaveProcess, so code outside the assembly can
    ''' test it while only this assembly can set it.
    ''' </summary>
    Public ReadOnly Property IsInSaveProcessExtern As Boolean
        Get
            Return IsInSaveProcess
        End Get
    End Property

    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue and to a Decimal gives 0, so these
    ''' three start at those defaults until set.
    ''' </summary>
    Public Property DatumZeitStart As DateTime = Nothing
    Public Property DatumZeitEnde As DateTime = Nothing
    Public Property Pause As Decimal = Nothing
#End Region

#Region "Spalten Properties des Views"
    Public Property RueckmeldungsHandle As Int32
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property RueckmeldungTyp As Int16
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property BelegHandle As Int32
    Public Property BelegPositionsHandle As Int32
    Public Property Arbeitsplatznummer As String = String.Empty
    Public Property Mitarbeiternummer As String = String.Empty
    Public Property Artikelnummer As String = String.Empty
    Public Property Werkzeugnummer As String = String.Empty
    Public Property IstRuesten As Boolean
    Public Property IstEnde As Boolean
    ''' <summary>
    ''' Die IstMenge brutto
    ''' </summary>
    ''' <value>The menge.</value>
    Public Property Menge As Decimal
    ''' <summary>
    ''' Die IstMengeGut
    ''' </summary>
    ''' <value>The menge.</value>
    Public Property MengeGut As Decimal
    Public Property LagerJobHandle As Int32
    Public Property LagerbuchungsHandle As Int32
    Public Property RueckmeldungsHandleVerursacher As Int32
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property IstNachweisPflichtig As Boolean
    Public Property IstFibuUebergabeDone As Boolean 'Nur für internen Gebrauch
    Public Property IstChargenPflichtig As Boolean
    Public Property Zusatztext As String = String.Empty
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property Status As Integer
    Public Property Meldung As String = String.Empty
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property LieferantKonto As String = String.Empty
    Public Property ArbeitsplatzKostenRuestenIst As Decimal
    Public Property ArbeitsplatzKostenBetriebIst As Decimal
    Public Property LohnKostenRuestenIst As Decimal
    Public Property LohnKostenBetriebIst As Decimal
    'Total
    Public Property ArbeitsplatzKostenRuestenGesamtIst As Decimal
    Public Property ArbeitsplatzKostenBetriebGesamtIst As Decimal
    Public Property LohnKostenRuestenGesamtIst As Decimal
    Public Property LohnKostenBetriebGesamtIst As Decimal

    Public Property EinzelpreisIst As Decimal
    Public Property GesamtpreisIst As Decimal
    Public Property IstEinzelpreisManuell As Boolean
    Public Property Wkz As String = String.Empty
    Public Property Stillstandnummer As String = String.Empty
    Public Property Zusatzkosten As Decimal
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property MitPausenabzug As Boolean
    Public Property MitPausenAbzugArbeitsplatz As Boolean
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Property Split As Split
    Public Property Projektnummer As String = String.Empty

#End Region

#Region "Weitere Properties"
    Private _errors As ApplicationStateInfo
    Private _errorsGesamt As ApplicationStateInfo
    ''' <summary>
    ''' The getter creates an ApplicationStateInfo on first read; setting Nothing only means the
    ''' next read creates a fresh, empty one.
    ''' </summary>
    Public Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
        Set(ByVal value As ApplicationStateInfo)
            _errors = value
        End Set
    End Property


    Public Property MandantenJahr As Int16
    Public Property IstFremdfertigungAuftrag As Boolean
    Public Property LagerplatzHandle As Int32
    Public Property LagerJob As LagerJob
    Public Property AuspraegungsHandle As Integer
    Public Property SchwundMenge As Decimal

    ''' <summary>
    ''' Init checks this after calling Clear(); only when it is False are MaterialEntnahmeArt and
    ''' MaterialZugangArt loaded from the Mandant's settings.
    ''' </summary>
    Public Property GetMandantenPropertiesOnInit As Boolean
    Public Property MaterialEntnahmeArt As MaterialEntnahmeArten
    Public Property MaterialZugangArt As MaterialZugangArten

    Public Property HatLagerplatzzuordnung As Boolean
    Public Property Entnahmeverfahren As String = String.Empty
    Public Property KennzeichenBestandBuchen As Boolean


    Public Property NksBasis As Int16
    Public Property NksLager As Int16
    Public Property UmrechnungsfaktorLme As Decimal
    Public Property MitLagerfuehrung As Boolean
    Public Property SwitchNegativerLagerbestand As Boolean
    Public Property EinstandspreisEinzeln As Decimal
    Public Property MitFAKopfUpdate As Boolean

    Public Property FertigmeldungDoNotEnd As Boolean
    ''' <summary>
    ''' Einzelentnahme über die Fertigungsstückliste, bei der alle Positionen als Einmalpositionen eingegeben wurden; 
    ''' kann über FillEntnahmeArtikeln gefüllt werden
    ''' </summary>
    Public Property IstEinmalpreis As Boolean

    Public Property GarritixProperties As ParameterBag = New ParameterBag

    ''' <summary>
    ''' Provides the Handle of an error in Save Prozess
    ''' </summary>
    Public Property Bag As ParameterBag
    Public Property Lagerplaetze As LagerPositionCollection


    ''' <summary>
    ''' Der Schalter verhindert, wenn er auf False gestellt wird, die Speicherung von evtl. neuen Tools.
    ''' </summary>
    Public Property SaveWerkzeug As Boolean

    Public Property ArbeitsplatzanteilFaktor As Decimal
    Public Property LohnanteilFaktor As Decimal
    Public Property IstManuellGebucht As Boolean
    ''' <summary>
    ''' Verweis auf die ERP-Buchung, in der die Rueckmeldung enthalten war
    ''' </summary>
    Public Property Referenz As String = String.Empty
    Private _serienNummerZuordnung As SernrZuordnungEngine
    ''' <summary>
    ''' Created on first read with whatever _mandant holds at that moment, so reading it before Init
    ''' builds the engine without the Mandant Init would store; once created it is kept until
    ''' replaced through the setter.
    ''' </summary>
    Public Property SerienNummerZuordnung As SernrZuordnungEngine
    Get
        If _serienNummerZuordnung Is Nothing Then _serienNummerZuordnung = New SernrZuordnungEngine(_mandant)
        Return _serienNummerZuordnung
    End Get
    Set(ByVal value As SernrZuordnungEngine)
        _serienNummerZuordnung = value
    End Set
    End Property

    Public Property DatumErstellt As DateTime = DateTime.MinValue
    Public Property DatumGeaendert As DateTime = DateTime.MinValue
    Public Property UserErstellt As String = String.Empty
    Public Property UserGeaendert As String = String.Empty

    Public Property StatusBatch As StatusBatchEnum
    ''' <summary>
    ''' Contains the Batchhandle if Rueckmeldung saved in a Batch process
    ''' </summary>
    Public Property BatchHandle As Integer
    Public Property CreateRueckmeldungenSubAuto As Boolean

    Public Property LohnKostenArbeitsplatzGet As Boolean
    Private _mandant As Mandant

#End Region
#End Region


#Region "Verursacher"
    Private _verursacherCollection As VerursacherCollection
    Public ReadOnly Property VerursacherCollection As VerursacherCollection
    Get
        If _verursacherCollection Is Nothing Then _verursacherCollection = New VerursacherCollection
        Return _verursacherCollection
    End Get
    End Property
    ''' <summary>
    ''' Init replaces VerursacherCollection but does not itself create a new instance of this
    ''' collection.
    ''' </summary>
    Private _verursacherFACollection As VerursacherCollection
    Public ReadOnly Property VerursacherFACollection As VerursacherCollection
    Get
        If _verursacherFACollection Is Nothing Then
            _verursacherFACollection = New VerursacherCollection
        End If

        Return _verursacherFACollection
    End Get
    End Property
    ''' <summary>
    ''' Sums MengeBasis over every Verursacher in VerursacherCollection; an empty collection yields
    ''' 0, and two entries of 3.5 and 1.5 give 5.
    ''' </summary>
    Public ReadOnly Property VerursachermengeBasisZugeordnet As Decimal
        Get
            Dim k As Decimal
            For Each vrs As Verursacher In VerursacherCollection
                k = k + vrs.MengeBasis
            Next
            Return k
        End Get
    End Property

    Public Property IstVerursacherManuell As Boolean
    Public Property ParentRueckmeldung As Rueckmeldung
#End Region


#Region "Constructor"
    ''' <summary>
    ''' Initialisiert die Rueckmeldung für den Mandanten.
    ''' </summary>
    ''' <param name="mandant">The mandant.</param>
    Public Function Init(ByVal mandant As Mandant) As Boolean
        ' Clear() runs while _mandant still holds the previous Mandant, or Nothing on first use;
        ' the new one is stored only afterwards.
        Clear()
        _mandant = mandant
        ' When False, both posting modes come from the Mandant's all-user settings, converted with
        ' CType to MaterialEntnahmeArten and MaterialZugangArten; otherwise they keep the values
        ' left after Clear().
        If GetMandantenPropertiesOnInit = False Then
            MaterialEntnahmeArt = CType(_mandant.PropertyManager.PropertiesAllUsers.PpsMaterialentnahmeBuchen, MaterialEntnahmeArten)
            MaterialZugangArt = CType(_mandant.PropertyManager.PropertiesAllUsers.PpsRueckmeldungenTeilezugang, MaterialZugangArten)
        End If
        ' A new, empty Verursacher collection replaces any previous one, so causers from an
        ' earlier use of the object are dropped.
        _verursacherCollection = New VerursacherCollection
        ' Always returns True; no step in Init reports failure through the return value.
        Return True
    End Function
#End Region


#Region "Lagerplaetze AutoAllocation"

    ''' <summary>
    ''' Chooses between resetting and building storage-location allocations. Example: type 2 with
    ''' Menge 0 resets Me.Lagerplaetze against LagerplatzHandle; type 6 with MengeGut 10 and two
    ''' split positions calls LagerplatzzuordnungAutoCreateSub once for each position whose
    ''' HatLagerzuordnung is True.
    ''' </summary>
    Public Sub LagerplatzzuordnungAutoCreate()
        ' Nothing is reset or built when the record has no storage-location assignment.
        If HatLagerplatzzuordnung = False Then Exit Sub
        ' The zero test uses Menge for type 2 but MengeGut for types 6 and 7; And and Or do not
        ' short-circuit, so every sub-expression is evaluated.
        If (Menge = 0 And RueckmeldungTyp = 2) Or
            (MengeGut = 0 And (RueckmeldungTyp = 6 Or RueckmeldungTyp = 7)) Then '2= MaterialZugenag, 6=NK
            ' Types 2 and 7 reset the record's own Lagerplaetze, type 6 resets those of each split
            ' position; a Nothing collection is skipped in both cases.
            If RueckmeldungTyp = 2 Or
                RueckmeldungTyp = 7 Then
                If Me.Lagerplaetze IsNot Nothing Then LagerplaetzeReset(Me.Lagerplaetze, LagerplatzHandle)
            Else
                For Each sp As SplitPosition In Me.Split.Positionen.Values
                    If sp.Lagerplaetze IsNot Nothing Then LagerplaetzeReset(sp.Lagerplaetze, sp.LagerplatzHandle)
                Next
            End If
        Else
            If RueckmeldungTyp = 6 Then
                ' With split positions, each position flagged HatLagerzuordnung gets its own
                ' allocation and no record-level call is made; unflagged positions get nothing.
                If Me.Split.Positionen.Count > 0 Then
                    For Each sp As SplitPosition In Me.Split.Positionen.Values
                        If sp.HatLagerzuordnung = True Then LagerplatzzuordnungAutoCreateSub(sp)
                    Next
                Else
                    ' Type 6 without split positions falls back to one allocation for the record
                    ' itself.
                    LagerplatzzuordnungAutoCreateSub(Nothing)
                End If
            Else
                ' Any type other than 2, 6 and 7 always lands here, because the zero-quantity
                ' branch applies only to those three; types 2 and 7 with a non-zero quantity come
                ' here too.
                LagerplatzzuordnungAutoCreateSub(Nothing)
            End If
        End If
    End Sub

#End Region


End Class
