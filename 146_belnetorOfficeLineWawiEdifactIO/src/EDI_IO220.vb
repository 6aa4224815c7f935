' Holds one record with a single string field, a position number, an error number and text, and
' user-defined fields. EDI_IO220Col copies each record passed to its Add, so one instance can be
' refilled after Clear. The default indexer reaches only user fields already present in
' UserProperties.
Imports Renlarex.OfficeLine.Engine

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO220
    Dim _mIO_Belegezaehler As Int16
    Dim _mIO_LIEFERDATARTIKEL As String = String.Empty
    Dim _mIO_Positionsnummer As Integer
    Dim _mIO_Fehlernummer As Integer
    Dim _mIO_Fehlertext As String = String.Empty

    '...Benutzerdefinierte Eigenschaften...
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Resets the string field and the error text to empty, zeroes the numbers, and gives the
    ''' record a new empty user-field collection, leaving copies already stored with the old one.
    ''' </summary>
    Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_LIEFERDATARTIKEL = String.Empty
        _mIO_Positionsnummer = 0
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty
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
    Property IO_LIEFERDATARTIKEL() As String
        Get
            Return _mIO_LIEFERDATARTIKEL
        End Get
        Set(ByVal Value As String)
            _mIO_LIEFERDATARTIKEL = Value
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
    ''' Builds the collection on first read so the indexer can always call Contains on it.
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
            ' Keeps the given reference; no separate collection is made.
            _mcolUserProperties = Value
        End Set
    End Property

    Default Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim objUDF As UserDefinedField
            ' An unknown name leaves DBNull.Value as the result.
            UserDefinedProperty = System.DBNull.Value
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                Return objUDF.Value
            End If
        End Get
        Set(ByVal Value As Object)
            Dim objUDF As UserDefinedField
            ' Setting an unknown name does nothing and raises no error.
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                objUDF.Value = Value
            End If
        End Set
    End Property
End Class
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO220Col
    Inherits List(Of EDI_IO220)
    ''' <summary>
    ''' Stores a new record with IOx's values; hidden only through an EDI_IO220Col reference, so
    ''' Insert or AddRange keep the original object.
    ''' </summary>
    Overloads Sub Add(ByRef IOx As EDI_IO220)
        Dim newIOx As EDI_IO220
        newIOx = New EDI_IO220
        'Eigenschaften zuweisen:
        With newIOx
            .IO_Belegezaehler = IOx.IO_Belegezaehler
            .IO_LIEFERDATARTIKEL = IOx.IO_LIEFERDATARTIKEL
            .IO_Positionsnummer = IOx.IO_Positionsnummer
            .IO_Fehlernummer = IOx.IO_Fehlernummer
            .IO_Fehlertext = IOx.IO_Fehlertext
            ' The new entry refers to IOx's own collection, creating one on IOx first if needed.
            .UserProperties = IOx.UserProperties
        End With

        ' Adds the copy, so later scalar changes to IOx stay out of the list.
        MyBase.Add(newIOx)
    End Sub
End Class
