' Collects the business objects behind one pallet tracking event and flattens them into public
' fields. Callers assign the relevant sources through write-only properties: pallet position,
' document, document position, bill-of-materials line, stock booking, production feedback and
' picking document. Some of these setters also fill in parent objects. Parse then copies company,
' user and date, and derives event type, main id and detail id from the assigned sources in a
' fixed order, with later sources overwriting earlier ones. The second Parse overload adds the
' causer fields afterwards, which is how TrackingQueue prepares each event before queueing it.
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten.PalettenEnum
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Pps.RueckmeldungEngine

Public Class TrackingEvent


    Public TrackingId As Integer

    ''' <summary>
    ''' Ereignistyp Hauptklasse 
    ''' </summary>
    ''' <remarks></remarks>
    Public EventType As TrackingEventType
    ''' <summary>
    ''' Ereignistyp Detaliert als String 
    ''' </summary>
    ''' <remarks></remarks>
    Public EventTypDetaliert As String
    ''' <summary>
    ''' Definiert die Pal.In.Pal. Wirkung
    ''' </summary>
    Public PalInPalWirkung As Short
    ''' <summary>
    ''' Source and target storage location ids are plain fields that Parse does not fill.
    ''' </summary>
    Public QuellLagerPlatzId As Integer
    Public ZielLagerPlatzId As Integer
    Public VerursacherTyp As TrackingEventType
    Public VerursacherTypDetaliert As String
    ''' <summary>
    ''' The causer fields are written only by the second Parse overload, which runs after the main
    ''' Parse.
    ''' </summary>
    Public VerursacherHauptId As Long
    Public VerursacherMaschineId As String
    ''' <summary>
    ''' Assigned through LagerPos, whose setter guarantees non-null charge and serial number
    ''' collections.
    ''' </summary>
    Private _lagerpos As LagerPosition
    Public MandantId As Short
    Public Versandeinheit As String
    Public Belegjahr As Short
    Public StId As Integer
    Public ReferenzStId As Integer
    Public MengeBasis As Decimal
    ''' <summary>
    ''' Holds the id of whichever source Parse evaluates last among picking document, stock booking,
    ''' document and production feedback.
    ''' </summary>
    Public EventHauptId As Integer
    Public EventDetailiertId As Integer
    Public LagerWirkung As PalLagerWirkung

    Public Benutzer As String
    'Das Datum der Aktion steht nah in der App.date zur verfügung weitere Info siehe BasicFunctions
    Public AppDatum As DateTime
    Private _stueckliste As BelegStueckliste
    Private _belegPosition As BelegPosition
    Private _beleg As Beleg
    Private _palette As Palette
    Private _palettePos As PalettePosition
    Private _lagerbuchung As LagerplatzBuchung
    Private _rueckmeldung As Rueckmeldung
    Private _komBeleg As KomBeleg

    ''' <summary>
    ''' Fixed at construction and exposed only through the read-only EventReverced property.
    ''' </summary>
    Private _eventReverced As Boolean

    Sub New(eventReverced As Boolean)
        Me._eventReverced = eventReverced
    End Sub

    ''' <summary>
    ''' The value must not be Nothing; the setter also replaces any Palette set earlier with the
    ''' position's parent pallet.
    ''' </summary>
    WriteOnly Property PalettePos() As PalettePosition
        Set(value As PalettePosition)
            Me._palettePos = value
            Me._palette = Me._palettePos.ParentPalette
        End Set
    End Property


    Property Palette() As Palette
        Get
            Return _palette
        End Get
        Set(value As Palette)
            Me._palette = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces any directly assigned Beleg with the position's parent document.
    ''' </summary>
    WriteOnly Property BelegPosition() As BelegPosition
        Set(value As BelegPosition)
            Me._beleg = value.Parent
            Me._belegPosition = value
        End Set
    End Property

    ''' <summary>
    ''' Walks two levels up, setting the document position and its document from the
    ''' bill-of-materials line.
    ''' </summary>
    WriteOnly Property Stueckliste() As BelegStueckliste
        Set(value As BelegStueckliste)
            Me._beleg = value.Parent.Parent
            Me._belegPosition = value.Parent
            Me._stueckliste = value
        End Set
    End Property

    ''' <summary>
    ''' If a document position is also set, Parse replaces this value with the position's parent.
    ''' </summary>
    WriteOnly Property Beleg() As Beleg
        Set(value As Beleg)
            Me._beleg = value
        End Set
    End Property

    WriteOnly Property LagerBuchung() As LagerplatzBuchung
        Set(value As LagerplatzBuchung)
            Me._lagerbuchung = value
        End Set
    End Property

    WriteOnly Property RueckMeldung() As Rueckmeldung
        Set(value As Rueckmeldung)
            Me._rueckmeldung = value
        End Set
    End Property

    WriteOnly Property KomBeleg() As KomBeleg
        Set(value As KomBeleg)
            Me._komBeleg = value
        End Set
    End Property

    Property LagerPos() As LagerPosition
        Get
            Return Me._lagerpos
        End Get
        Set(value As LagerPosition)
            ' The value must not be Nothing. Missing charge and serial number collections are
            ' created so later code can add entries without null checks.
            Me._lagerpos = value
            If Me._lagerpos.ChargenCollection Is Nothing Then
                Me._lagerpos.ChargenCollection = New ChargenEintragCollection
            End If
            If Me._lagerpos.SeriennummernEintraege Is Nothing Then
                Me._lagerpos.SeriennummernEintraege = New SeriennummernEintragCollection
            End If
        End Set
    End Property


    Public ReadOnly Property EventReverced As Boolean
        Get
            Return _eventReverced
        End Get
    End Property


    ''' <summary>
    ''' Order matters: picking document, then stock booking, then document, then production
    ''' feedback. Example: with a stock booking and a document, EventType and EventHauptId come from
    ''' the document, but EventDetailiertId keeps the booking handle unless a document position is
    ''' set.
    ''' </summary>
    Public Sub Parse(ByVal man As Mandant)
        ' Setzen der MandantenId
        Me.MandantId = man.Id
        Me.Benutzer = man.Benutzer.Name
        Me.AppDatum = BasicFunctions.AppDate
        If Not (Me._palette Is Nothing) Then
            Me.Versandeinheit = Me._palette.Versandeinheit
            Me.Belegjahr = Me._palette.Belegjahr
        End If

        ' Runs after the pallet block, so a pallet position's shipping unit and document year
        ' override those of the pallet.
        If Not (Me._palettePos Is Nothing) Then
            Me.Versandeinheit = Me._palettePos.Versandeinheit
            Me.Belegjahr = Me._palettePos.Belegjahr
            Me.StId = Me._palettePos.StID
            Me.ReferenzStId = Me._palettePos.ReferenzStID
        End If

        If Not (Me._komBeleg Is Nothing) Then
            Me.EventType = TrackingEventType.belnetorKoreserviering
            Me.EventHauptId = _komBeleg.BelID
        End If
        If Not Me._lagerbuchung Is Nothing Then
            Me.EventType = TrackingEventType.belnetorLagerbuchung
            Me.EventTypDetaliert = Me._lagerbuchung.Lagerbewegungsart.Bewegungsart
            Me.EventDetailiertId = Me._lagerbuchung.BuchungsHandle
            ' The job id from the booking's properties is used only when that parameter exists;
            ' otherwise EventHauptId keeps any picking document id.
            If _lagerbuchung.GarritixProperties.ExistParameter("belnetorLagerJobID") Then
                Me.EventHauptId = _lagerbuchung.GarritixProperties.IntegerValues("belnetorLagerJobID")
            End If
        End If
        ' Re-derives the document from the position so the document block below always uses the
        ' position's parent.
        If Not Me._belegPosition Is Nothing Then
            Me.EventDetailiertId = Me._belegPosition.Handle
            Me._beleg = Me._belegPosition.Parent
        End If

        ' Sales orders get their own event type; every other entry type is recorded as a generic
        ' document event.
        If Not Me._beleg Is Nothing Then
            If Me._beleg.Erfassungsart = Renlarex.OfficeLine.Shared.BelegErfassungsArt.Ausgangsauftrag Then
                Me.EventType = TrackingEventType.belnetorVerkaufBeleg
            Else
                Me.EventType = TrackingEventType.belnetorBeleg
            End If
            Me.EventHauptId = Me._beleg.Handle
            Me.EventTypDetaliert = Me._beleg.Kennzeichen
        End If
        ' Evaluated last, so production feedback overrides type, detail text and both ids of all
        ' earlier sources.
        If Not Me._rueckmeldung Is Nothing Then
            Me.EventType = TrackingEventType.belnetorArbeitsgangRückmeldung
            Me.EventTypDetaliert = Me._rueckmeldung.RueckmeldungTyp.ToString
            Me.EventHauptId = Me._rueckmeldung.BelegHandle
            Me.EventDetailiertId = Me._rueckmeldung.RueckmeldungsHandle

        End If
        ' Quantity is taken only from an assigned stock position; otherwise MengeBasis keeps its
        ' previous value.
        If Not (Me.LagerPos Is Nothing) Then
            Me.MengeBasis = Me.LagerPos.MengeBasis
        End If
    End Sub
    ''' <summary>
    ''' Runs the main Parse first, so the causer values cannot be overwritten by it.
    ''' </summary>
    Public Sub Parse(ByVal man As Mandant, ByVal verursacherTyp As TrackingEventType, ByVal verursacherTypDetaliert As String, ByVal verursacherId As Long, ByVal macshineId As String)
        Parse(man)
        ' Setzt die VerursacherID sowie verursacherTyp
        Me.VerursacherHauptId = verursacherId
        Me.VerursacherTyp = verursacherTyp
        Me.VerursacherTypDetaliert = verursacherTypDetaliert
        Me.VerursacherMaschineId = macshineId
    End Sub
End Class
