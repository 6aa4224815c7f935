' Holds one item line: position and sub-position numbers, EAN, UPC, buyer and supplier article
' numbers, two description lines, ordered quantity with unit and quantity kind, four gross and net
' prices, a price unit and base, an article variant, an error number and text, and user-defined
' fields. EDI_IO200Col stores a copy of each record passed to its Add, so one instance can be
' filled, added, cleared and refilled. The default indexer reads or writes only user fields that
' already exist in UserProperties.
Imports Renlarex.OfficeLine.Engine

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO200
    Dim _mIO_Belegezaehler As Int16
    Dim _mIO_Positionsnummer As Integer
    Dim _mIO_UposNummer As Integer
    Dim _mIO_EAN As String = String.Empty
    Dim _mIO_UPC As String = String.Empty
    Dim _mIO_ArtikelnrKaeufer As String = String.Empty
    Dim _mIO_ArtikelnrLieferant As String = String.Empty
    Dim _mIO_Artikelbezeichnung1 As String = String.Empty
    Dim _mIO_Artikelbezeichnung2 As String = String.Empty
    Dim _mIO_Bestellmenge As Double
    Dim _mIO_Mengeneinheit As String = String.Empty
    ''' <summary>
    ''' Starts at -1, not 0 like the other numeric fields, and Clear restores -1, so a quantity kind
    ''' that was never set can be told apart from an explicit 0.
    ''' </summary>
    Dim _mIO_Mengenart As Int16 = -1
    ''' <summary>
    ''' The four prices are Double and are stored exactly as assigned, with no rounding and no link
    ''' between per-position and per-piece values.
    ''' </summary>
    Dim _mIO_BruttoPreisPos As Double
    Dim _mIO_NettoPreisPos As Double
    Dim _mIO_NettoPreisStueck As Double
    Dim _mIO_BruttoPreisStueck As Double
    Dim _mIO_PreisEinheit As String = String.Empty
    Dim _mIO_Preisbasis As Integer
    Dim _mIO_Artikelvariante As Integer
    Dim _mIO_Fehlernummer As Integer
    Dim _mIO_Fehlertext As String = String.Empty

    '...Benutzerdefinierte Eigenschaften...
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Resets every field to its declaration default, including -1 for _mIO_Mengenart.
    ''' </summary>
    Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_Positionsnummer = 0
        _mIO_UposNummer = 0
        _mIO_EAN = String.Empty
        _mIO_UPC = String.Empty
        _mIO_ArtikelnrKaeufer = String.Empty
        _mIO_ArtikelnrLieferant = String.Empty
        _mIO_Artikelbezeichnung1 = String.Empty
        _mIO_Artikelbezeichnung2 = String.Empty
        _mIO_Bestellmenge = 0
        _mIO_Mengeneinheit = String.Empty
        _mIO_Mengenart = -1
        _mIO_BruttoPreisPos = 0
        _mIO_NettoPreisPos = 0
        _mIO_NettoPreisStueck = 0
        _mIO_BruttoPreisStueck = 0
        _mIO_PreisEinheit = String.Empty
        _mIO_Preisbasis = 0
        _mIO_Artikelvariante = 0
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty
        ' Assigns a fresh empty collection, leaving any stored list entry that shares the previous
        ' collection untouched; names set through the indexer are ignored until fields are added
        ' again.
        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

#Region " Eigenschaften "
    ''' <summary>
    ''' Each property in this region is a plain pass-through with no validation; for example,
    ''' IO_Bestellmenge accepts negative or zero quantities as given.
    ''' </summary>
    Property IO_Belegezaehler() As Int16
        Get
            Return _mIO_Belegezaehler
        End Get
        Set(ByVal Value As Int16)
            _mIO_Belegezaehler = Value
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
    Property IO_UposNummer() As Integer
        Get
            Return _mIO_UposNummer
        End Get
        Set(ByVal Value As Integer)
            _mIO_UposNummer = Value
        End Set
    End Property
    Property IO_EAN() As String
        Get
            Return _mIO_EAN
        End Get
        Set(ByVal Value As String)
            _mIO_EAN = Value
        End Set
    End Property
    Property IO_UPC() As String
        Get
            Return _mIO_UPC
        End Get
        Set(ByVal Value As String)
            _mIO_UPC = Value
        End Set
    End Property
    Property IO_ArtikelnrKaeufer() As String
        Get
            Return _mIO_ArtikelnrKaeufer
        End Get
        Set(ByVal Value As String)
            _mIO_ArtikelnrKaeufer = Value
        End Set
    End Property
    Property IO_ArtikelnrLieferant() As String
        Get
            Return _mIO_ArtikelnrLieferant
        End Get
        Set(ByVal Value As String)
            _mIO_ArtikelnrLieferant = Value
        End Set
    End Property
    Property IO_Artikelbezeichnung1() As String
        Get
            Return _mIO_Artikelbezeichnung1
        End Get
        Set(ByVal Value As String)
            _mIO_Artikelbezeichnung1 = Value
        End Set
    End Property
    Property IO_Artikelbezeichnung2() As String
        Get
            Return _mIO_Artikelbezeichnung2
        End Get
        Set(ByVal Value As String)
            _mIO_Artikelbezeichnung2 = Value
        End Set
    End Property
    Property IO_Bestellmenge() As Double
        Get
            Return _mIO_Bestellmenge
        End Get
        Set(ByVal Value As Double)
            _mIO_Bestellmenge = Value
        End Set
    End Property
    Property IO_Mengeneinheit() As String
        Get
            Return _mIO_Mengeneinheit
        End Get
        Set(ByVal Value As String)
            _mIO_Mengeneinheit = Value
        End Set
    End Property
    Property IO_Mengenart() As Int16
        Get
            Return _mIO_Mengenart
        End Get
        Set(ByVal Value As Int16)
            _mIO_Mengenart = Value
        End Set
    End Property
    Property IO_BruttoPreisPos() As Double
        Get
            Return _mIO_BruttoPreisPos
        End Get
        Set(ByVal Value As Double)
            _mIO_BruttoPreisPos = Value
        End Set
    End Property
    Property IO_NettoPreisPos() As Double
        Get
            Return _mIO_NettoPreisPos
        End Get
        Set(ByVal Value As Double)
            _mIO_NettoPreisPos = Value
        End Set
    End Property
    Property IO_NettoPreisStueck() As Double
        Get
            Return _mIO_NettoPreisStueck
        End Get
        Set(ByVal Value As Double)
            _mIO_NettoPreisStueck = Value
        End Set
    End Property
    Property IO_BruttoPreisStueck() As Double
        Get
            Return _mIO_BruttoPreisStueck
        End Get
        Set(ByVal Value As Double)
            _mIO_BruttoPreisStueck = Value
        End Set
    End Property
    Property IO_PreisEinheit() As String
        Get
            Return _mIO_PreisEinheit
        End Get
        Set(ByVal Value As String)
            _mIO_PreisEinheit = Value
        End Set
    End Property
    Property IO_Preisbasis() As Integer
        Get
            Return _mIO_Preisbasis
        End Get
        Set(ByVal Value As Integer)
            _mIO_Preisbasis = Value
        End Set
    End Property
    Property IO_Artikelvariante() As Integer
        Get
            Return _mIO_Artikelvariante
        End Get
        Set(ByVal Value As Integer)
            _mIO_Artikelvariante = Value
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
    Property IO_Fehlertext() As String
        Get
            Return _mIO_Fehlertext
        End Get
        Set(ByVal Value As String)
            _mIO_Fehlertext = Value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Creates the collection lazily, so callers and the indexer get a usable object even when the
    ''' field is Nothing.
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
            ' Keeps the given reference, so whoever passed the collection and this record work on
            ' one object.
            _mcolUserProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Lets item("Name") get or set the Value of an existing user-defined field.
    ''' </summary>
    Default Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim objUDF As UserDefinedField
            ' Presets the return value to DBNull.Value; that is what an unknown name returns.
            UserDefinedProperty = System.DBNull.Value
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                Return objUDF.Value
            End If
        End Get
        Set(ByVal Value As Object)
            Dim objUDF As UserDefinedField
            ' Unknown names are skipped silently instead of adding a field.
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                objUDF.Value = Value
            End If
        End Set
    End Property
End Class
''' <summary>
''' A list of item records whose Add stores copies instead of the objects passed in.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO200Col
    Inherits List(Of EDI_IO200)

    ''' <summary>
    ''' Hides List.Add only when called through an EDI_IO200Col reference; Insert, AddRange or a
    ''' List(Of EDI_IO200) variable store the original object.
    ''' </summary>
    Overloads Sub Add(ByRef IOx As EDI_IO200)
        Dim newIOx As EDI_IO200
        newIOx = New EDI_IO200
        'Eigenschaften zuweisen:
        With newIOx
            .IO_Belegezaehler = IOx.IO_Belegezaehler
            .IO_Positionsnummer = IOx.IO_Positionsnummer
            .IO_UposNummer = IOx.IO_UposNummer
            .IO_EAN = IOx.IO_EAN
            .IO_UPC = IOx.IO_UPC
            .IO_ArtikelnrKaeufer = IOx.IO_ArtikelnrKaeufer
            .IO_ArtikelnrLieferant = IOx.IO_ArtikelnrLieferant
            .IO_Artikelbezeichnung1 = IOx.IO_Artikelbezeichnung1
            .IO_Artikelbezeichnung2 = IOx.IO_Artikelbezeichnung2
            .IO_Bestellmenge = IOx.IO_Bestellmenge
            .IO_Mengeneinheit = IOx.IO_Mengeneinheit
            ' Copies -1 as well, so a source whose quantity kind was never set keeps that default
            ' in the stored entry.
            .IO_Mengenart = IOx.IO_Mengenart
            .IO_BruttoPreisPos = IOx.IO_BruttoPreisPos
            .IO_NettoPreisPos = IOx.IO_NettoPreisPos
            .IO_NettoPreisStueck = IOx.IO_NettoPreisStueck
            .IO_BruttoPreisStueck = IOx.IO_BruttoPreisStueck
            ' The copy order does not matter; each setter only writes its own field.
            .IO_Preisbasis = IOx.IO_Preisbasis
            .IO_PreisEinheit = IOx.IO_PreisEinheit
            .IO_Artikelvariante = IOx.IO_Artikelvariante
            .IO_Fehlernummer = IOx.IO_Fehlernummer
            .IO_Fehlertext = IOx.IO_Fehlertext
            ' Shares, rather than duplicates, the source's user-field collection, creating an
            ' empty one on IOx first if it had none.
            .UserProperties = IOx.UserProperties
        End With

        ' Stores the new instance, so later scalar changes to IOx do not affect the list.
        MyBase.Add(newIOx)
    End Sub
End Class
