' Represents one planned batch for a production-order position. It holds the batch string,
' quantity and ID, and each time the batch string is assigned it fills the expiry date, release
' status and base unit from the database and an article helper. The two-argument constructor
' supplies the Mandant and the position that these lookups read, so it must be used before Charge
' is set. The status is available raw, as a one-letter code and as an RGB colour. The private
' ISollCharge members forward to the public properties or fields, so both views share one state.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.abaEnum
Imports Renlarex.OfficeLine

Public Class abaSollCharge
    Implements Integration.Chargen.ISollCharge

    Private _man As Engine.Mandant
    ''' <summary>
    ''' Set by the Charge and Menge setters and by code in the same assembly through the Friend
    ''' setter; changing ID never sets it.
    ''' </summary>
    Private _dirty As Boolean
    Private _id As Integer
    Private _faBelegPosition As Pps.Fertigungsauftrag.BelegPosition
    Private _charge As String
    Private _mengeneinheit As String
    Private _verfallsdatum As Date
    Private _freigabeStatus As abaFREIGABE_STATUS
    Private _menge As Decimal
    Private _collectionKey As String

    Public ReadOnly Property PosType As Integer
        Get
            Return 1
        End Get
    End Property

    Public Property Dirty As Boolean
        Get
            Return _dirty
        End Get
        Friend Set(value As Boolean)
            _dirty = value
        End Set
    End Property


    Public Property ID As Integer
        Get
            Return _id
        End Get
        Set
            _id = Value
        End Set
    End Property

    Public ReadOnly Property FaBelegPosition As Pps.Fertigungsauftrag.BelegPosition
        Get
            Return _faBelegPosition
        End Get
    End Property

    Public Property Charge As String
        Get
            Return _charge
        End Get
        Set(value As String)
            ' The flag and the batch string are stored before the lookup, so both are already
            ' changed if loadChargenDetails throws.
            _dirty = True
            _charge = value
            loadChargenDetails()
        End Set
    End Property


    Public ReadOnly Property Mengeneinheit As String
        Get
            Return _mengeneinheit
        End Get
    End Property

    Public ReadOnly Property Verfallsdatum As Date
        Get
            Return _verfallsdatum
        End Get
    End Property

    Public ReadOnly Property FreigabeStatus As abaFREIGABE_STATUS
        Get
            Return _freigabeStatus
        End Get
    End Property

    Public ReadOnly Property FreigabeStatusText As String
        Get
            ' Any status other than the three listed yields "U".
            Select Case FreigabeStatus
                Case Integration.abaEnum.abaFREIGABE_STATUS.Freigegeben
                    Return "F"
                Case Integration.abaEnum.abaFREIGABE_STATUS.GESPERRT
                    Return "G"
                Case Integration.abaEnum.abaFREIGABE_STATUS.STORNIERT
                    Return "S"
                Case Else
                    Return "U"
            End Select
        End Get
    End Property

    Public ReadOnly Property FreigabeStatusFarbe As Integer
        Get
            ' RGB puts red in the low byte, so Freigegeben gives green 65280, GESPERRT gives red
            ' 255, STORNIERT gives magenta 16711935 and any other status gives cyan.
            Select Case FreigabeStatus
                Case Integration.abaEnum.abaFREIGABE_STATUS.Freigegeben
                    Return RGB(0, 255, 0)
                Case Integration.abaEnum.abaFREIGABE_STATUS.GESPERRT
                    Return RGB(255, 0, 0)
                Case Integration.abaEnum.abaFREIGABE_STATUS.STORNIERT
                    Return RGB(255, 0, 255)
                Case Else
                    Return RGB(0, 255, 255)
            End Select
        End Get
    End Property

    Public Property Menge As Decimal
        Get
            Return _menge
        End Get
        Set
            _menge = Value
            _dirty = True
        End Set
    End Property


    Public Property CollectionKey As String
        Get
            ' Falls back to the ID text on the first read and caches it. With ID 7 the key becomes
            ' "7" and stays "7" even if ID changes later. A key explicitly set to empty is
            ' replaced the same way.
            If String.IsNullOrEmpty(_collectionKey) Then _collectionKey = ID.ToString()
            Return _collectionKey
        End Get
        Set(value As String)
            _collectionKey = value
        End Set
    End Property

    Public Sub New()
    End Sub

    Sub New(ByVal man As Engine.Mandant, ByVal faPos As Pps.Fertigungsauftrag.BelegPosition)
        ' Both are required because loadChargenDetails reads the Mandant and the position's
        ' RessourceNummer and AuspraegungsHandle.
        If man Is Nothing Then Throw New ArgumentNullException("Mandant")
        If faPos Is Nothing Then Throw New ArgumentNullException("Fertigungsauftragsposition")

        _man = man
        _faBelegPosition = faPos

    End Sub

    Private Sub loadChargenDetails()
        ' Each row read overwrites expiry and status, so the last row wins. With no rows, both
        ' keep their earlier values.
        Using reader = ChargenDataProvider.getChargenReader(_man, FaBelegPosition.RessourceNummer, FaBelegPosition.AuspraegungsHandle, Charge)
            While reader.Read()
                _verfallsdatum = reader.GetDateTime("Verfallsdatum")
                _freigabeStatus = reader.GetInt32("abaFreigabeStatus")

            End While
        End Using
        ' The base unit is looked up per article and variant rather than per batch, yet it is
        ' fetched again on every Charge assignment.
        Dim artHelper = New ArtikelHelperOL(_man, FaBelegPosition.RessourceNummer,
        FaBelegPosition.AuspraegungsHandle, New Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        _mengeneinheit = artHelper.Basismengeneinheit
    End Sub

    ''' <summary>
    ''' These members route through the public properties, so interface writes to Charge or Menge
    ''' also mark the object dirty, and Charge also reloads the details. ID1 and the read-only
    ''' members use the fields directly.
    ''' </summary>
    Private Property Charge1 As String Implements Integration.Chargen.ISollCharge.Charge
        Get
            Return Charge
        End Get
        Set(value As String)
            Charge = value
        End Set
    End Property

    Private Property CollectionKey1 As String Implements Integration.Chargen.ISollCharge.CollectionKey
        Get
            Return CollectionKey
        End Get
        Set(value As String)
            CollectionKey = value
        End Set
    End Property

    Private ReadOnly Property FreigabeStatus1 As abaFREIGABE_STATUS Implements Integration.Chargen.ISollCharge.FreigabeStatus
        Get
            Return FreigabeStatus
        End Get
    End Property


    Private ReadOnly Property FreigabeStatusText1 As String Implements Integration.Chargen.ISollCharge.FreigabeStatusText
        Get
            Return FreigabeStatusText
        End Get
    End Property


    Private Property Menge1 As Decimal Implements Integration.Chargen.ISollCharge.Menge
        Get
            Return Menge
        End Get
        Set(value As Decimal)
            Menge = value
        End Set
    End Property

    Private ReadOnly Property Mengeneinheit1 As String Implements Integration.Chargen.ISollCharge.Mengeneinheit
        Get
            Return _mengeneinheit
        End Get
    End Property

    Private ReadOnly Property Verfallsdatum1 As Date Implements Integration.Chargen.ISollCharge.Verfallsdatum
        Get
            Return _verfallsdatum
        End Get
    End Property

    Private ReadOnly Property FaBelegPosition1 As Renlarex.OfficeLine.Pps.Fertigungsauftrag.BelegPosition Implements Integration.Chargen.ISollCharge.FaBelegPosition
        Get
            Return _faBelegPosition
        End Get
    End Property

    Private Property ID1 As Integer Implements Integration.Chargen.ISollCharge.ID
        Get
            Return _id
        End Get
        Set(value As Integer)
            _id = value
        End Set
    End Property
End Class
