' Defines three record types, each paired with a list type, that hold one set of values per record
' as strings, integers, doubles and one Short, plus a collection of user-defined fields from the
' Renlarex OfficeLine engine. A caller fills a record through its properties and passes it to the
' matching list's Add, which builds a fresh record, copies every scalar property across and
' appends that copy. The caller can then clear and refill its own record without changing what the
' list holds. The user-defined field collection is handed over by reference rather than copied, so
' a record and its list copy share it until one of them is cleared. The default indexer reads or
' writes one named user field and returns DBNull.Value for a name the collection does not contain.
Imports System.Runtime.InteropServices

''' <summary>
''' ComVisible(False) keeps this type out of the COM type library even if the assembly is
''' COM-visible. Every string field starts as String.Empty, but no setter checks its value, so a
''' caller can still store Nothing and readers cannot rely on a non-null string.
''' </summary>
<ComVisible(False)> Public Class EDI_IV120
#Region "Fields"
    Private _mIV_VERSION As String = String.Empty
    Private _mIV_ADRCode As String = String.Empty
    Private _mIV_ILN As String = String.Empty
    Private _mIV_Name1 As String = String.Empty
    Private _mIV_Name2 As String = String.Empty
    Private _mIV_Name3 As String = String.Empty

    Private _mIV_Strasse1 As String = String.Empty
    Private _mIV_Strasse2 As String = String.Empty
    Private _mIV_Strasse3 As String = String.Empty
    Private _mIV_Plz As String = String.Empty
    Private _mIV_Ort As String = String.Empty

    Private _mIV_Region As String = String.Empty
    Private _mIV_Land As String = String.Empty
    Private _mIV_Abteilung As String = String.Empty
    Private _mIV_Bearbeiter As String = String.Empty
    Private _mIV_ZUS_PARTNER_ID As String = String.Empty
    Private _mIV_INTERNE_KD_ID As String = String.Empty
    Private _mIV_INTERNE_LF_ID As String = String.Empty

    ''' <summary>
    ''' Has no initializer, so it starts at 0, the same value Clear writes back.
    ''' </summary>
    Private _mIV_Fehlernummer As Integer

    Private _mIV_KTO As String = String.Empty
    Private _mIV_UIDNR As String = String.Empty
    Private _mIV_Fehlertext As String = String.Empty

    ''' <summary>
    ''' Stays Nothing after construction until the UserProperties getter creates it on first read,
    ''' or until Clear assigns a new collection.
    ''' </summary>
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
#End Region
    ''' <summary>
    ''' Does nothing beyond the field initializers, so a new record matches a cleared one except
    ''' that its user field collection is still Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Resets every scalar to its initial value and swaps in a new empty collection instead of
    ''' emptying the old one. A copy made earlier by EDI_IV120col.Add still holds the old
    ''' collection, so clearing this record after adding it leaves the stored copy's user fields
    ''' intact.
    ''' </summary>
    Public Sub Clear()
        _mIV_VERSION = String.Empty
        _mIV_ADRCode = String.Empty
        _mIV_ILN = String.Empty
        _mIV_Name1 = String.Empty
        _mIV_Name2 = String.Empty
        _mIV_Name3 = String.Empty

        _mIV_Strasse1 = String.Empty
        _mIV_Strasse2 = String.Empty
        _mIV_Strasse3 = String.Empty
        _mIV_Plz = String.Empty
        _mIV_Ort = String.Empty

        _mIV_Region = String.Empty
        _mIV_Land = String.Empty
        _mIV_Abteilung = String.Empty
        _mIV_Bearbeiter = String.Empty
        _mIV_ZUS_PARTNER_ID = String.Empty
        _mIV_INTERNE_KD_ID = String.Empty
        _mIV_INTERNE_LF_ID = String.Empty
        _mIV_Fehlernummer = 0

        _mIV_KTO = String.Empty
        _mIV_UIDNR = String.Empty
        _mIV_Fehlertext = String.Empty
        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    End Sub
#Region "Properties"

    '----------------IV_VERSION Property------------------
    Public Property IV_VERSION() As String
        Get
            ' Assigning to the property name sets the getter's return value, the pattern every
            ' getter here uses.
            IV_VERSION = _mIV_VERSION
        End Get
        Set(ByVal value As String)
            _mIV_VERSION = value
        End Set
    End Property

    '----------------IV_ADRCode Property------------------
    Public Property IV_ADRCode() As String
        Get
            IV_ADRCode = _mIV_ADRCode
        End Get
        Set(ByVal value As String)
            _mIV_ADRCode = value
        End Set
    End Property

    '----------------IV_ILN Property------------------
    Public Property IV_ILN() As String
        Get
            IV_ILN = _mIV_ILN
        End Get
        Set(ByVal value As String)
            _mIV_ILN = value
        End Set
    End Property

    '----------------IV_Name1 Property------------------
    Public Property IV_Name1() As String
        Get
            IV_Name1 = _mIV_Name1
        End Get
        Set(ByVal value As String)
            _mIV_Name1 = value
        End Set
    End Property
    '----------------IV_Name2 Property------------------
    Public Property IV_Name2() As String
        Get
            IV_Name2 = _mIV_Name2
        End Get
        Set(ByVal value As String)
            _mIV_Name2 = value
        End Set
    End Property

    '----------------IV_Name3 Property------------------
    Public Property IV_Name3() As String
        Get
            IV_Name3 = _mIV_Name3
        End Get
        Set(ByVal value As String)
            _mIV_Name3 = value
        End Set
    End Property

    '----------------IV_Strasse1 Property------------------
    Public Property IV_Strasse1() As String
        Get
            IV_Strasse1 = _mIV_Strasse1
        End Get
        Set(ByVal value As String)
            _mIV_Strasse1 = value
        End Set
    End Property

    '----------------IV_Strasse2 Property------------------
    Public Property IV_Strasse2() As String
        Get
            IV_Strasse2 = _mIV_Strasse2
        End Get
        Set(ByVal value As String)
            _mIV_Strasse2 = value
        End Set
    End Property

    '----------------IV_Strasse3 Property------------------
    Public Property IV_Strasse3() As String
        Get
            IV_Strasse3 = _mIV_Strasse3
        End Get
        Set(ByVal value As String)
            _mIV_Strasse3 = value
        End Set
    End Property

    '----------------IV_Plz Property------------------
    Public Property IV_Plz() As String
        Get
            IV_Plz = _mIV_Plz
        End Get
        Set(ByVal value As String)
            _mIV_Plz = value
        End Set
    End Property

    '----------------IV_Ort Property------------------
    Public Property IV_Ort() As String
        Get
            IV_Ort = _mIV_Ort
        End Get
        Set(ByVal value As String)
            _mIV_Ort = value
        End Set
    End Property

    '----------------IV_Region Property------------------
    Public Property IV_Region() As String
        Get
            IV_Region = _mIV_Region
        End Get
        Set(ByVal value As String)
            _mIV_Region = value
        End Set
    End Property

    '----------------IV_Land Property------------------
    Public Property IV_Land() As String
        Get
            IV_Land = _mIV_Land
        End Get
        Set(ByVal value As String)
            _mIV_Land = value
        End Set
    End Property

    '----------------IV_Abteilung Property------------------
    Public Property IV_Abteilung() As String
        Get
            IV_Abteilung = _mIV_Abteilung
        End Get
        Set(ByVal value As String)
            _mIV_Abteilung = value
        End Set
    End Property

    '----------------IV_Bearbeiter Property------------------
    Public Property IV_Bearbeiter() As String
        Get
            IV_Bearbeiter = _mIV_Bearbeiter
        End Get
        Set(ByVal value As String)
            _mIV_Bearbeiter = value
        End Set
    End Property

    '----------------IV_ZUS_PARTNER_ID Property------------------
    Public Property IV_ZUS_PARTNER_ID() As String
        Get
            IV_ZUS_PARTNER_ID = _mIV_ZUS_PARTNER_ID
        End Get
        Set(ByVal value As String)
            _mIV_ZUS_PARTNER_ID = value
        End Set
    End Property

    '----------------IV_INTERNE_KD_ID Property------------------
    Public Property IV_INTERNE_KD_ID() As String
        Get
            IV_INTERNE_KD_ID = _mIV_INTERNE_KD_ID
        End Get
        Set(ByVal value As String)
            _mIV_INTERNE_KD_ID = value
        End Set
    End Property

    '----------------IV_INTERNE_LF_ID Property------------------
    Public Property IV_INTERNE_LF_ID() As String
        Get
            IV_INTERNE_LF_ID = _mIV_INTERNE_LF_ID
        End Get
        Set(ByVal value As String)
            _mIV_INTERNE_LF_ID = value
        End Set
    End Property


    '----------------IV_Fehlernummer Property------------------
    Public Property IV_Fehlernummer() As Integer
        Get
            IV_Fehlernummer = _mIV_Fehlernummer
        End Get
        Set(ByVal value As Integer)
            _mIV_Fehlernummer = value
        End Set
    End Property

    '----------------IV_KTO Property------------------
    Public Property IV_KTO() As String
        Get
            IV_KTO = _mIV_KTO
        End Get
        Set(ByVal value As String)
            _mIV_KTO = value
        End Set
    End Property

    '----------------IV_UIDNR Property------------------
    Public Property IV_UIDNR() As String
        Get
            IV_UIDNR = _mIV_UIDNR
        End Get
        Set(ByVal value As String)
            _mIV_UIDNR = value
        End Set
    End Property

    '----------------IV_Fehlertext Property------------------
    Public Property IV_Fehlertext() As String
        Get
            IV_Fehlertext = _mIV_Fehlertext
        End Get
        Set(ByVal value As String)
            _mIV_Fehlertext = value
        End Set
    End Property

    '----------------UserProperties Property------------------
    Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get
            ' Lazy creation means this getter never returns Nothing, even on a fresh record or
            ' after the setter stored Nothing.
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
            End If
            ' Returns the stored reference itself, so fields added or changed through the returned
            ' collection change this record directly.
            UserProperties = _mcolUserProperties
        End Get
        Set(ByVal Value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
            ' The setter keeps the caller's collection by reference with no copy; storing Nothing
            ' makes the next read create a new empty collection.
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property

    '----------------UserDefinedProperty Indexer Property------------------
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' DBNull.Value is the result whenever the name is absent, so callers get DBNull.Value
            ' rather than Nothing or an exception for an unknown name.
            UserDefinedProperty = DBNull.Value
            ' Going through Me.UserProperties instead of the field makes sure the collection
            ' exists before Contains is called.
            If Me.UserProperties.Contains(name) Then
                UserDefinedProperty = Me.UserProperties(name).Value
            End If
        End Get
        Set(ByVal value As Object)
            ' A write to a name that is not already in the collection is dropped without an error,
            ' so a field must be added to UserProperties before this indexer can store a value for
            ' it.
            If Me.UserProperties.Contains(name) Then
                Me.UserProperties(name).Value = value
            End If
        End Set
    End Property
#End Region
End Class
''' <summary>
''' List of EDI_IV120 whose Add stores a copy of the record it is given. Members inherited from
''' List, such as AddRange, Insert or a call made through a List(Of EDI_IV120) reference, bypass
''' this Add and store the caller's object itself.
''' </summary>
<ComVisible(False)> Public Class EDI_IV120col
    Inherits Generic.List(Of EDI_IV120)
    ''' <summary>
    ''' Overloads with the base signature hides List.Add only for calls made through an EDI_IV120col
    ''' reference. IVx is never reassigned, so ByRef leaves the caller's variable unchanged. A
    ''' Nothing argument throws on the first property read, before anything is appended.
    ''' </summary>
    Public Overloads Sub Add(ByRef IVx As EDI_IV120)
        ' A new record starts with default values, and each assignment below overwrites one of
        ' them.
        Dim EDI120x As New EDI_IV120
        EDI120x.IV_VERSION = IVx.IV_VERSION


        EDI120x.IV_ADRCode = IVx.IV_ADRCode
        EDI120x.IV_ILN = IVx.IV_ILN

        EDI120x.IV_Name1 = IVx.IV_Name1
        EDI120x.IV_Name2 = IVx.IV_Name2
        EDI120x.IV_Name3 = IVx.IV_Name3
        EDI120x.IV_Strasse1 = IVx.IV_Strasse1
        EDI120x.IV_Strasse2 = IVx.IV_Strasse2
        EDI120x.IV_Strasse3 = IVx.IV_Strasse3
        EDI120x.IV_Plz = IVx.IV_Plz
        EDI120x.IV_Ort = IVx.IV_Ort
        EDI120x.IV_Region = IVx.IV_Region
        EDI120x.IV_Land = IVx.IV_Land
        EDI120x.IV_Abteilung = IVx.IV_Abteilung
        EDI120x.IV_Bearbeiter = IVx.IV_Bearbeiter
        EDI120x.IV_ZUS_PARTNER_ID = IVx.IV_ZUS_PARTNER_ID
        EDI120x.IV_INTERNE_KD_ID = IVx.IV_INTERNE_KD_ID
        EDI120x.IV_INTERNE_LF_ID = IVx.IV_INTERNE_LF_ID
        ' Integer, so the assignment copies the value itself.
        EDI120x.IV_Fehlernummer = IVx.IV_Fehlernummer

        EDI120x.IV_KTO = IVx.IV_KTO
        EDI120x.IV_UIDNR = IVx.IV_UIDNR
        EDI120x.IV_Fehlertext = IVx.IV_Fehlertext
        ' Copies only the reference. If the caller then sets a user field through IVx, the stored
        ' copy sees that change too; if the caller instead runs IVx.Clear, IVx gets a new
        ' collection and the copy keeps the old one.
        EDI120x.UserProperties = IVx.UserProperties


        ' Only the copy goes into the list; the caller's record is never stored by this method.
        MyBase.Add(EDI120x)
    End Sub
End Class

''' <summary>
''' Record with the same user-field handling as EDI_IV120, but numeric quantity fields are Double
''' and the reset method is named Clear_pos.
''' </summary>
<ComVisible(False)> Public Class EDI_IV200
#Region "Fields"
    Private _mIV_VERSION As String = String.Empty
    ''' <summary>
    ''' Starts at 0 and is reset to 0 by Clear_pos.
    ''' </summary>
    Private _mIV_Pos_Nummer As Integer

    Private _mIV_U_POS_ANZEIGER As String = String.Empty
    Private _mIV_U_POS_NR As String = String.Empty
    Private _mIV_U_POS_ZUORDNUNG As String = String.Empty

    Private _mIV_EAN_NR As String = String.Empty
    Private _mIV_UPC_NR As String = String.Empty
    Private _mIV_BY_ARTIKEL_NR As String = String.Empty
    Private _mIV_SU_ARTIKEL_NR As String = String.Empty
    Private _mIV_ISBN_NR As String = String.Empty
    Private _mIV_Artikelbezeichnung1 As String = String.Empty
    Private _mIV_Artikelbezeichnung2 As String = String.Empty

    ''' <summary>
    ''' The three Double quantity fields start at 0 without initializers, and Clear_pos writes 0
    ''' back to each.
    ''' </summary>
    Private _mIV_MENGE_BESTELL As Double
    Private _mIV_MENGEN_EINHEIT As String = String.Empty

    ''' <summary>
    ''' Starts at -1 instead of 0, and Clear_pos restores -1, so a record whose value was never set
    ''' can be told apart from one that was set to 0.
    ''' </summary>
    Private _mIV_MENGEN_ART As Short = -1
    Private _mIV_MENGE_GRATIS As Double
    Private _mIV_MENGE_GELIEF As Double

    Private _mIV_MENGE_QUALIF As String = String.Empty

    Private _mIV_Fehlernummer As Integer
    Private _mIV_Fehlertext As String = String.Empty

    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
