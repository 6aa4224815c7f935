' Holds the field values of three record kinds, EDI_ZA200, EDI_ZA250 and EDI_ZA300, and pairs each
' with a list class whose Add stores a fresh copy instead of the passed instance. Each record
' class keeps plain scalar values behind pass-through properties. Its clear() resets them all and
' replaces the user-defined-field collection. That Engine.UserDefinedFieldCollection is created
' lazily and is reached directly or through a default indexer by field name. Each list Add copies
' every scalar property value but hands over the user-field collection by reference, so a record
' and its stored copy share that one collection until one of them is cleared or given another. A
' caller that reuses one record for several rows gets independent scalars in every stored copy,
' but without clear() between Adds all those copies share the same user-field collection.
Imports System.Runtime.InteropServices
Imports Renlarex.OfficeLine

#Region "EDI_ZA200"
''' <summary>
''' Flat record with five numbered groups of the same six values, plus ZA_Belegezaehler,
''' ZA_Fehlernummer/ZA_Fehlertext, ZA_DOKTYP/ZA_DOKNAME/ZA_DOKNR and ZA_Memo. ComVisible(False)
''' keeps the type out of COM type export even when the assembly is marked COM-visible.
''' </summary>
<ComVisible(False)>
Public Class EDI_ZA200
    ''' <summary>
    ''' Int16, so the counter holds -32768 to 32767. A wider value converted into it, e.g.
    ''' CShort(40000), raises an OverflowException at the conversion, before the setter runs.
    ''' </summary>
    Dim _mZA_Belegezaehler As Int16
    Dim _mZA_Fehlernummer As Int32
    ''' <summary>
    ''' String fields start as String.Empty, so a fresh or cleared record returns empty strings
    ''' rather than Nothing. Only an explicit assignment of Nothing through a setter makes a getter
    ''' return Nothing.
    ''' </summary>
    Dim _mZA_Fehlertext As String = String.Empty
    Dim _mZA_DOKTYP As String = String.Empty
    Dim _mZA_DOKNAME As String = String.Empty
    Dim _mZA_DOKNR As String = String.Empty
    ''' <summary>
    ''' Groups 1 to 5 are separate fields rather than an array. A sixth group would need its own
    ''' fields, clear() lines, properties and copy lines in EDI_ZA200Col.Add.
    ''' </summary>
    Dim _mZA_KZBETRAG1 As String = String.Empty
    ''' <summary>
    ''' Double amounts carry binary rounding, e.g. 0.1 + 0.2 gives 0.30000000000000004, so sums or
    ''' equality tests built from these values may need explicit rounding.
    ''' </summary>
    Dim _mZA_BETRAG1 As Double
    Dim _mZA_KZDATUM1 As String = String.Empty
    ''' <summary>
    ''' Date values are kept as strings and are never parsed or checked here; whatever format the
    ''' caller assigns is what is read back.
    ''' </summary>
    Dim _mZA_DOKDATUM1 As String = String.Empty
    Dim _mZA_REFERENZCODE1 As String = String.Empty
    Dim _mZA_REFERENZNR1 As String = String.Empty
    Dim _mZA_KZBETRAG2 As String = String.Empty
    Dim _mZA_BETRAG2 As Double
    Dim _mZA_KZDATUM2 As String = String.Empty
    Dim _mZA_DOKDATUM2 As String = String.Empty
    Dim _mZA_REFERENZCODE2 As String = String.Empty
    Dim _mZA_REFERENZNR2 As String = String.Empty
    Dim _mZA_KZBETRAG3 As String = String.Empty
    Dim _mZA_BETRAG3 As Double
    Dim _mZA_KZDATUM3 As String = String.Empty
    Dim _mZA_DOKDATUM3 As String = String.Empty
    Dim _mZA_REFERENZCODE3 As String = String.Empty
    Dim _mZA_REFERENZNR3 As String = String.Empty
    Dim _mZA_KZBETRAG4 As String = String.Empty
    Dim _mZA_BETRAG4 As Double
    Dim _mZA_KZDATUM4 As String = String.Empty
    Dim _mZA_DOKDATUM4 As String = String.Empty
    Dim _mZA_REFERENZCODE4 As String = String.Empty
    Dim _mZA_REFERENZNR4 As String = String.Empty
    Dim _mZA_KZBETRAG5 As String = String.Empty
    Dim _mZA_BETRAG5 As Double
    Dim _mZA_KZDATUM5 As String = String.Empty
    Dim _mZA_DOKDATUM5 As String = String.Empty
    Dim _mZA_REFERENZCODE5 As String = String.Empty
    Dim _mZA_REFERENZNR5 As String = String.Empty
    Dim _mZA_Memo As String = String.Empty
    ''' <summary>
    ''' Stays Nothing until the UserProperties getter or clear() creates a collection. Because the
    ''' getter creates one lazily, callers never receive Nothing from it.
    ''' </summary>
    Dim _mcolUserProperties As Engine.UserDefinedFieldCollection
    ''' <summary>
    ''' Resets every scalar to 0 or String.Empty, returning the record to its freshly constructed
    ''' values. The only difference from a new record is that it always ends with a non-Nothing
    ''' collection.
    ''' </summary>
    Public Sub clear()
        _mZA_Belegezaehler = 0
        _mZA_Fehlernummer = 0
        _mZA_Fehlertext = String.Empty
        _mZA_DOKTYP = String.Empty
        _mZA_DOKNAME = String.Empty
        _mZA_DOKNR = String.Empty
        _mZA_KZBETRAG1 = String.Empty
        _mZA_BETRAG1 = 0
        _mZA_KZDATUM1 = String.Empty
        _mZA_DOKDATUM1 = String.Empty
        _mZA_REFERENZCODE1 = String.Empty
        _mZA_REFERENZNR1 = String.Empty
        _mZA_KZBETRAG2 = String.Empty
        _mZA_BETRAG2 = 0
        _mZA_KZDATUM2 = String.Empty
        _mZA_DOKDATUM2 = String.Empty
        _mZA_REFERENZCODE2 = String.Empty
        _mZA_REFERENZNR2 = String.Empty
        _mZA_KZBETRAG3 = String.Empty
        _mZA_BETRAG3 = 0
        _mZA_KZDATUM3 = String.Empty
        _mZA_DOKDATUM3 = String.Empty
        _mZA_REFERENZCODE3 = String.Empty
        _mZA_REFERENZNR3 = String.Empty
        _mZA_KZBETRAG4 = String.Empty
        _mZA_BETRAG4 = 0
        _mZA_KZDATUM4 = String.Empty
        _mZA_DOKDATUM4 = String.Empty
        _mZA_REFERENZCODE4 = String.Empty
        _mZA_REFERENZNR4 = String.Empty
        _mZA_KZBETRAG5 = String.Empty
        _mZA_BETRAG5 = 0
        _mZA_KZDATUM5 = String.Empty
        _mZA_DOKDATUM5 = String.Empty
        _mZA_REFERENZCODE5 = String.Empty
        _mZA_REFERENZNR5 = String.Empty
        _mZA_Memo = String.Empty
        ' A new collection is assigned rather than the old one being emptied, so a copy already
        ' stored by EDI_ZA200Col.Add keeps its user fields. For example, after col.Add(a) then
        ' a.clear(), col(0).UserProperties still holds the old entries while a has none.
        _mcolUserProperties = New Engine.UserDefinedFieldCollection
    End Sub
    ''' <summary>
    ''' Like every scalar property here, the getter and setter pass the value straight through with
    ''' no validation. Empty strings, negative numbers and zero amounts are all stored as given.
    ''' </summary>
    Public Property ZA_Belegezaehler() As Int16
        Get
            Return _mZA_Belegezaehler
        End Get
        Set(ByVal value As Int16)
            _mZA_Belegezaehler = value
        End Set
    End Property
    Public Property ZA_Fehlernummer As Int32
        Get
            Return _mZA_Fehlernummer
        End Get
        Set(ByVal value As Int32)
            _mZA_Fehlernummer = value
        End Set
    End Property

    Public Property ZA_Fehlertext() As String
        Get
            Return _mZA_Fehlertext
        End Get
        Set(ByVal value As String)
            _mZA_Fehlertext = value
        End Set
    End Property

    Public Property ZA_DOKTYP() As String
        Get
            Return _mZA_DOKTYP
        End Get
        Set(ByVal value As String)
            _mZA_DOKTYP = value
        End Set
    End Property
    Public Property ZA_DOKNAME() As String
        Get
            Return _mZA_DOKNAME
        End Get
        Set(ByVal value As String)
            _mZA_DOKNAME = value
        End Set
    End Property
    Public Property ZA_DOKNR() As String
        Get
            Return _mZA_DOKNR
        End Get
        Set(ByVal value As String)
            _mZA_DOKNR = value
        End Set
    End Property
    Public Property ZA_KZBETRAG1() As String
        Get
            Return _mZA_KZBETRAG1
        End Get
        Set(ByVal value As String)
            _mZA_KZBETRAG1 = value
        End Set
    End Property
    Public Property ZA_BETRAG1() As Double
        Get
            Return _mZA_BETRAG1
        End Get
        Set(ByVal value As Double)
            _mZA_BETRAG1 = value
        End Set
    End Property
    Public Property ZA_KZDATUM1() As String
        Get
            Return _mZA_KZDATUM1
        End Get
        Set(ByVal value As String)
            _mZA_KZDATUM1 = value
        End Set
    End Property
    Public Property ZA_DOKDATUM1() As String
        Get
            Return _mZA_DOKDATUM1
        End Get
        Set(ByVal value As String)
            _mZA_DOKDATUM1 = value
        End Set
    End Property
    Public Property ZA_REFERENZCODE1() As String
        Get
            Return _mZA_REFERENZCODE1
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZCODE1 = value
        End Set
    End Property
    Public Property ZA_REFERENZNR1() As String
        Get
            Return _mZA_REFERENZNR1
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZNR1 = value
        End Set
    End Property
    Public Property ZA_KZBETRAG2() As String
        Get
            Return _mZA_KZBETRAG2
        End Get
        Set(ByVal value As String)
            _mZA_KZBETRAG2 = value
        End Set
    End Property
    Public Property ZA_BETRAG2() As Double
        Get
            Return _mZA_BETRAG2
        End Get
        Set(ByVal value As Double)
            _mZA_BETRAG2 = value
        End Set
    End Property
    Public Property ZA_KZDATUM2() As String
        Get
            Return _mZA_KZDATUM2
        End Get
        Set(ByVal value As String)
            _mZA_KZDATUM2 = value
        End Set
    End Property
    Public Property ZA_DOKDATUM2() As String
        Get
            Return _mZA_DOKDATUM2
        End Get
        Set(ByVal value As String)
            _mZA_DOKDATUM2 = value
        End Set
    End Property
    Public Property ZA_REFERENZCODE2() As String
        Get
            Return _mZA_REFERENZCODE2
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZCODE2 = value
        End Set
    End Property
    Public Property ZA_REFERENZNR2() As String
        Get
            Return _mZA_REFERENZNR2
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZNR2 = value
        End Set
    End Property
    Public Property ZA_KZBETRAG3() As String
        Get
            Return _mZA_KZBETRAG3
        End Get
        Set(ByVal value As String)
            _mZA_KZBETRAG3 = value
        End Set
    End Property
    Public Property ZA_BETRAG3() As Double
        Get
            Return _mZA_BETRAG3
        End Get
        Set(ByVal value As Double)
            _mZA_BETRAG3 = value
        End Set
    End Property
    Public Property ZA_KZDATUM3() As String
        Get
            Return _mZA_KZDATUM3
        End Get
        Set(ByVal value As String)
            _mZA_KZDATUM3 = value
        End Set
    End Property
    Public Property ZA_DOKDATUM3() As String
        Get
            Return _mZA_DOKDATUM3
        End Get
        Set(ByVal value As String)
            _mZA_DOKDATUM3 = value
        End Set
    End Property
    Public Property ZA_REFERENZCODE3() As String
        Get
            Return _mZA_REFERENZCODE3
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZCODE3 = value
        End Set
    End Property
    Public Property ZA_REFERENZNR3() As String
        Get
            Return _mZA_REFERENZNR3
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZNR3 = value
        End Set
    End Property
    Public Property ZA_KZBETRAG4() As String
        Get
            Return _mZA_KZBETRAG4
        End Get
        Set(ByVal value As String)
            _mZA_KZBETRAG4 = value
        End Set
    End Property
    Public Property ZA_BETRAG4() As Double
        Get
            Return _mZA_BETRAG4
        End Get
        Set(ByVal value As Double)
            _mZA_BETRAG4 = value
        End Set
    End Property
    Public Property ZA_KZDATUM4() As String
        Get
            Return _mZA_KZDATUM4
        End Get
        Set(ByVal value As String)
            _mZA_KZDATUM4 = value
        End Set
    End Property
    Public Property ZA_DOKDATUM4() As String
        Get
            Return _mZA_DOKDATUM4
        End Get
        Set(ByVal value As String)
            _mZA_DOKDATUM4 = value
        End Set
    End Property
    Public Property ZA_REFERENZCODE4() As String
        Get
            Return _mZA_REFERENZCODE4
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZCODE4 = value
        End Set
    End Property
    Public Property ZA_REFERENZNR4() As String
        Get
            Return _mZA_REFERENZNR4
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZNR4 = value
        End Set
    End Property
    Public Property ZA_KZBETRAG5() As String
        Get
            Return _mZA_KZBETRAG5
        End Get
        Set(ByVal value As String)
            _mZA_KZBETRAG5 = value
        End Set
    End Property
    Public Property ZA_BETRAG5() As Double
        Get
            Return _mZA_BETRAG5
        End Get
        Set(ByVal value As Double)
            _mZA_BETRAG5 = value
        End Set
    End Property
    Public Property ZA_KZDATUM5() As String
        Get
            Return _mZA_KZDATUM5
        End Get
        Set(ByVal value As String)
            _mZA_KZDATUM5 = value
        End Set
    End Property
    Public Property ZA_DOKDATUM5() As String
        Get
            Return _mZA_DOKDATUM5
        End Get
        Set(ByVal value As String)
            _mZA_DOKDATUM5 = value
        End Set
    End Property
    Public Property ZA_REFERENZCODE5() As String
        Get
            Return _mZA_REFERENZCODE5
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZCODE5 = value
        End Set
    End Property
    Public Property ZA_REFERENZNR5() As String
        Get
            Return _mZA_REFERENZNR5
        End Get
        Set(ByVal value As String)
            _mZA_REFERENZNR5 = value
        End Set
    End Property

    Public Property ZA_Memo() As String
        Get
            Return _mZA_Memo
        End Get
        Set(ByVal value As String)
            _mZA_Memo = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the collection object itself, not a copy. Changes made through the returned
    ''' reference are seen by every record holding that same collection.
    ''' </summary>
    Public Property UserProperties() As Engine.UserDefinedFieldCollection
        Get
            ' This lazy creation also runs when a list Add reads the source's UserProperties. Even
            ' a source that never touched user fields therefore ends up sharing a new empty
            ' collection with its stored copy.
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Engine.UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Engine.UserDefinedFieldCollection)
            ' Assigning Nothing leaves the field Nothing until the next get, which then creates a
            ' fresh empty collection. Assigning another record's collection makes both records
            ' share it.
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so rec("name") reads or writes one user-defined field. It goes through the
    ''' UserProperties getter, so a record with no collection yet gets an empty one on first use.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' DBNull.Value, not Nothing, marks a name that is absent, so callers test for DBNull;
            ' an existing field returns its own Value unchanged.
            Dim value As Object = DBNull.Value
            ' Contains is checked before the indexer lookup, so an unknown name yields
            ' DBNull.Value instead of reaching the collection's indexer with a missing key.
            If Me.UserProperties.Contains(name) Then
                Dim udf As Engine.UserDefinedField = Me.UserProperties(name)
                value = udf.Value
            End If
            Return value
        End Get
        Set(ByVal value As Object)
            ' Only updates a field that already exists; assigning to an unknown name does nothing
            ' and raises no error. Fields must already be in UserProperties before they can be set
            ' this way.
            If Me.UserProperties.Contains(name) Then
                Dim udf As Engine.UserDefinedField = Me.UserProperties(name)
                udf.Value = value
            End If
        End Set
    End Property

