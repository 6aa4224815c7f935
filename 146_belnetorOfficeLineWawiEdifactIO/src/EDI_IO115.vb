''' <summary>
''' Holds one reference record: a counter, a reference code, number and description, a date code
''' with a date, error values, and a collection of user-defined fields that the default indexer
''' reaches by name. Clear resets everything to the values of a new instance and puts in a new empty
''' collection. The UserProperties getter creates a collection when none is set. No value is parsed
''' or checked, so the date stays in the caller's text form.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO115
    ''' <summary>
    ''' Short limits the counter to -32768 through 32767; an out-of-range value raises
    ''' OverflowException in the caller's conversion.
    ''' </summary>
    Private _mIO_Belegezaehler As Short
    Private _mIO_ReferenzCode As String = String.Empty
    Private _mIO_Referenznummer As String = String.Empty
    Private _mIO_Beschreibung As String = String.Empty
    ''' <summary>
    ''' The date code and date are stored separately and never checked against each other; either
    ''' can be set without the other.
    ''' </summary>
    Private _mIO_REFDATCODE As String = String.Empty
    Private _mIO_REFDATUM As String = String.Empty
    Private _mIO_Fehlernummer As Integer
    Private _mIO_Fehlertext As String = String.Empty
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection

    Public Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_ReferenzCode = String.Empty
        _mIO_Referenznummer = String.Empty
        _mIO_Beschreibung = String.Empty
        _mIO_REFDATCODE = String.Empty
        _mIO_REFDATUM = String.Empty
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty

        ' Replacing the collection leaves an EDI_IO115col copy that shares the old reference with
        ' its fields intact.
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

    Public Property IO_ReferenzCode() As String
        Get
            Return _mIO_ReferenzCode
        End Get
        Set(ByVal Value As String)
            _mIO_ReferenzCode = Value
        End Set
    End Property

    Public Property IO_Referenznummer() As String
        Get
            Return _mIO_Referenznummer
        End Get
        Set(ByVal Value As String)
            _mIO_Referenznummer = Value
        End Set
    End Property

    Public Property IO_Beschreibung() As String
        Get
            Return _mIO_Beschreibung
        End Get
        Set(ByVal Value As String)
            _mIO_Beschreibung = Value
        End Set
    End Property

    Public Property IO_REFDATCODE() As String
        Get
            Return _mIO_REFDATCODE
        End Get
        Set(ByVal Value As String)
            _mIO_REFDATCODE = Value
        End Set
    End Property

    Public Property IO_REFDATUM() As String
        Get
            Return _mIO_REFDATUM
        End Get
        Set(ByVal Value As String)
            _mIO_REFDATUM = Value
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
            ' Creates an empty collection if none was set or if Nothing was assigned.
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
            ' For a name that is not present, DBNull.Value is returned, not Nothing.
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
            ' Writes reach only existing fields; an unknown name is silently ignored.
            If Me.UserProperties.Contains(name) Then
                Dim userDefinedField As Renlarex.OfficeLine.Engine.UserDefinedField = DirectCast(Me.UserProperties(name), Renlarex.OfficeLine.Engine.UserDefinedField)
                userDefinedField.Value = value
            End If
        End Set
    End Property

End Class