#End Region
    ''' <summary>
    ''' A new record matches the state after Clear_pos, with IV_MENGEN_ART at -1, except that the
    ''' collection stays Nothing until first read.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Callers holding an EDI_IV200 must call Clear_pos; this class has no method named Clear.
    ''' </summary>
    Public Sub Clear_pos()
        _mIV_VERSION = String.Empty
        _mIV_Pos_Nummer = 0

        _mIV_U_POS_ANZEIGER = String.Empty
        _mIV_U_POS_NR = String.Empty
        _mIV_U_POS_ZUORDNUNG = String.Empty

        _mIV_EAN_NR = String.Empty
        _mIV_UPC_NR = String.Empty
        _mIV_BY_ARTIKEL_NR = String.Empty
        _mIV_SU_ARTIKEL_NR = String.Empty
        _mIV_ISBN_NR = String.Empty
        _mIV_Artikelbezeichnung1 = String.Empty
        _mIV_Artikelbezeichnung2 = String.Empty

        _mIV_MENGE_BESTELL = 0
        _mIV_MENGEN_EINHEIT = String.Empty

        ' Must stay -1 to match the field initializer, or a cleared record would differ from a new
        ' one.
        _mIV_MENGEN_ART = -1
        _mIV_MENGE_GRATIS = 0
        _mIV_MENGE_GELIEF = 0

        _mIV_MENGE_QUALIF = String.Empty

        _mIV_Fehlernummer = 0
        _mIV_Fehlertext = String.Empty

        ' Gives this record a new collection, leaving any copy that still holds the old one
        ' unaffected.
        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    End Sub
