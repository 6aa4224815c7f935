' Holds the data of one lending booking: job, marker, booking date, reference, article, recipient,
' quantity and stock in base units, posting options, and optional serial number, batch and lot
' entries. Each private field is exposed one-to-one through a property, with no checks or derived
' values, so the code that reads this object decides what each value means. The three collection
' getters create an empty collection on first read, so callers can add entries without testing for
' Nothing. Wirkung, Optionen and Delete are Friend, so only code in the same assembly can read or
' set them.
Option Strict Off
Option Explicit On


Public Class Verleihbuchung
    ' Eigenschaften
    Private _job                          As Integer '       "JOB"
    Private _kennung                      As Short                        ' -3 -> geschlossene Verleihung -2 -> Storno der geschlossenen Verleihung ; -9 -> Verleihung

    ''' <summary>
    ''' Until a caller sets it, this holds the default Date value, so a reader cannot tell an unset
    ''' date from a real one by the field alone.
    ''' </summary>
    Private _m_vdtBewegungsdatum          As Date '       ->      "BEWGDAT"       Buchungsdatum
    ''' <summary>
    ''' String fields start as String.Empty rather than Nothing, so readers can use them without a
    ''' Nothing check unless a caller assigns Nothing.
    ''' </summary>
    Private _referenz                     As String = String.Empty '              "REFER"
    Private _artikelnummer                As String = String.Empty

    Private _id                           As Integer ' Artikel_ID
    Private _idnEu                        As Integer ' bei gelöschten Verliehat kann Verliehat ID ungültig werden
    Private _empfaenger                   As String = String.Empty '"VER_EMPFÄNGER"
    Private _mengeBasis                   As Decimal '"VR_ERART1","MENGE"
    Private _bestandBasis                 As Decimal '"VR_ARTIKEL_BESTAND","BESTANDBASIS"
    Private _online                       As Boolean
    ''' <summary>
    ''' This is a public field rather than a property, so callers assign the message object directly
    ''' and this class adds no lazy creation for it.
    ''' </summary>
    Public Msg As Renlarex.OfficeLine.Wawi.Basic.Message
    Private _meldungen                    As String = String.Empty

    'Verbuchungsparameter
    Private _m_bCancelOnError             As Boolean ' Gibt an ob beim auftreten eines Fehlers die Buchung abgebrochen wird / oder alles gecancelt wird
    Private _useOwnTransaction            As Boolean
    Private _istIntern                    As Boolean
    Private _idoLd                        As Integer
    Private _lieferant                    As String = String.Empty


    Private _mitSerienNummer              As Boolean
    ''' <summary>
    ''' This stays Nothing until SerienNummern is read or assigned, and the getter creates it on
    ''' first read.
    ''' </summary>
    Private _serienNummern                 As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection

    Private _mitChargen                   As Boolean
    Private _chargen           As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection

    Private _mitPartie                    As Boolean
    ''' <summary>
    ''' Lot entries use the same collection type as batches but are kept apart from _chargen and are
    ''' reached only through PartieCollection.
    ''' </summary>
    Private _partie            As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection


    Private _wirkung                      As Short
    Private _optionen                     As Integer
    Private _delete                       As Boolean

    ''' <summary>
    ''' Drops the serial number and batch collections, so a later read of SerienNummern or Chargen
    ''' builds fresh empty ones. The lot collection in _partie is not touched here.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        ' Alle Kollektionsobjekte entfernen
        _serienNummern = Nothing
        _chargen = Nothing
    End Sub

    Friend Property Wirkung() As Short
        Get
            Return _wirkung
        End Get
        Set
            _wirkung = value
        End Set
    End Property

    Friend Property Optionen() As Integer
        Get
            Return _optionen
        End Get
        Set

            _optionen = value
        End Set
    End Property

    Friend Property Delete() As Boolean
        Get
            Return _delete
        End Get
        Set

            _delete = value
        End Set
    End Property

    Public Property Job() As Integer
        Get
            Return _job
        End Get
        Set

            _job = value
        End Set
    End Property

    Public Property Kennung() As Short
        Get
            ' Assigning to the property name inside its own getter sets the return value in VB, so
            ' this has the same effect as Return _kennung.
            Kennung = _kennung
        End Get
        Set
            _kennung = value
        End Set
    End Property

    Public Property dtBewegungsdatum() As Date
        Get
            Return _m_vdtBewegungsdatum
        End Get
        Set

            _m_vdtBewegungsdatum = value
        End Set
    End Property

    Public Property Referenz() As String
        Get
            Return _referenz
        End Get
        Set
            _referenz = value
        End Set
    End Property

    Public Property Artikelnummer() As String
        Get
            Return _artikelnummer
        End Get
        Set
            _artikelnummer = value
        End Set
    End Property

    Public Property ID() As Integer
        Get
            Return _id
        End Get
        Set

            _id = value
        End Set
    End Property

    Public Property IDNeu() As Integer
        Get
            Return _idnEu
        End Get
        Set

            _idnEu = value
        End Set
    End Property

    Public Property Empfaenger() As String
        Get
            Return _empfaenger
        End Get
        Set
            _empfaenger = value
        End Set
    End Property

    Public Property MengeBasis() As Decimal
        Get
            Return _mengeBasis
        End Get
        Set

            _mengeBasis = value
        End Set
    End Property
    Public Property BestandBasis() As Decimal
        Get
            Return _bestandBasis
        End Get
        Set

            _bestandBasis = value
        End Set
    End Property

    Public Property MitSerienNummer() As Boolean
        Get
            Return _mitSerienNummer
        End Get
        Set

            _mitSerienNummer = value
        End Set
    End Property

    Public Property Online() As Boolean
        Get
            Return _online
        End Get
        Set(ByVal value As Boolean)
            _online = value
        End Set
    End Property

    Public Property Meldungen() As String
        Get
            Return _meldungen
        End Get
        Set(ByVal value As String)
            _meldungen = value
        End Set
    End Property

    Public Property CancelOnError() As Boolean
        Get
            Return _m_bCancelOnError
        End Get
        Set

            _m_bCancelOnError = value
        End Set
    End Property

    Public Property UseOwnTransaction() As Boolean
        Get
            Return _useOwnTransaction
        End Get
        Set

            _useOwnTransaction = value
        End Set
    End Property

    Public Property IstIntern() As Boolean
        Get
            Return _istIntern
        End Get
        Set

            _istIntern = value
        End Set
    End Property

    Public Property IDOld() As Integer
        Get
            Return _idoLd
        End Get
        Set

            _idoLd = value
        End Set
    End Property

    Public Property Lieferant() As String
        Get
            Return _lieferant
        End Get
        Set

            _lieferant = value
        End Set
    End Property

    Public Property SerienNummern() As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
        Get
            ' Because of the Nothing check, this getter never returns Nothing. Assigning Nothing
            ' and then reading gives a new empty collection, and any earlier entries are not kept.
            If _serienNummern Is Nothing Then _serienNummern = New Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintragCollection
            Return _serienNummern
        End Get
        Set

            ' The caller's collection is stored as given, and later changes made through either
            ' reference are seen by both.
            _serienNummern = value
        End Set
    End Property
    Public Property MitChargen() As Boolean
        Get
            Return _mitChargen
        End Get
        Set

            _mitChargen = value
        End Set
    End Property

    Public Property Chargen() As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
        Get
            ' Batches follow the same lazy pattern: the first read creates an empty collection,
            ' and after Nothing is assigned the next read starts empty again.
            If _chargen Is Nothing Then _chargen = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            Return _chargen
        End Get
        Set

            _chargen = value
        End Set
    End Property

    Public Property MitPartie() As Boolean
        Get
            Return _mitPartie
        End Get
        Set

            _mitPartie = value
        End Set
    End Property

    Public Property PartieCollection() As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
        Get
            ' Lots follow the same lazy pattern, so callers may add entries here even while
            ' MitPartie is False. The flag and the collection are not linked in this class.
            If _partie Is Nothing Then _partie = New Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintragCollection
            Return _partie
        End Get
        Set

            _partie = value
        End Set
    End Property

    ''' <summary>
    ''' This is auto-implemented, so it has no named field in this class. It starts at 0 until set,
    ''' and Class_Terminate_Renamed leaves it unchanged.
    ''' </summary>
    Public Property MittlererEK As Decimal
End Class
