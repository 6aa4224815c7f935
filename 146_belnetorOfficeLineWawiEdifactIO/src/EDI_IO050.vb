''' <summary>
''' Holds one record made of plain text, Short and Integer values, plus a collection of user-defined
''' fields that the default indexer reads and writes by name. Clear resets every value and puts in a
''' new empty collection. The UserProperties getter creates a collection on first read, so the
''' indexer always has one to query. Nothing here parses or checks a value, so dates and times stay
''' in whatever text form the caller stored.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO050
    ''' <summary>
    ''' String fields start as String.Empty rather than Nothing, so they can be read before any
    ''' assignment; they become Nothing only if a setter is given Nothing.
    ''' </summary>
    Private _mIO_AbsenderBez As String = String.Empty
    Private _mIO_Erstelldatum As String = String.Empty
    Private _mIO_Erstelluhrzeit As String = String.Empty
    Private _mIO_Testkennzeichen As Short
    Private _mIO_Fehlernummer As Integer
    Private _mIO_Fehlertext As String = String.Empty
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection

    Public Sub Clear()
        _mIO_AbsenderBez = String.Empty
        _mIO_Erstelldatum = String.Empty
        _mIO_Erstelluhrzeit = String.Empty
        _mIO_Testkennzeichen = 0
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty

        ' A new collection replaces the old one instead of the old one being emptied, so any other
        ' object that still holds the previous collection keeps its fields.
        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    End Sub

    Public Property IO_AbsenderBez() As String
        Get
            Return _mIO_AbsenderBez
        End Get
        Set(ByVal Value As String)
            _mIO_AbsenderBez = Value
        End Set
    End Property

    Public Property IO_Erstelldatum() As String
        Get
            Return _mIO_Erstelldatum
        End Get
        Set(ByVal Value As String)
            _mIO_Erstelldatum = Value
        End Set
    End Property

    Public Property IO_Erstelluhrzeit() As String
        Get
            Return _mIO_Erstelluhrzeit
        End Get
        Set(ByVal Value As String)
            _mIO_Erstelluhrzeit = Value
        End Set
    End Property

    Public Property IO_Testkennzeichen() As Short
        Get
            Return _mIO_Testkennzeichen
        End Get
        Set(ByVal Value As Short)
            _mIO_Testkennzeichen = Value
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
            ' Lazy creation covers both a new instance that was never cleared and one whose
            ' collection was set to Nothing; each gets an empty collection here.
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
            ' Starting at DBNull.Value means an unknown name yields DBNull, not Nothing; for
            ' example, obj("X") with no field X returns DBNull.Value.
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
            ' Only fields already in the collection are written; assigning to an unknown name is
            ' silently ignored and adds no field.
            If Me.UserProperties.Contains(name) Then
                Dim userDefinedField As Renlarex.OfficeLine.Engine.UserDefinedField = DirectCast(Me.UserProperties(name), Renlarex.OfficeLine.Engine.UserDefinedField)
                userDefinedField.Value = value
            End If
        End Set
    End Property

End Class
