''' <summary>
''' Carries the settings of one label print job: the Mandant, article number, AuspraegungID,
''' printer, report, label count and preview flag, all set by the constructor and read-only
''' afterwards. The job ID and the printed flag come later. setDruckJobID stores the ID and loads
''' IstGedruckt from the abaDruckChargenSerienNr row with that ID. Setting IstGedruckt passes the
''' Mandant, that ID and the negated flag to BasicFunctions.GedrucktDatumSetzen, so the ID must be
''' set before the flag is changed.
''' </summary>
Public Class ChargeSerienNrDruck
    Private _man As Renlarex.OfficeLine.Engine.Mandant
    Private _druckJobID As Integer
    Private _artikelnummer As String
    Private _auspraegungId As Integer
    Private _drucker As String
    Private _bericht As String
    Private _anzahlEtiketten As Short
    Private _druckMitVorschau As Boolean
    Private _istGedruckt As Boolean

    Public ReadOnly Property Man As Renlarex.OfficeLine.Engine.Mandant
        Get
            Return _man
        End Get
    End Property

    Public ReadOnly Property DruckJobID As Integer
        Get
            Return _druckJobID
        End Get
    End Property

    Public ReadOnly Property Artikelnummer As String
        Get
            Return _artikelnummer
        End Get
    End Property

    Public ReadOnly Property AuspraegungID As Integer
        Get
            Return _auspraegungId
        End Get
    End Property

    Public ReadOnly Property Drucker As String
        Get
            Return _drucker
        End Get
    End Property

    Public ReadOnly Property Bericht As String
        Get
            Return _bericht
        End Get
    End Property

    Public ReadOnly Property AnzahlEtiketten As Short
        Get
            Return _anzahlEtiketten
        End Get
    End Property

    Public ReadOnly Property DruckMitVorschau As Boolean
        Get
            Return _druckMitVorschau
        End Get
    End Property

    Public Property IstGedruckt As Boolean
        Get
            Return _istGedruckt
        End Get
        Set(value As Boolean)
            ' The local flag changes before the call, so it stays changed even if
            ' GedrucktDatumSetzen throws.
            _istGedruckt = value
            BasicFunctions.GedrucktDatumSetzen(_man, _druckJobID, Not value)
        End Set
    End Property

    ''' <summary>
    ''' Leaves _man as Nothing, so calling setDruckJobID on such an instance throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(man As Renlarex.OfficeLine.Engine.Mandant, artikelnummer As String, auspraegungId As Integer, drucker As String, bericht As String, anzahlEtiketten As Short, druckMitVorschau As Boolean)
        _man = man
        _druckJobID = DruckJobID
        _artikelnummer = artikelnummer
        _auspraegungId = auspraegungId
        _drucker = drucker
        _bericht = bericht
        _anzahlEtiketten = anzahlEtiketten
        _druckMitVorschau = druckMitVorschau
    End Sub

    Public Sub setDruckJobID(value As Integer)
        _druckJobID = value

        ' The integer is formatted straight into the WHERE text, so 42 gives "ID = 42". The
        ' ReadUnCommitted hint lets the read go ahead without waiting on locks held by other
        ' sessions.
        Dim ConditionCliteria As String = String.Format("ID = {0}", value)
        _istGedruckt = _man.MainDevice.GenericConnection.Lookup.GetBoolean("IstGedruckt", "abaDruckChargenSerienNr WITH (ReadUnCommitted)", ConditionCliteria)
    End Sub

End Class