End Class


''' <summary>
''' List whose Add is shadowed to store copies. Shadows hides rather than overrides, so calls made
''' through a List(Of EDI_ZA200) or IList reference, as well as AddRange or Insert, store the passed
''' instance itself without copying.
''' </summary>
<ComVisible(False)>
Public Class EDI_ZA200Col
    Inherits List(Of EDI_ZA200)
    ''' <summary>
    ''' Builds a new EDI_ZA200 and copies every scalar property from ZAx, so later changes to ZAx's
    ''' scalars do not reach the stored entry. ZAx is never reassigned despite ByRef, and a Nothing
    ''' ZAx throws NullReferenceException before anything is added.
    ''' </summary>
    Public Shadows Sub Add(ByRef ZAx As EDI_ZA200)
        Dim EDI_lo As New EDI_ZA200()
        EDI_lo.ZA_Belegezaehler = ZAx.ZA_Belegezaehler
        EDI_lo.ZA_Fehlernummer = ZAx.ZA_Fehlernummer
        EDI_lo.ZA_Fehlertext = ZAx.ZA_Fehlertext
        EDI_lo.ZA_DOKNAME = ZAx.ZA_DOKNAME
        EDI_lo.ZA_DOKNR = ZAx.ZA_DOKNR
        EDI_lo.ZA_DOKTYP = ZAx.ZA_DOKTYP
        EDI_lo.ZA_KZBETRAG1 = ZAx.ZA_KZBETRAG1
        EDI_lo.ZA_KZBETRAG2 = ZAx.ZA_KZBETRAG2
        EDI_lo.ZA_KZBETRAG3 = ZAx.ZA_KZBETRAG3
        EDI_lo.ZA_KZBETRAG4 = ZAx.ZA_KZBETRAG4
        EDI_lo.ZA_KZBETRAG5 = ZAx.ZA_KZBETRAG5
        EDI_lo.ZA_BETRAG1 = ZAx.ZA_BETRAG1
        EDI_lo.ZA_BETRAG2 = ZAx.ZA_BETRAG2
        EDI_lo.ZA_BETRAG3 = ZAx.ZA_BETRAG3
        EDI_lo.ZA_BETRAG4 = ZAx.ZA_BETRAG4
        EDI_lo.ZA_BETRAG5 = ZAx.ZA_BETRAG5
        EDI_lo.ZA_DOKDATUM1 = ZAx.ZA_DOKDATUM1
        EDI_lo.ZA_DOKDATUM2 = ZAx.ZA_DOKDATUM2
        EDI_lo.ZA_DOKDATUM3 = ZAx.ZA_DOKDATUM3
        EDI_lo.ZA_DOKDATUM4 = ZAx.ZA_DOKDATUM4
        EDI_lo.ZA_DOKDATUM5 = ZAx.ZA_DOKDATUM5
        EDI_lo.ZA_KZDATUM1 = ZAx.ZA_KZDATUM1
        EDI_lo.ZA_KZDATUM2 = ZAx.ZA_KZDATUM2
        EDI_lo.ZA_KZDATUM3 = ZAx.ZA_KZDATUM3
        EDI_lo.ZA_KZDATUM4 = ZAx.ZA_KZDATUM4
        EDI_lo.ZA_KZDATUM5 = ZAx.ZA_KZDATUM5
        EDI_lo.ZA_REFERENZCODE1 = ZAx.ZA_REFERENZCODE1
        EDI_lo.ZA_REFERENZCODE2 = ZAx.ZA_REFERENZCODE2
        EDI_lo.ZA_REFERENZCODE3 = ZAx.ZA_REFERENZCODE3
        EDI_lo.ZA_REFERENZCODE4 = ZAx.ZA_REFERENZCODE4
        EDI_lo.ZA_REFERENZCODE5 = ZAx.ZA_REFERENZCODE5
        EDI_lo.ZA_REFERENZNR1 = ZAx.ZA_REFERENZNR1
        EDI_lo.ZA_REFERENZNR2 = ZAx.ZA_REFERENZNR2
        EDI_lo.ZA_REFERENZNR3 = ZAx.ZA_REFERENZNR3
        EDI_lo.ZA_REFERENZNR4 = ZAx.ZA_REFERENZNR4
        EDI_lo.ZA_REFERENZNR5 = ZAx.ZA_REFERENZNR5
        ' Passes the collection reference, so the source and the stored copy share one
        ' UserDefinedFieldCollection. Setting a user field on either record after Add is seen
        ' through both.
        EDI_lo.UserProperties = ZAx.UserProperties
        EDI_lo.ZA_Memo = ZAx.ZA_Memo
        ' MyBase.Add is needed here, because calling Add unqualified would re-enter this shadowing
        ' method and recurse without end.
        MyBase.Add(EDI_lo)
    End Sub