#Region "Properties"

    '----------------IV_VERSION Property------------------
    Public Property IV_VERSION() As String
        Get
            IV_VERSION = _mIV_VERSION
        End Get
        Set(ByVal value As String)
            _mIV_VERSION = value
        End Set
    End Property

    '----------------IV_Pos_Nummer Property------------------
    Public Property IV_Pos_Nummer() As Integer
        Get
            IV_Pos_Nummer = _mIV_Pos_Nummer
        End Get
        Set(ByVal value As Integer)
            _mIV_Pos_Nummer = value
        End Set
    End Property

    '----------------IV_U_POS_ANZEIGER Property------------------
    Public Property IV_U_POS_ANZEIGER() As String
        Get
            IV_U_POS_ANZEIGER = _mIV_U_POS_ANZEIGER
        End Get
        Set(ByVal value As String)
            _mIV_U_POS_ANZEIGER = value
        End Set
    End Property

    '----------------IV_U_POS_NR Property------------------
    Public Property IV_U_POS_NR() As String
        Get
            IV_U_POS_NR = _mIV_U_POS_NR
        End Get
        Set(ByVal value As String)
            _mIV_U_POS_NR = value
        End Set
    End Property

    '----------------IV_U_POS_ZUORDNUNG Property------------------
    Public Property IV_U_POS_ZUORDNUNG() As String
        Get
            IV_U_POS_ZUORDNUNG = _mIV_U_POS_ZUORDNUNG
        End Get
        Set(ByVal value As String)
            _mIV_U_POS_ZUORDNUNG = value
        End Set
    End Property

    '----------------IV_EAN_NR Property------------------
    Public Property IV_EAN_NR() As String
        Get
            IV_EAN_NR = _mIV_EAN_NR
        End Get
        Set(ByVal value As String)
            _mIV_EAN_NR = value
        End Set
    End Property

    '----------------IV_UPC_NR Property------------------
    Public Property IV_UPC_NR() As String
        Get
            IV_UPC_NR = _mIV_UPC_NR
        End Get
        Set(ByVal value As String)
            _mIV_UPC_NR = value
        End Set
    End Property

    '----------------IV_BY_ARTIKEL_NR Property------------------
    Public Property IV_BY_ARTIKEL_NR() As String
        Get
            IV_BY_ARTIKEL_NR = _mIV_BY_ARTIKEL_NR
        End Get
        Set(ByVal value As String)
            _mIV_BY_ARTIKEL_NR = value
        End Set
    End Property

    '----------------IV_SU_ARTIKEL_NR Property------------------
    Public Property IV_SU_ARTIKEL_NR() As String
        Get
            IV_SU_ARTIKEL_NR = _mIV_SU_ARTIKEL_NR
        End Get
        Set(ByVal value As String)
            _mIV_SU_ARTIKEL_NR = value
        End Set
    End Property

    '----------------IV_ISBN_NR Property------------------
    Public Property IV_ISBN_NR() As String
        Get
            IV_ISBN_NR = _mIV_ISBN_NR
        End Get
        Set(ByVal value As String)
            _mIV_ISBN_NR = value
        End Set
    End Property

    '----------------IV_Artikelbezeichnung1 Property------------------
    Public Property IV_Artikelbezeichnung1() As String
        Get
            IV_Artikelbezeichnung1 = _mIV_Artikelbezeichnung1
        End Get
        Set(ByVal value As String)
            _mIV_Artikelbezeichnung1 = value
        End Set
    End Property

    '----------------IV_Artikelbezeichnung2 Property------------------
    Public Property IV_Artikelbezeichnung2() As String
        Get
            IV_Artikelbezeichnung2 = _mIV_Artikelbezeichnung2
        End Get
        Set(ByVal value As String)
            _mIV_Artikelbezeichnung2 = value
        End Set
    End Property

    '----------------IV_MENGE_BESTELL Property------------------
    Public Property IV_MENGE_BESTELL() As Double
        Get
            IV_MENGE_BESTELL = _mIV_MENGE_BESTELL
        End Get
        Set(ByVal value As Double)
            ' The value is stored as given, so negative or fractional quantities pass through
            ' unchanged.
            _mIV_MENGE_BESTELL = value
        End Set
    End Property
    '----------------IV_MENGEN_EINHEIT Property------------------
    Public Property IV_MENGEN_EINHEIT() As String
        Get
            IV_MENGEN_EINHEIT = _mIV_MENGEN_EINHEIT
        End Get
        Set(ByVal value As String)
            _mIV_MENGEN_EINHEIT = value
        End Set
    End Property

    '----------------IV_MENGEN_ART Property------------------
    Public Property IV_MENGEN_ART() As Short
        Get
            IV_MENGEN_ART = _mIV_MENGEN_ART
        End Get
        Set(ByVal value As Short)
            ' Short limits values to -32768 through 32767, and assigning a wider value from a
            ' caller fails at the conversion rather than here.
            _mIV_MENGEN_ART = value
        End Set
    End Property

    '----------------IV_MENGE_GRATIS Property------------------
    Public Property IV_MENGE_GRATIS() As Double
        Get
            IV_MENGE_GRATIS = _mIV_MENGE_GRATIS
        End Get
        Set(ByVal value As Double)
            _mIV_MENGE_GRATIS = value
        End Set
    End Property

    '----------------IV_MENGE_GELIEF Property------------------
    Public Property IV_MENGE_GELIEF() As Double
        Get
            IV_MENGE_GELIEF = _mIV_MENGE_GELIEF
        End Get
        Set(ByVal value As Double)
            _mIV_MENGE_GELIEF = value
        End Set
    End Property

    '----------------IV_MENGE_QUALIF Property------------------
    Public Property IV_MENGE_QUALIF() As String
        Get
            IV_MENGE_QUALIF = _mIV_MENGE_QUALIF
        End Get
        Set(ByVal value As String)
            _mIV_MENGE_QUALIF = value
        End Set
    End Property

    '----------------IV_Fehlernummer Property------------------
    Public Property IV_Fehlernummer() As Integer
        Get
            IV_Fehlernummer = _mIV_Fehlernummer
        End Get
        Set(ByVal value As Integer)
            _mIV_Fehlernummer = value
        End Set
    End Property

    '----------------IV_Fehlertext Property------------------
    Public Property IV_Fehlertext() As String
        Get
            IV_Fehlertext = _mIV_Fehlertext
        End Get
        Set(ByVal value As String)
            _mIV_Fehlertext = value
        End Set
    End Property

    '----------------UserProperties Property------------------
    Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get
            ' Creates the collection on demand, including after the setter stored Nothing.
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
            End If
            UserProperties = _mcolUserProperties
        End Get
        Set(ByVal Value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
            ' Stores the given reference, so the record shares that collection with whoever passed
            ' it in.
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property

    '----------------UserDefinedProperty Indexer Property------------------
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' Starts from DBNull.Value and replaces it only when the collection contains the name.
            UserDefinedProperty = DBNull.Value
            If Me.UserProperties.Contains(name) Then
                UserDefinedProperty = Me.UserProperties(name).Value
            End If
        End Get
        Set(ByVal value As Object)
            ' A write to an unknown name is ignored without an error.
            If Me.UserProperties.Contains(name) Then
                Me.UserProperties(name).Value = value
            End If
        End Set
    End Property
#End Region
End Class
''' <summary>
''' List of EDI_IV200 whose Add overload stores copies; inherited insertion members store the
''' original objects.
''' </summary>
<ComVisible(False)> Public Class EDI_IV200Col
    Inherits Generic.List(Of EDI_IV200)
    ''' <summary>
    ''' Copies each scalar from IVx into a new record; IVx must not be Nothing, since reading its
    ''' first property would throw before anything is appended.
    ''' </summary>
    Public Overloads Sub Add(ByRef IVx As EDI_IV200)
        Dim EDI200x As New EDI_IV200
        EDI200x.IV_VERSION = IVx.IV_VERSION
        EDI200x.IV_Pos_Nummer = IVx.IV_Pos_Nummer

        EDI200x.IV_U_POS_ANZEIGER = IVx.IV_U_POS_ANZEIGER
        EDI200x.IV_U_POS_NR = IVx.IV_U_POS_NR
        EDI200x.IV_U_POS_ZUORDNUNG = IVx.IV_U_POS_ZUORDNUNG

        EDI200x.IV_EAN_NR = IVx.IV_EAN_NR
        EDI200x.IV_UPC_NR = IVx.IV_UPC_NR
        EDI200x.IV_BY_ARTIKEL_NR = IVx.IV_BY_ARTIKEL_NR
        EDI200x.IV_SU_ARTIKEL_NR = IVx.IV_SU_ARTIKEL_NR
        EDI200x.IV_ISBN_NR = IVx.IV_ISBN_NR
        EDI200x.IV_Artikelbezeichnung1 = IVx.IV_Artikelbezeichnung1
        EDI200x.IV_Artikelbezeichnung2 = IVx.IV_Artikelbezeichnung2

        EDI200x.IV_MENGE_BESTELL = IVx.IV_MENGE_BESTELL
        EDI200x.IV_MENGEN_EINHEIT = IVx.IV_MENGEN_EINHEIT

        ' Copying -1 keeps a never-set value as -1 in the stored record.
        EDI200x.IV_MENGEN_ART = IVx.IV_MENGEN_ART
        EDI200x.IV_MENGE_GRATIS = IVx.IV_MENGE_GRATIS
        EDI200x.IV_MENGE_GELIEF = IVx.IV_MENGE_GELIEF

        EDI200x.IV_MENGE_QUALIF = IVx.IV_MENGE_QUALIF

        EDI200x.IV_Fehlernummer = IVx.IV_Fehlernummer
        EDI200x.IV_Fehlertext = IVx.IV_Fehlertext
        ' Shares the collection by reference, so later user-field changes through IVx also show in
        ' the stored copy until IVx.Clear_pos gives IVx a new collection.
        EDI200x.UserProperties = IVx.UserProperties


        ' Appends the copy; the caller's record stays outside the list and can be reset for the
        ' next entry.
        MyBase.Add(EDI200x)
    End Sub
End Class
''' <summary>
''' Smaller record of string fields, two Integers and user-defined fields, with the same lazy
''' collection and indexer behaviour as the other two records.
''' </summary>
<ComVisible(False)> Public Class EDI_IV225
#Region "Fields"
    Private _mIV_VERSION As String = String.Empty
    Private _mIV_MENGEN_QUALI As String = String.Empty
    ''' <summary>
    ''' String here, unlike the Double quantities in EDI_IV200, so the text is kept exactly as
    ''' stored and nothing parses or checks it.
    ''' </summary>
    Private _mIV_MENGE As String = String.Empty
    Private _mIV_ME As String = String.Empty
    Private _mIV_EAN_NR As String = String.Empty
    ''' <summary>
    ''' The two Integer fields start at 0, the value Clear also writes.
    ''' </summary>
    Private _mIV_Pos_Nummer As Integer
    Private _mIV_Fehlernummer As Integer
    Private _mIV_Fehlertext As String = String.Empty
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
#End Region
    ''' <summary>
    ''' A new record equals a cleared one except that the collection is still Nothing until the
    ''' first read of UserProperties.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Resets the same fields in a different order from their declaration, which has no effect
    ''' because each assignment is independent.
    ''' </summary>
    Public Sub Clear()
        _mIV_VERSION = String.Empty
        _mIV_MENGEN_QUALI = String.Empty
        _mIV_MENGE = String.Empty
        _mIV_ME = String.Empty
        _mIV_Pos_Nummer = 0
        _mIV_EAN_NR = String.Empty
        _mIV_Fehlernummer = 0
        _mIV_Fehlertext = String.Empty
        ' Replaces rather than empties the collection, so a copy already stored by
        ' EDI_IV225col.Add keeps its user fields.
        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
    End Sub
#Region "Properties"

    '----------------IV_VERSION Property------------------
    Public Property IV_VERSION() As String
        Get
            IV_VERSION = _mIV_VERSION
        End Get
        Set(ByVal value As String)
            _mIV_VERSION = value
        End Set
    End Property

    '----------------IV_MENGEN_QUALI Property------------------
    Public Property IV_MENGEN_QUALI() As String
        Get
            IV_MENGEN_QUALI = _mIV_MENGEN_QUALI
        End Get
        Set(ByVal value As String)
            _mIV_MENGEN_QUALI = value
        End Set
    End Property

    '----------------IV_MENGE Property------------------
    Public Property IV_MENGE() As String
        Get
            IV_MENGE = _mIV_MENGE
        End Get
        Set(ByVal value As String)
            _mIV_MENGE = value
        End Set
    End Property

    '----------------IV_ME Property------------------
    Public Property IV_ME() As String
        Get
            IV_ME = _mIV_ME
        End Get
        Set(ByVal value As String)
            _mIV_ME = value
        End Set
    End Property

    '----------------IV_EAN_NR Property------------------
    Public Property IV_EAN_NR() As String
        Get
            IV_EAN_NR = _mIV_EAN_NR
        End Get
        Set(ByVal value As String)
            _mIV_EAN_NR = value
        End Set
    End Property


    '----------------IV_Pos_Nummer Property------------------
    Public Property IV_Pos_Nummer() As Integer
        Get
            IV_Pos_Nummer = _mIV_Pos_Nummer
        End Get
        Set(ByVal value As Integer)
            _mIV_Pos_Nummer = value
        End Set
    End Property

    '----------------IV_Fehlernummer Property------------------
    Public Property IV_Fehlernummer() As Integer
        Get
            IV_Fehlernummer = _mIV_Fehlernummer
        End Get
        Set(ByVal value As Integer)
            _mIV_Fehlernummer = value
        End Set
    End Property

    '----------------IV_Fehlertext Property------------------
    Public Property IV_Fehlertext() As String
        Get
            IV_Fehlertext = _mIV_Fehlertext
        End Get
        Set(ByVal value As String)
            _mIV_Fehlertext = value
        End Set
    End Property

    '----------------UserProperties Property------------------
    Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get
            ' Ensures a collection exists before it is returned, so callers can use the result
            ' without a Nothing check.
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
            End If
            UserProperties = _mcolUserProperties
        End Get
        Set(ByVal Value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
            ' No copy is made; the record uses the caller's collection object from here on.
            _mcolUserProperties = Nothing
            _mcolUserProperties = Value
        End Set
    End Property

    '----------------UserDefinedProperty Indexer Property------------------
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' An absent name yields DBNull.Value, so callers should compare against DBNull.Value
            ' rather than Nothing.
            UserDefinedProperty = DBNull.Value
            If Me.UserProperties.Contains(name) Then
                UserDefinedProperty = Me.UserProperties(name).Value
            End If
        End Get
        Set(ByVal value As Object)
            ' Writes only to fields that already exist in the collection and silently ignores all
            ' other names.
            If Me.UserProperties.Contains(name) Then
                Me.UserProperties(name).Value = value
            End If
        End Set
    End Property
#End Region
End Class
''' <summary>
''' List of EDI_IV225 whose Add overload appends a copy instead of the given record.
''' </summary>
<ComVisible(False)> Public Class EDI_IV225col
    Inherits Generic.List(Of EDI_IV225)
    ''' <summary>
    ''' Builds a new record from IVx's values and appends it; a Nothing argument throws on the first
    ''' property read.
    ''' </summary>
    Public Overloads Sub Add(ByRef IVx As EDI_IV225)
        Dim EDI225x As New EDI_IV225
        EDI225x.IV_VERSION = IVx.IV_VERSION
        EDI225x.IV_MENGEN_QUALI = IVx.IV_MENGEN_QUALI
        EDI225x.IV_MENGE = IVx.IV_MENGE
        EDI225x.IV_ME = IVx.IV_ME
        EDI225x.IV_Fehlernummer = IVx.IV_Fehlernummer
        ' The copy order differs from the field order, but since each property is independent the
        ' result is the same.
        EDI225x.IV_Pos_Nummer = IVx.IV_Pos_Nummer
        EDI225x.IV_EAN_NR = IVx.IV_EAN_NR
        EDI225x.IV_Fehlertext = IVx.IV_Fehlertext
        ' Passes the same collection object to the copy, so both records read and write one shared
        ' set of user fields.
        EDI225x.UserProperties = IVx.UserProperties
        ' Only the new record is stored, so the caller's record can be cleared and reused
        ' afterwards.
        MyBase.Add(EDI225x)
    End Sub
End Class
