' Holds one address and contact record, with buyer, invoice recipient, supplier and goods
' recipient numbers, an error number and text, and a set of user-defined fields. EDI_IO120col
' gathers such records by storing a copy of each one passed to its Add. A caller can therefore
' fill one instance, add it, call Clear and fill it again without changing entries already stored.
' User-defined fields are reached through UserProperties or the default indexer, and the indexer
' only reads or writes fields that already exist in that collection.
Imports Renlarex.OfficeLine.Engine

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO120
    ''' <summary>
    ''' Int16, so values must lie between -32768 and 32767; assigning a larger Integer through
    ''' IO_Belegezaehler raises an overflow error in the conversion.
    ''' </summary>
    Dim _mIO_Belegezaehler As Int16
    Dim _mIO_Adresscode As String = String.Empty    '...Typ der Adresse
    Dim _mIO_ILN As String = String.Empty
    Dim _mIO_Name1 As String = String.Empty
    Dim _mIO_Name2 As String = String.Empty
    Dim _mIO_Name3 As String = String.Empty
    Dim _mIO_Strasse1 As String = String.Empty
    Dim _mIO_Strasse2 As String = String.Empty
    Dim _mIO_Strasse3 As String = String.Empty
    Dim _mIO_Ort As String = String.Empty
    Dim _mIO_Plz As String = String.Empty
    Dim _mIO_Land As String = String.Empty
    Dim _mIO_Bearbeiter As String = String.Empty
    Dim _mIO_BerabeiterTel As String = String.Empty
    Dim _mIO_BearbeiterFax As String = String.Empty
    Dim _mIO_BearbeiterEmail As String = String.Empty
    Dim _mIO_Abteilung As String = String.Empty
    Dim _mIO_KaeuferNR As String = String.Empty
    Dim _mIO_RGempfNR As String = String.Empty
    Dim _mIO_LiefNR As String = String.Empty
    Dim _mIO_WarenempfNR As String = String.Empty
    Dim _mIO_Referenzzeichen As String = String.Empty
    Dim _mIO_LieferantenNR As String = String.Empty
    Dim _mIO_Fehlernummer As Integer
    Dim _mIO_Fehlertext As String = String.Empty
    '...Benutzerdefinierte Eigenschaften...
    Private _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Puts every scalar field back to its declaration default: 0 for numbers and String.Empty for
    ''' strings.
    ''' </summary>
    Sub Clear()
        _mIO_Belegezaehler = 0
        _mIO_Adresscode = String.Empty
        _mIO_ILN = String.Empty
        _mIO_Name1 = String.Empty
        _mIO_Name2 = String.Empty
        _mIO_Name3 = String.Empty
        _mIO_Strasse1 = String.Empty
        _mIO_Strasse2 = String.Empty
        _mIO_Strasse3 = String.Empty
        _mIO_Ort = String.Empty
        _mIO_Plz = String.Empty
        _mIO_Land = String.Empty
        _mIO_Abteilung = String.Empty
        _mIO_Bearbeiter = String.Empty
        _mIO_BerabeiterTel = String.Empty
        _mIO_BearbeiterFax = String.Empty
        _mIO_BearbeiterEmail = String.Empty
        _mIO_KaeuferNR = String.Empty
        _mIO_RGempfNR = String.Empty
        _mIO_LiefNR = String.Empty
        _mIO_WarenempfNR = String.Empty
        _mIO_LieferantenNR = String.Empty
        _mIO_Referenzzeichen = String.Empty
        _mIO_Fehlernummer = 0
        _mIO_Fehlertext = String.Empty
        ' A new empty collection is assigned instead of emptying the old one. An entry already
        ' stored by EDI_IO120col.Add that shares the old collection therefore keeps its user
        ' fields. The indexer setter ignores every name until fields are added to the new
        ' collection.
        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