End Class

#End Region

#Region "EDI_ZA250"
''' <summary>
''' Smaller record with a counter, ZA_Fehlernummer/ZA_Fehlertext, one ZA_Grund string and one
''' ZA_BETRAG Double. It uses the same clear, lazy user-field and indexer pattern as EDI_ZA200.
''' </summary>
<ComVisible(False)>
Public Class EDI_ZA250
    Dim _mZA_Belegezaehler As Int16
    Dim _mZA_Fehlernummer As Int32
    Dim _mZA_Fehlertext As String = String.Empty
    Dim _mZA_Grund As String = String.Empty
    Dim _mZA_BETRAG As Double
    Dim _mcolUserProperties As Engine.UserDefinedFieldCollection
    Public Sub clear()
        _mZA_Belegezaehler = 0
        _mZA_Fehlernummer = 0
        _mZA_Fehlertext = String.Empty
        _mZA_Grund = String.Empty
        _mZA_BETRAG = 0
        ' As in EDI_ZA200, a new collection is assigned, so a copy already stored by
        ' EDI_ZA250Col.Add keeps the old user fields.
        _mcolUserProperties = New Engine.UserDefinedFieldCollection
    End Sub
    Public Property ZA_Belegezaehler() As Int16
        Get
            Return _mZA_Belegezaehler
        End Get
        Set(ByVal value As Int16)
            _mZA_Belegezaehler = value
        End Set
    End Property
    Public Property ZA_Fehlernummer As Int32
        Get
            Return _mZA_Fehlernummer
        End Get
        Set(ByVal value As Int32)
            _mZA_Fehlernummer = value
        End Set
    End Property

    Public Property ZA_Fehlertext() As String
        Get
            Return _mZA_Fehlertext
        End Get
        Set(ByVal value As String)
            _mZA_Fehlertext = value
        End Set
    End Property

    Public Property ZA_Grund() As String
        Get
            Return _mZA_Grund
        End Get
        Set(ByVal value As String)
            _mZA_Grund = value
        End Set
    End Property
    Public Property ZA_BETRAG() As Double
        Get
            Return _mZA_BETRAG
        End Get
        Set(ByVal value As Double)
            _mZA_BETRAG = value
        End Set
    End Property

    ''' <summary>
    ''' The getter never returns Nothing because it creates an empty collection on demand. Giving
    ''' the setter Nothing only defers that creation to the next read.
    ''' </summary>
    Public Property UserProperties() As Engine.UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Engine.UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Engine.UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Reads return DBNull.Value for a name not in UserProperties, and writes to such a name are
    ''' dropped without error.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim value As Object = DBNull.Value
            If Me.UserProperties.Contains(name) Then
                Dim udf As Engine.UserDefinedField = Me.UserProperties(name)
                value = udf.Value
            End If
            Return value
        End Get
        Set(ByVal value As Object)
            If Me.UserProperties.Contains(name) Then
                Dim udf As Engine.UserDefinedField = Me.UserProperties(name)
                udf.Value = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' Same copy-on-Add list as EDI_ZA200Col; base-typed calls, AddRange and Insert bypass the copy.
''' </summary>
<ComVisible(False)>
Public Class EDI_ZA250Col
    Inherits List(Of EDI_ZA250)
    ''' <summary>
    ''' Copies all five scalar properties into a new EDI_ZA250. Their order does not matter because
    ''' each setter only stores its value.
    ''' </summary>
    Public Shadows Sub Add(ByRef ZAx As EDI_ZA250)
        Dim EDI_lo As New EDI_ZA250()
        EDI_lo.ZA_Belegezaehler = ZAx.ZA_Belegezaehler
        EDI_lo.ZA_Fehlernummer = ZAx.ZA_Fehlernummer
        EDI_lo.ZA_Fehlertext = ZAx.ZA_Fehlertext
        EDI_lo.ZA_BETRAG = ZAx.ZA_BETRAG
        EDI_lo.ZA_Grund = ZAx.ZA_Grund
        ' Reference assignment, so the stored copy and ZAx share one user-field collection until
        ' either is cleared or given another collection.
        EDI_lo.UserProperties = ZAx.UserProperties
        MyBase.Add(EDI_lo)
    End Sub
