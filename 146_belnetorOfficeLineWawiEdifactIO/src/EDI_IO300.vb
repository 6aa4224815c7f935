' Holds one record's counter, two Double totals, a position count and an error number and text,
' plus a collection of user-defined fields read and written by name through the default property.
' EDI_IO300Col is a list of these records. Its Add stores a fresh copy of the scalar values. The
' user-defined field collection is passed on by reference, so the stored copy and its source share
' one collection.
Imports Renlarex.OfficeLine.Engine

<System.Runtime.InteropServices.ComVisible(false)> _
Public Class EDI_IO300

    Private _mIO_Belegezaehler As Short
    Private _mIO_GESAMTMENGE As Double
    Private _mIO_GESAMTBETRAG As Double
    Private _mIO_ANZAHLPOS As Integer
    Private _mIO_Fehlernummer As Integer
    Private _mIO_Fehlertext As String = String.Empty


    Dim _mcolUserProperties As UserDefinedFieldCollection

    Public Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_GESAMTMENGE = 0
        _mIO_GESAMTBETRAG = 0
        _mIO_ANZAHLPOS = 0
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty
        ' Clear replaces the field collection with a new empty one instead of emptying the old
        ' one, so another record still holding the old collection keeps its entries.
        _mcolUserProperties = New UserDefinedFieldCollection

    End Sub

    Public Property IO_Belegezaehler As Short
        Get
            Return _mIO_Belegezaehler
        End Get
        Set(ByVal Value As Short)
            _mIO_Belegezaehler = Value
        End Set
    End Property
    Public Property IO_GESAMTMENGE As Double
        Get
            Return _mIO_GESAMTMENGE
        End Get
        Set(ByVal Value As Double)
            _mIO_GESAMTMENGE = Value
        End Set
    End Property
    Public Property IO_GESAMTBETRAG As Double
        Get
            Return _mIO_GESAMTBETRAG
        End Get
        Set(ByVal Value As Double)
            _mIO_GESAMTBETRAG = Value
        End Set
    End Property
    Public Property IO_ANZAHLPOS As Integer
        Get
            Return _mIO_ANZAHLPOS
        End Get
        Set(ByVal Value As Integer)
            _mIO_ANZAHLPOS = Value
        End Set
    End Property
    Public Property IO_Fehlernummer As Integer
        Get
            Return _mIO_Fehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mIO_Fehlernummer = Value
        End Set
    End Property
    Public Property IO_Fehlertext As String
        Get
            Return _mIO_Fehlertext
        End Get
        Set(ByVal Value As String)
            _mIO_Fehlertext = Value
        End Set
    End Property

    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            ' Lazy creation means this getter never returns Nothing, even after the setter was
            ' given Nothing.
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal Value As UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property

    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' An unknown name yields DBNull.Value rather than an error, so callers can test the
            ' result with IsDBNull.
            Dim v As Object = System.DBNull.Value
            If UserProperties.Contains(name) Then
                With UserProperties(name)
                    v = .Value
                End With
            End If
            Return v
        End Get
        Set(ByVal value As Object)
            ' Assigning to a name that is not already in the collection does nothing; the field
            ' must first be added through UserProperties.
            If UserProperties.Contains(name) Then
                With UserProperties(name)
                    .Value = value
                End With
            End If
        End Set
    End Property


End Class


<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO300Col
    Inherits System.Collections.Generic.List(Of EDI_IO300)

    ''' <summary>
    ''' The list receives a new object, so later changes to IOx's scalar properties do not reach the
    ''' stored entry.
    ''' </summary>
    Public Overloads Sub Add(ByRef IOx As EDI_IO300)
        Dim obj300 As New EDI_IO300
        obj300.IO_Belegezaehler = IOx.IO_Belegezaehler
        obj300.IO_GESAMTMENGE = IOx.IO_GESAMTMENGE
        obj300.IO_GESAMTBETRAG = IOx.IO_GESAMTBETRAG
        obj300.IO_ANZAHLPOS = IOx.IO_ANZAHLPOS
        obj300.IO_Fehlernummer = IOx.IO_Fehlernummer
        obj300.IO_Fehlertext = IOx.IO_Fehlertext
        ' This reads through the getter, so a source without a collection gets one created here,
        ' and both objects then hold that same instance.
        obj300.UserProperties = IOx.UserProperties
        MyBase.Add(obj300)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

End Class