#Region " Eigenschaften "
    ''' <summary>
    ''' All properties in this region store and return the value as given, without checks, so a
    ''' string property can hold Nothing even though its field starts as String.Empty.
    ''' </summary>
    Property IO_Belegezaehler() As Int16
        Get
            Return _mIO_Belegezaehler
        End Get
        Set(ByVal Value As Int16)
            _mIO_Belegezaehler = Value
        End Set
    End Property
    Property IO_Adresscode() As String
        Get
            Return _mIO_Adresscode
        End Get
        Set(ByVal Value As String)
            _mIO_Adresscode = Value
        End Set
    End Property
    Property IO_ILN() As String
        Get
            Return _mIO_ILN
        End Get
        Set(ByVal Value As String)
            _mIO_ILN = Value
        End Set
    End Property

    Property IO_Name1() As String
        Get
            Return _mIO_Name1
        End Get
        Set(ByVal Value As String)
            _mIO_Name1 = Value
        End Set
    End Property
    Property IO_Name2() As String
        Get
            Return _mIO_Name2
        End Get
        Set(ByVal Value As String)
            _mIO_Name2 = Value
        End Set
    End Property
    Property IO_Name3() As String
        Get
            Return _mIO_Name3
        End Get
        Set(ByVal Value As String)
            _mIO_Name3 = Value
        End Set
    End Property
    Property IO_Strasse1() As String
        Get
            Return _mIO_Strasse1
        End Get
        Set(ByVal Value As String)
            _mIO_Strasse1 = Value
        End Set
    End Property
    Property IO_Strasse2() As String
        Get
            Return _mIO_Strasse2
        End Get
        Set(ByVal Value As String)
            _mIO_Strasse2 = Value
        End Set
    End Property
    Property IO_Strasse3() As String
        Get
            Return _mIO_Strasse3
        End Get
        Set(ByVal Value As String)
            _mIO_Strasse3 = Value
        End Set
    End Property
    Property IO_Ort() As String
        Get
            Return _mIO_Ort
        End Get
        Set(ByVal Value As String)
            _mIO_Ort = Value
        End Set
    End Property
    Property IO_Plz() As String
        Get
            Return _mIO_Plz
        End Get
        Set(ByVal Value As String)
            _mIO_Plz = Value
        End Set
    End Property
    Property IO_Land() As String
        Get
            Return _mIO_Land
        End Get
        Set(ByVal Value As String)
            _mIO_Land = Value
        End Set
    End Property

    Property IO_Bearbeiter() As String
        Get
            Return _mIO_Bearbeiter
        End Get
        Set(ByVal Value As String)
            _mIO_Bearbeiter = Value
        End Set
    End Property
    Property IO_BerabeiterTel() As String
        Get
            Return _mIO_BerabeiterTel
        End Get
        Set(ByVal Value As String)
            _mIO_BerabeiterTel = Value
        End Set
    End Property
    Property IO_BearbeiterFax() As String
        Get
            Return _mIO_BearbeiterFax
        End Get
        Set(ByVal Value As String)
            _mIO_BearbeiterFax = Value
        End Set
    End Property
    Property IO_BearbeiterEmail() As String
        Get
            Return _mIO_BearbeiterEmail
        End Get
        Set(ByVal Value As String)
            _mIO_BearbeiterEmail = Value
        End Set
    End Property
    Property IO_Abteilung() As String
        Get
            Return _mIO_Abteilung
        End Get
        Set(ByVal Value As String)
            _mIO_Abteilung = Value
        End Set
    End Property
    Property IO_KaeuferNR() As String
        Get
            Return _mIO_KaeuferNR
        End Get
        Set(ByVal Value As String)
            _mIO_KaeuferNR = Value
        End Set
    End Property
    Property IO_RGempfNR() As String
        Get
            Return _mIO_RGempfNR
        End Get
        Set(ByVal Value As String)
            _mIO_RGempfNR = Value
        End Set
    End Property
    Property IO_LiefNR() As String
        Get
            Return _mIO_LiefNR
        End Get
        Set(ByVal Value As String)
            _mIO_LiefNR = Value
        End Set
    End Property
    Property IO_WarenempfNR() As String
        Get
            Return _mIO_WarenempfNR
        End Get
        Set(ByVal Value As String)
            _mIO_WarenempfNR = Value
        End Set
    End Property
    Property IO_Referenzzeichen() As String
        Get
            Return _mIO_Referenzzeichen
        End Get
        Set(ByVal Value As String)
            _mIO_Referenzzeichen = Value
        End Set
    End Property
    Property IO_LieferantenNR() As String
        Get
            Return _mIO_LieferantenNR
        End Get
        Set(ByVal Value As String)
            _mIO_LieferantenNR = Value
        End Set
    End Property
    ''' <summary>
    ''' Together with IO_Fehlertext, this is set and read only by callers; nothing in this class
    ''' fills it.
    ''' </summary>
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
#End Region


    ''' <summary>
    ''' The getter creates the collection on first read, so it does not return Nothing even after
    ''' the setter was given Nothing.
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
            ' Stores the reference it receives, so the record and the caller then use the same
            ' collection object.
            _mcolUserProperties = Value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so record("Name") reads or writes the Value of the user-defined field with
    ''' that name.
    ''' </summary>
    Default Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim objUDF As UserDefinedField
            ' Assigning the property name sets the return value in advance, so for a name not in
            ' the collection the getter falls through and yields DBNull.Value rather than Nothing.
            UserDefinedProperty = System.DBNull.Value
            ' Going through Me.UserProperties instead of the field makes sure a collection exists
            ' before Contains is called.
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                Return objUDF.Value
            End If
        End Get
        Set(ByVal Value As Object)
            Dim objUDF As UserDefinedField
            ' A name not in the collection is ignored without error; the field must be added to
            ' UserProperties before a value can be set this way.
            If Me.UserProperties.Contains(name) Then
                objUDF = Me.UserProperties(name)
                objUDF.Value = Value
            End If
        End Set
    End Property
End Class
''' <summary>
''' A list of address records whose Add stores copies instead of the objects passed in.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO120col
    Inherits List(Of EDI_IO120)

    ''' <summary>
    ''' Overloads with the same signature hides List.Add only for calls made through an EDI_IO120col
    ''' reference. Calls through a List(Of EDI_IO120) variable, Insert and AddRange store the
    ''' caller's object itself. IOx is ByRef but is never reassigned, so the caller's variable is
    ''' left unchanged.
    ''' </summary>
    Overloads Sub Add(ByRef IOx As EDI_IO120)
        Dim newIOx As EDI_IO120
        newIOx = New EDI_IO120
        'Eigenschaften zuweisen:
        With newIOx
            ' Each scalar property is copied one by one, so a property added to EDI_IO120 must
            ' also be added here or stored entries will keep its default.
            .IO_Belegezaehler = IOx.IO_Belegezaehler
            .IO_Adresscode = IOx.IO_Adresscode
            .IO_ILN = IOx.IO_ILN
            .IO_Name1 = IOx.IO_Name1
            .IO_Name2 = IOx.IO_Name2
            .IO_Name3 = IOx.IO_Name3
            .IO_Strasse1 = IOx.IO_Strasse1
            .IO_Strasse2 = IOx.IO_Strasse2
            .IO_Strasse3 = IOx.IO_Strasse3
            .IO_Ort = IOx.IO_Ort
            .IO_Plz = IOx.IO_Plz
            .IO_Land = IOx.IO_Land
            .IO_Abteilung = IOx.IO_Abteilung
            .IO_Bearbeiter = IOx.IO_Bearbeiter
            .IO_BerabeiterTel = IOx.IO_BerabeiterTel
            .IO_BearbeiterFax = IOx.IO_BearbeiterFax
            .IO_BearbeiterEmail = IOx.IO_BearbeiterEmail
            .IO_KaeuferNR = IOx.IO_KaeuferNR
            .IO_RGempfNR = IOx.IO_RGempfNR
            .IO_LiefNR = IOx.IO_LiefNR
            .IO_WarenempfNR = IOx.IO_WarenempfNR
            .IO_LieferantenNR = IOx.IO_LieferantenNR
            .IO_Referenzzeichen = IOx.IO_Referenzzeichen
            ' Reading IOx.UserProperties creates an empty collection on the source if it had none.
            ' The new entry then refers to the same collection object as IOx, so field values
            ' changed through either record show in both until IOx.Clear gives IOx a new
            ' collection.
            .UserProperties = IOx.UserProperties
            .IO_Fehlernummer = IOx.IO_Fehlernummer
            .IO_Fehlertext = IOx.IO_Fehlertext
        End With

        ' Only the new instance goes into the list, so later changes to IOx's scalar properties do
        ' not reach the stored entry.
        MyBase.Add(newIOx)
    End Sub
End Class