End Class

#End Region

#Region "EDI_ZA300"
''' <summary>
''' Record with a counter, a ZA_VERSION string, ZA_Fehlernummer/ZA_Fehlertext and three Double
''' values. It follows the same clear, lazy user-field and indexer pattern as the other two records.
''' </summary>
<ComVisible(False)>
Public Class EDI_ZA300
    Dim _mZA_Belegezaehler As Int16
    Dim _mZA_VERSION As String = String.Empty
    Dim _mZA_Fehlernummer As Int32
    Dim _mZA_Fehlertext As String = String.Empty
    ''' <summary>
    ''' ZA_Zahlbetrag, ZA_UeberwBetrag and ZA_BerichtBetrag are stored independently. No code here
    ''' derives one from the others or checks that they agree.
    ''' </summary>
    Dim _mZA_Zahlbetrag As Double
    Dim _mZA_UeberwBetrag As Double
    Dim _mZA_BerichtBetrag As Double
    Dim _mcolUserProperties As Engine.UserDefinedFieldCollection
    ''' <summary>
    ''' Resets ZA_VERSION to String.Empty along with the numbers, and replaces the user-field
    ''' collection rather than emptying it.
    ''' </summary>
    Public Sub clear()
        _mZA_Belegezaehler = 0
        _mZA_VERSION = String.Empty
        _mZA_Fehlernummer = 0
        _mZA_Fehlertext = String.Empty
        _mZA_Zahlbetrag = 0
        _mZA_UeberwBetrag = 0
        _mZA_BerichtBetrag = 0
        _mcolUserProperties = New Engine.UserDefinedFieldCollection
    End Sub
    Public Property ZA_Belegezaehler() As Int16
        Get
            Return _mZA_Belegezaehler
        End Get
        Set(ByVal value As Int16)
            _mZA_Belegezaehler = value
        End Set
    End Property
    Public Property ZA_VERSION() As String
        Get
            Return _mZA_VERSION
        End Get
        Set(ByVal value As String)
            _mZA_VERSION = value
        End Set
    End Property

    Public Property ZA_Fehlernummer As Int32
        Get
            Return _mZA_Fehlernummer
        End Get
        Set(ByVal value As Int32)
            _mZA_Fehlernummer = value
        End Set
    End Property

    Public Property ZA_Fehlertext() As String
        Get
            Return _mZA_Fehlertext
        End Get
        Set(ByVal value As String)
            _mZA_Fehlertext = value
        End Set
    End Property
    Public Property ZA_Zahlbetrag() As Double
        Get
            Return _mZA_Zahlbetrag
        End Get
        Set(ByVal value As Double)
            _mZA_Zahlbetrag = value
        End Set
    End Property
    Public Property ZA_UeberwBetrag() As Double
        Get
            Return _mZA_UeberwBetrag
        End Get
        Set(ByVal value As Double)
            _mZA_UeberwBetrag = value
        End Set
    End Property
    Public Property ZA_BerichtBetrag() As Double
        Get
            Return _mZA_BerichtBetrag
        End Get
        Set(ByVal value As Double)
            _mZA_BerichtBetrag = value
        End Set
    End Property

    ''' <summary>
    ''' Same lazy getter as the other records, so a stored copy that shares this collection sees it
    ''' created on the first read from either side.
    ''' </summary>
    Public Property UserProperties() As Engine.UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Engine.UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Engine.UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Same lookup as the other records: an unknown name gives DBNull.Value on read and is a silent
    ''' no-op on write.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim value As Object = DBNull.Value
            If Me.UserProperties.Contains(name) Then
                Dim udf As Engine.UserDefinedField = Me.UserProperties(name)
                value = udf.Value
            End If
            Return value
        End Get
        Set(ByVal value As Object)
            If Me.UserProperties.Contains(name) Then
                Dim udf As Engine.UserDefinedField = Me.UserProperties(name)
                udf.Value = value
            End If
        End Set
    End Property

End Class

''' <summary>
''' Copy-on-Add list for EDI_ZA300. Only this shadowed Add copies; other List methods store
''' instances as given.
''' </summary>
<ComVisible(False)>
Public Class EDI_ZA300Col
    Inherits List(Of EDI_ZA300)
    ''' <summary>
    ''' Copies all seven scalar properties, including ZA_VERSION, into a new EDI_ZA300 before
    ''' MyBase.Add, so the stored entry's scalars are independent of ZAx.
    ''' </summary>
    Public Shadows Sub Add(ByRef ZAx As EDI_ZA300)
        Dim EDI_lo As New EDI_ZA300()
        EDI_lo.ZA_Belegezaehler = ZAx.ZA_Belegezaehler
        EDI_lo.ZA_VERSION = ZAx.ZA_VERSION
        EDI_lo.ZA_Fehlernummer = ZAx.ZA_Fehlernummer
        EDI_lo.ZA_Fehlertext = ZAx.ZA_Fehlertext
        EDI_lo.ZA_BerichtBetrag = ZAx.ZA_BerichtBetrag
        EDI_lo.ZA_UeberwBetrag = ZAx.ZA_UeberwBetrag
        EDI_lo.ZA_Zahlbetrag = ZAx.ZA_Zahlbetrag
        ' Shares ZAx's collection by reference. A later ZAx.clear() gives ZAx a new collection and
        ' leaves this copy's collection as it was.
        EDI_lo.UserProperties = ZAx.UserProperties
        MyBase.Add(EDI_lo)
    End Sub
End Class


#End Region
