''' <summary>
''' Holds one record of text, Short and Integer values, including several delivery date and time
''' values, plus a collection of user-defined fields that the default indexer reaches by name. Clear
''' returns the record to the state of a new instance, except that it builds the collection now
''' rather than on first read. Every date and time is kept as text and none is parsed, compared or
''' validated, so the record stores whatever it is given. EDI_IO100col.Add copies these values into
''' a new instance, but that copy shares this record's collection.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO100
    ''' <summary>
    ''' Short limits the counter to -32768 through 32767; a wider value must be converted by the
    ''' caller, where an out-of-range value raises OverflowException.
    ''' </summary>
    Private _mIO_Belegezaehler As Short
    Private _mIO_Belegart As String = String.Empty
    Private _mIO_Belegnummer As String = String.Empty
    Private _mIO_Belegdatum As String = String.Empty
    ''' <summary>
    ''' Kept as a Short, not a Boolean; both construction and Clear leave it at 0.
    ''' </summary>
    Private _mIO_Original As Short
    ''' <summary>
    ''' None of these date and time strings is checked against the others, so a LiefDatVon later
    ''' than LiefDatBis is stored as given.
    ''' </summary>
    Private _mIO_EingangsDatum As String = String.Empty
    Private _mIO_LiefDat As String = String.Empty
    Private _mIO_LiefZeit As String = String.Empty
    Private _mIO_LiefDatBis As String = String.Empty
    Private _mIO_LiefDatVon As String = String.Empty
    Private _mIO_LiefDatAkt As String = String.Empty
    Private _mIO_Fehlernummer As Integer
    Private _mIO_Fehlertext As String = String.Empty
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection

    ''' <summary>
    ''' Afterwards every string is String.Empty and every number is 0, the same values a new
    ''' instance starts with.
    ''' </summary>
    Public Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_Belegart = String.Empty
        _mIO_Belegnummer = String.Empty
        _mIO_Belegdatum = String.Empty
        _mIO_Original = 0
        _mIO_EingangsDatum = String.Empty
        _mIO_LiefDat = String.Empty
        _mIO_LiefZeit = String.Empty
        _mIO_LiefDatBis = String.Empty
        _mIO_LiefDatVon = String.Empty
        _mIO_LiefDatAkt = String.Empty
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty

        ' Replacing the collection matters because EDI_IO100col.Add gives its copy the same
        ' collection reference; that copy keeps the old fields after this Clear, and this record
        ' starts with none.
        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    End Sub

    Public Property IO_Belegezaehler() As Short
        Get
            Return _mIO_Belegezaehler
        End Get
        Set(ByVal Value As Short)
            _mIO_Belegezaehler = Value
        End Set
    End Property

    Public Property IO_Belegart() As String
        Get
            Return _mIO_Belegart
        End Get
        Set(ByVal Value As String)
            _mIO_Belegart = Value
        End Set
    End Property

    Public Property IO_Belegnummer() As String
        Get
            Return _mIO_Belegnummer
        End Get
        Set(ByVal Value As String)
            _mIO_Belegnummer = Value
        End Set
    End Property

    Public Property IO_Belegdatum() As String
        Get
            Return _mIO_Belegdatum
        End Get
        Set(ByVal Value As String)
            _mIO_Belegdatum = Value
        End Set
    End Property

    Public Property IO_Original() As Short
        Get
            Return _mIO_Original
        End Get
        Set(ByVal Value As Short)
            _mIO_Original = Value
        End Set
    End Property

    Public Property IO_EingangsDatum() As String
        Get
            Return _mIO_EingangsDatum
        End Get
        Set(ByVal Value As String)
            _mIO_EingangsDatum = Value
        End Set
    End Property

    Public Property IO_LiefDat() As String
        Get
            Return _mIO_LiefDat
        End Get
        Set(ByVal Value As String)
            _mIO_LiefDat = Value
        End Set
    End Property

    Public Property IO_LiefZeit() As String
        Get
            Return _mIO_LiefZeit
        End Get
        Set(ByVal Value As String)
            _mIO_LiefZeit = Value
        End Set
    End Property

    Public Property IO_LiefDatBis() As String
        Get
            Return _mIO_LiefDatBis
        End Get
        Set(ByVal Value As String)
            _mIO_LiefDatBis = Value
        End Set
    End Property

    Public Property IO_LiefDatVon() As String
        Get
            Return _mIO_LiefDatVon
        End Get
        Set(ByVal Value As String)
            _mIO_LiefDatVon = Value
        End Set
    End Property

    Public Property IO_LiefDatAkt() As String
        Get
            Return _mIO_LiefDatAkt
        End Get
        Set(ByVal Value As String)
            _mIO_LiefDatAkt = Value
        End Set
    End Property

    Public Property IO_Fehlernummer() As Integer
        Get
            Return _mIO_Fehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mIO_Fehlernummer = Value
        End Set
    End Property

    Public Property IO_Fehlertext() As String
        Get
            Return _mIO_Fehlertext
        End Get
        Set(ByVal Value As String)
            _mIO_Fehlertext = Value
        End Set
    End Property

    Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get
            ' Returns a new empty collection if none was ever set or if Nothing was assigned, so
            ' the indexer below never meets Nothing.
            If _mcolUserProperties Is Nothing Then _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' An unknown name yields DBNull.Value rather than Nothing, so callers should test for
            ' DBNull before converting the result.
            Dim objValue As Object = System.DBNull.Value
            If Me.UserProperties.Contains(name) Then
                ' DirectCast throws InvalidCastException if the stored item is not a
                ' UserDefinedField.
                Dim userDefinedField As Renlarex.OfficeLine.Engine.UserDefinedField = DirectCast(Me.UserProperties(name), Renlarex.OfficeLine.Engine.UserDefinedField)
                objValue = userDefinedField.Value
            End If
            Return objValue
        End Get
        Set(ByVal value As Object)
            ' Only writes to a field that is already present; setting obj("X") when X is absent
            ' changes nothing and raises no error.
            If Me.UserProperties.Contains(name) Then
                Dim userDefinedField As Renlarex.OfficeLine.Engine.UserDefinedField = DirectCast(Me.UserProperties(name), Renlarex.OfficeLine.Engine.UserDefinedField)
                userDefinedField.Value = value
            End If
        End Set
    End Property

End Class
