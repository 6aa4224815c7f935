' Holds one text record: a text code, five text lines, a position number, an error number and
' text, and user-defined fields. EDI_IO210Col stores a copy of each record added, so one instance
' can be reused after Clear. User fields are read and written through the default indexer only
' when they already exist in UserProperties.
Imports Renlarex.OfficeLine.Engine

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO210
    Dim _mIO_Belegezaehler As Int16
    Dim _mIO_Textcode As String = String.Empty
    Dim _mIO_Text1 As String = String.Empty
    Dim _mIO_Text2 As String = String.Empty
    Dim _mIO_Text3 As String = String.Empty
    Dim _mIO_Text4 As String = String.Empty
    Dim _mIO_Text5 As String = String.Empty
    Dim _mIO_Positionsnummer As Integer
    Dim _mIO_Fehlernummer As Integer
    Dim _mIO_Fehlertext As String = String.Empty

    '...Benutzerdefinierte Eigenschaften...
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Empties the text code, all five text lines and the error text, zeroes the numbers, and
    ''' starts a new user-field collection.
    ''' </summary>
    Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_Textcode = String.Empty
        _mIO_Text1 = String.Empty
        _mIO_Text2 = String.Empty
        _mIO_Text3 = String.Empty
        _mIO_Text4 = String.Empty
        _mIO_Text5 = String.Empty
        _mIO_Positionsnummer = 0
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty
        ' A new collection instead of clearing the old one, so an entry already added to
        ' EDI_IO210Col keeps the user fields it shares with this record.
        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

#Region " Eigenschaften "
    Property IO_Belegezaehler() As Int16
        Get
            Return _mIO_Belegezaehler
        End Get
        Set(ByVal Value As Int16)
            _mIO_Belegezaehler = Value
        End Set
    End Property
    Property IO_Textcode() As String
        Get
            Return _mIO_Textcode
        End Get
        Set(ByVal Value As String)
            _mIO_Textcode = Value
        End Set
    End Property
    Property IO_Text1() As String
        Get
            Return _mIO_Text1
        End Get
        Set(ByVal Value As String)
            _mIO_Text1 = Value
        End Set
    End Property
    Property IO_Text2() As String
        Get
            Return _mIO_Text2
        End Get
        Set(ByVal Value As String)
            _mIO_Text2 = Value
        End Set
    End Property
    Property IO_Text3() As String
        Get
            Return _mIO_Text3
        End Get
        Set(ByVal Value As String)
            _mIO_Text3 = Value
        End Set
    End Property
    Property IO_Text4() As String
        Get
            Return _mIO_Text4
        End Get
        Set(ByVal Value As String)
            _mIO_Text4 = Value
        End Set
    End Property
    Property IO_Text5() As String
        Get
            Return _mIO_Text5
        End Get
        Set(ByVal Value As String)
            _mIO_Text5 = Value
        End Set
    End Property
    Property IO_Positionsnummer() As Integer
        Get
            Return _mIO_Positionsnummer
        End Get
        Set(ByVal Value As Integer)
            _mIO_Positionsnummer = Value
        End Set
    End Property
    Property IO_Fehlernummer() As Integer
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
#End Region


    ''' <summary>
    ''' Creates the collection on first read, so it is not Nothing when returned.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                'Immer eine neue Instanz erzeugen, falls sie nicht existiert
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            'Die Userdefinierte Eigenschaft zurückgeben
            Return _mcolUserProperties
        End Get
        Set(ByVal Value As UserDefinedFieldCollection)
            'Kopie
            _mcolUserProperties = Nothing
            ' Stores the reference as given; the record and the caller then share one collection.
            _mcolUserProperties = Value
        End Set
    End Property

    Default Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim objUDF As UserDefinedField
            ' Presets the result to DBNull.Value, which is returned for names not in the
            ' collection.
            UserDefinedProperty = System.DBNull.Value
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                Return objUDF.Value
            End If
        End Get
        Set(ByVal Value As Object)
            Dim objUDF As UserDefinedField
            ' Writes only to a field that already exists; other names are ignored.
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                objUDF.Value = Value
            End If
        End Set
    End Property
End Class
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO210Col
    Inherits List(Of EDI_IO210)
    ''' <summary>
    ''' Adds a copy of IOx; this hides List.Add only through an EDI_IO210Col reference, so Insert
    ''' and AddRange store the original object.
    ''' </summary>
    Overloads Sub Add(ByRef IOx As EDI_IO210)
        Dim newIOx As EDI_IO210
        newIOx = New EDI_IO210
        'Eigenschaften zuweisen:
        With newIOx
            .IO_Belegezaehler = IOx.IO_Belegezaehler
            .IO_Textcode = IOx.IO_Textcode
            .IO_Text1 = IOx.IO_Text1
            .IO_Text2 = IOx.IO_Text2
            .IO_Text3 = IOx.IO_Text3
            .IO_Text4 = IOx.IO_Text4
            .IO_Text5 = IOx.IO_Text5
            .IO_Positionsnummer = IOx.IO_Positionsnummer
            ' Passes the same collection object to the new entry, after creating one on IOx if it
            ' had none.
            .UserProperties = IOx.UserProperties
            .IO_Fehlernummer = IOx.IO_Fehlernummer
            .IO_Fehlertext = IOx.IO_Fehlertext
        End With

        ' Only the copy is stored, so reusing IOx afterwards leaves the list entry's scalar values
        ' as they were.
        MyBase.Add(newIOx)
    End Sub
End Class
