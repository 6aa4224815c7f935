''' <summary>
''' Holds one record with a counter, a code and five separate text values, plus error values and a
''' collection of user-defined fields that the default indexer reaches by name. Clear resets all
''' values to those of a new instance and puts in a new empty collection. The UserProperties getter
''' creates a collection on first read, so the indexer always has one. Nothing here joins, trims or
''' checks the texts.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO110
    ''' <summary>
    ''' Short limits the counter to -32768 through 32767; a caller converting a wider value gets
    ''' OverflowException for anything out of range.
    ''' </summary>
    Private _mIO_Belegezaehler As Short
    Private _mIO_Textcode As String = String.Empty
    ''' <summary>
    ''' The five text slots are independent; none limits length, and an empty slot is simply
    ''' String.Empty.
    ''' </summary>
    Private _mIO_Text1 As String = String.Empty
    Private _mIO_Text2 As String = String.Empty
    Private _mIO_Text3 As String = String.Empty
    Private _mIO_Text4 As String = String.Empty
    Private _mIO_Text5 As String = String.Empty
    Private _mIO_Fehlernummer As Integer
    Private _mIO_Fehlertext As String = String.Empty
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection

    ''' <summary>
    ''' Afterwards every string is String.Empty and both numbers are 0.
    ''' </summary>
    Public Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_Textcode = String.Empty
        _mIO_Text1 = String.Empty
        _mIO_Text2 = String.Empty
        _mIO_Text3 = String.Empty
        _mIO_Text4 = String.Empty
        _mIO_Text5 = String.Empty
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty

        ' A new collection is created instead of the old one being emptied, so an EDI_IO110Col
        ' copy that shares the old reference keeps its fields.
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

    Public Property IO_Textcode() As String
        Get
            Return _mIO_Textcode
        End Get
        Set(ByVal Value As String)
            _mIO_Textcode = Value
        End Set
    End Property

    Public Property IO_Text1() As String
        Get
            Return _mIO_Text1
        End Get
        Set(ByVal Value As String)
            _mIO_Text1 = Value
        End Set
    End Property

    Public Property IO_Text2() As String
        Get
            Return _mIO_Text2
        End Get
        Set(ByVal Value As String)
            _mIO_Text2 = Value
        End Set
    End Property

    Public Property IO_Text3() As String
        Get
            Return _mIO_Text3
        End Get
        Set(ByVal Value As String)
            _mIO_Text3 = Value
        End Set
    End Property

    Public Property IO_Text4() As String
        Get
            Return _mIO_Text4
        End Get
        Set(ByVal Value As String)
            _mIO_Text4 = Value
        End Set
    End Property

    Public Property IO_Text5() As String
        Get
            Return _mIO_Text5
        End Get
        Set(ByVal Value As String)
            _mIO_Text5 = Value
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
            ' Lazy creation also covers the case where Nothing was assigned to the setter.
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
            ' An unknown name returns DBNull.Value, not Nothing.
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
            ' Unknown names are ignored on write, so the indexer cannot add new fields; they must
            ' already exist in the collection.
            If Me.UserProperties.Contains(name) Then
                Dim userDefinedField As Renlarex.OfficeLine.Engine.UserDefinedField = DirectCast(Me.UserProperties(name), Renlarex.OfficeLine.Engine.UserDefinedField)
                userDefinedField.Value = value
            End If
        End Set
    End Property

End Class
