' Four EDI record types (EDI_IL210, EDI_IL220, EDI_IL240, EDI_IL300) are each paired with a list
' class named with a Col suffix. Every record is a plain property bag: typed values, an error
' number and text, and a collection of user-defined fields reached by name through a default
' indexed property. Records do no parsing or validation, and each setter stores its value as
' given. Each list's Add overload stores a new record with the scalar values copied, but the copy
' shares the source's user-defined field collection. Calling clear on a record swaps in a fresh
' collection, which separates that record from any copies that share its old one.
Imports System.Runtime.InteropServices
Imports System.Collections.Generic
Imports Renlarex.OfficeLine.Engine.DAL
Imports Renlarex.OfficeLine.Engine

#Region "IL Manieren "

''' <summary>
''' Holds hierarchy IDs, a version, a date, a reference code and number, and an error number and
''' text. The date is kept as raw text and is never parsed or checked.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL210
    ''' <summary>
    ''' This is a Short, so it holds -32768 to 32767. A caller value outside that range fails when
    ''' it is converted to Short, before the setter runs.
    ''' </summary>
    Dim _mIL_Belegezaehler As Short
    ''' <summary>
    ''' String fields start as String.Empty, so a new record returns empty text rather than Nothing.
    ''' The setters accept Nothing, and after that the getters return Nothing.
    ''' </summary>
    Dim _mIL_HierarchieID As String = String.Empty
    Dim _mIL_HierarchieStammID As String = String.Empty
    Dim _mIL_VERSION As String = String.Empty
    Dim _mIL_Datum As String = String.Empty
    Dim _mIL_ReferenzCode As String = String.Empty
    Dim _mIL_Referenznummer As String = String.Empty
    ''' <summary>
    ''' The error fields start at 0 and empty. In this class they change only through their setters
    ''' or clear.
    ''' </summary>
    Dim _mIL_Fehlernummer As Integer
    Dim _mIL_Fehlertext As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing. It is created on the first read of UserProperties, or by clear.
    ''' </summary>
    Dim _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Assigning Nothing to the Short and Integer fields sets them to 0, their default value. The
    ''' string fields go back to String.Empty.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = Nothing
        _mIL_HierarchieID = String.Empty
        _mIL_HierarchieStammID = String.Empty
        _mIL_VERSION = String.Empty
        _mIL_Datum = String.Empty
        _mIL_ReferenzCode = String.Empty
        _mIL_Referenznummer = String.Empty

        _mIL_Fehlernummer = Nothing
        _mIL_Fehlertext = String.Empty

        ' A new collection is assigned instead of emptying the current one. Any list copy that
        ' shares the old collection keeps its fields, and only this record starts with an empty
        ' set.
        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

    Property IL_Belegezaehler() As Short
        Get
            Return _mIL_Belegezaehler
        End Get
        Set(ByVal Value As Short)
            _mIL_Belegezaehler = Value
        End Set
    End Property

    Property IL_HierarchieID() As String
        Get
            Return _mIL_HierarchieID
        End Get
        Set(ByVal Value As String)
            _mIL_HierarchieID = Value
        End Set
    End Property

    Property IL_HierarchieStammID() As String
        Get
            Return _mIL_HierarchieStammID
        End Get
        Set(ByVal Value As String)
            _mIL_HierarchieStammID = Value
        End Set
    End Property

    Property IL_VERSION() As String
        Get
            Return _mIL_VERSION
        End Get
        Set(ByVal Value As String)
            _mIL_VERSION = Value
        End Set
    End Property

    Property IL_Datum() As String
        Get
            Return _mIL_Datum
        End Get
        Set(ByVal Value As String)
            _mIL_Datum = Value
        End Set
    End Property

    Property IL_ReferenzCode() As String
        Get
            Return _mIL_ReferenzCode
        End Get
        Set(ByVal Value As String)
            _mIL_ReferenzCode = Value
        End Set
    End Property

    Property IL_Referenznummer() As String
        Get
            Return _mIL_Referenznummer
        End Get
        Set(ByVal Value As String)
            _mIL_Referenznummer = Value
        End Set
    End Property

    Property IL_Fehlernummer() As Integer
        Get
            Return _mIL_Fehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mIL_Fehlernummer = Value
        End Set
    End Property

    Property IL_Fehlertext() As String
        Get
            Return _mIL_Fehlertext
        End Get
        Set(ByVal Value As String)
            _mIL_Fehlertext = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter creates the collection on first use, so callers never receive Nothing from it.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As UserDefinedFieldCollection)
            ' Only value remains stored, and it is the caller's own reference, not a copy. Passing
            ' Nothing is allowed: the next read then builds a fresh empty collection.
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Gives by-name access to the user-defined fields, as in record("Name"). The lookup goes
    ''' through UserProperties, so it also creates the collection if it is missing.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            ' DBNull.Value is the result when the name is missing. A field whose stored value is
            ' DBNull gives the same result, so a read cannot tell the two cases apart.
            Dim retVal As Object = DBNull.Value
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                retVal = prop.Value
            End If
            Return retVal
        End Get
        Set(ByVal value As Object)
            ' Only fields that already exist can be updated. An unknown name is ignored without
            ' error, so a field must first be added to the collection through UserProperties.
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                prop.Value = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' A list of EDI_IL210 records. Its Add overload stores a new record copied from the argument
''' instead of the argument itself.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL210Col
    Inherits Generic.List(Of EDI_IL210)
    ''' <summary>
    ''' If ILx is Nothing, a NullReferenceException is raised at the first property read. ILx is
    ''' passed ByRef but never reassigned, so the caller's variable stays unchanged.
    ''' </summary>
    Overloads Sub Add(ByRef ILx As EDI_IL210)
        Dim objectIL200 As EDI_IL210
        objectIL200 = New EDI_IL210
        objectIL200.IL_Belegezaehler = ILx.IL_Belegezaehler
        objectIL200.IL_HierarchieID = ILx.IL_HierarchieID
        objectIL200.IL_HierarchieStammID = ILx.IL_HierarchieStammID
        objectIL200.IL_VERSION = ILx.IL_VERSION
        objectIL200.IL_Datum = ILx.IL_Datum
        objectIL200.IL_ReferenzCode = ILx.IL_ReferenzCode
        objectIL200.IL_Referenznummer = ILx.IL_Referenznummer
        objectIL200.IL_Fehlernummer = ILx.IL_Fehlernummer
        objectIL200.IL_Fehlertext = ILx.IL_Fehlertext
        ' Only the reference is copied. Reading ILx.UserProperties first creates a collection on
        ' the source if it has none, so source and copy then share one collection. Edits to user
        ' fields made through either record show up in both, until clear is called on one of them.
        objectIL200.UserProperties = ILx.UserProperties
        ' Only this Add overload copies. Other List members that are not overridden here, such as
        ' Insert, AddRange and the item setter, store the given instance itself.
        MyBase.Add(objectIL200)
    End Sub
End Class

''' <summary>
''' Uses the same pattern as EDI_IL210, but with five free-text slots instead of date and reference
''' values.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL220
    Dim _mIL_Belegezaehler As Short
    Dim _mIL_HierarchieID As String = String.Empty
    Dim _mIL_HierarchieStammID As String = String.Empty
    Dim _mIL_VERSION As String = String.Empty
    ''' <summary>
    ''' The five text fields are independent. No length limit is applied, and they are never joined
    ''' or split.
    ''' </summary>
    Dim _mIL_Text1 As String = String.Empty
    Dim _mIL_Text2 As String = String.Empty
    Dim _mIL_Text3 As String = String.Empty
    Dim _mIL_Text4 As String = String.Empty
    Dim _mIL_Text5 As String = String.Empty
    Dim _mIL_Fehlernummer As Integer
    Dim _mIL_Fehlertext As String = String.Empty
    Dim _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Clearing sets the Short and Integer fields to 0 and all text to String.Empty, and it swaps
    ''' in a new collection, just as in EDI_IL210.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = Nothing
        _mIL_HierarchieID = String.Empty
        _mIL_HierarchieStammID = String.Empty
        _mIL_VERSION = String.Empty
        _mIL_Text1 = String.Empty
        _mIL_Text2 = String.Empty
        _mIL_Text3 = String.Empty
        _mIL_Text4 = String.Empty
        _mIL_Text5 = String.Empty

        _mIL_Fehlernummer = Nothing
        _mIL_Fehlertext = String.Empty

        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

    Property IL_Belegezaehler() As Short
        Get
            Return _mIL_Belegezaehler
        End Get
        Set(ByVal Value As Short)
            _mIL_Belegezaehler = Value
        End Set
    End Property

    Property IL_HierarchieID() As String
        Get
            Return _mIL_HierarchieID
        End Get
        Set(ByVal Value As String)
            _mIL_HierarchieID = Value
        End Set
    End Property

    Property IL_HierarchieStammID() As String
        Get
            Return _mIL_HierarchieStammID
        End Get
        Set(ByVal Value As String)
            _mIL_HierarchieStammID = Value
        End Set
    End Property

    Property IL_VERSION() As String
        Get
            Return _mIL_VERSION
        End Get
        Set(ByVal Value As String)
            _mIL_VERSION = Value
        End Set
    End Property

    Property IL_Text1() As String
        Get
            Return _mIL_Text1
        End Get
        Set(ByVal Value As String)
            _mIL_Text1 = Value
        End Set
    End Property

    Property IL_Text2() As String
        Get
            Return _mIL_Text2
        End Get
        Set(ByVal Value As String)
            _mIL_Text2 = Value
        End Set
    End Property

    Property IL_Text3() As String
        Get
            Return _mIL_Text3
        End Get
        Set(ByVal Value As String)
            _mIL_Text3 = Value
        End Set
    End Property

    Property IL_Text4() As String
        Get
            Return _mIL_Text4
        End Get
        Set(ByVal Value As String)
            _mIL_Text4 = Value
        End Set
    End Property

    Property IL_Text5() As String
        Get
            Return _mIL_Text5
        End Get
        Set(ByVal Value As String)
            _mIL_Text5 = Value
        End Set
    End Property

    Property IL_Fehlernummer() As Integer
        Get
            Return _mIL_Fehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mIL_Fehlernummer = Value
        End Set
    End Property

    Property IL_Fehlertext() As String
        Get
            Return _mIL_Fehlertext
        End Get
        Set(ByVal Value As String)
            _mIL_Fehlertext = Value
        End Set
    End Property

    ''' <summary>
    ''' The collection is created on first read. The setter stores the caller's reference, and
    ''' Nothing there is replaced by a fresh collection on the next read.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Example: with no field named Foo, record("Foo") returns DBNull.Value. Assigning
    ''' record("Foo") = 5 leaves the collection unchanged, so a later read still returns
    ''' DBNull.Value.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim retVal As Object = DBNull.Value
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                retVal = prop.Value
            End If
            Return retVal
        End Get
        Set(ByVal value As Object)
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                prop.Value = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' A list of EDI_IL220 records. Its Add overload stores a copy of each record added.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL220Col
    Inherits Generic.List(Of EDI_IL220)
    ''' <summary>
    ''' If ILx is Nothing, the first property read raises a NullReferenceException. Each of the five
    ''' text slots is copied by reference, and since strings are immutable this behaves like a copy.
    ''' </summary>
    Overloads Sub Add(ByRef ILx As EDI_IL220)
        Dim objectIL220 As EDI_IL220
        objectIL220 = New EDI_IL220
        objectIL220.IL_Belegezaehler = ILx.IL_Belegezaehler
        objectIL220.IL_HierarchieID = ILx.IL_HierarchieID
        objectIL220.IL_HierarchieStammID = ILx.IL_HierarchieStammID
        objectIL220.IL_VERSION = ILx.IL_VERSION
        objectIL220.IL_Text1 = ILx.IL_Text1
        objectIL220.IL_Text2 = ILx.IL_Text2
        objectIL220.IL_Text3 = ILx.IL_Text3
        objectIL220.IL_Text4 = ILx.IL_Text4
        objectIL220.IL_Text5 = ILx.IL_Text5
        objectIL220.IL_Fehlernummer = ILx.IL_Fehlernummer
        objectIL220.IL_Fehlertext = ILx.IL_Fehlertext
        ' The copy shares the source's user-defined field collection, so a field changed through
        ' one record is seen by the other.
        objectIL220.UserProperties = ILx.UserProperties
        MyBase.Add(objectIL220)
    End Sub
End Class

''' <summary>
''' Holds a delivery date and a delivery address split into three name lines, three street lines,
''' place, postal code and country. Unlike EDI_IL210 and EDI_IL220, it has no hierarchy IDs.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL240
    Dim _mIL_Belegezaehler As Short
    Dim _mIL_VERSION As String = String.Empty
    ''' <summary>
    ''' The delivery date is stored as text, exactly as given, and is never converted to a date.
    ''' </summary>
    Dim _mIL_Liefertermin As String = String.Empty
    Dim _mIL_LieferanschriftName1 As String = String.Empty
    Dim _mIL_LieferanschriftName2 As String = String.Empty
    Dim _mIL_LieferanschriftName3 As String = String.Empty
    Dim _mIL_LieferanschriftStrasse1 As String = String.Empty
    Dim _mIL_LieferanschriftStrasse2 As String = String.Empty
    Dim _mIL_LieferanschriftStrasse3 As String = String.Empty
    Dim _mIL_LieferanschriftOrt As String = String.Empty
    ''' <summary>
    ''' The postal code is a string, so the exact text is kept, including leading zeros and letters.
    ''' </summary>
    Dim _mIL_LieferanschriftPlz As String = String.Empty
    Dim _mIL_LieferanschriftLand As String = String.Empty
    Dim _mIL_Fehlernummer As Integer
    Dim _mIL_Fehlertext As String = String.Empty
    Dim _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Clearing resets every address line to String.Empty and the counter and error number to 0,
    ''' and it installs a new user field collection.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = Nothing
        _mIL_VERSION = String.Empty
        _mIL_Liefertermin = String.Empty
        _mIL_LieferanschriftName1 = String.Empty
        _mIL_LieferanschriftName2 = String.Empty
        _mIL_LieferanschriftName3 = String.Empty
        _mIL_LieferanschriftStrasse1 = String.Empty
        _mIL_LieferanschriftStrasse2 = String.Empty
        _mIL_LieferanschriftStrasse3 = String.Empty
        _mIL_LieferanschriftOrt = String.Empty
        _mIL_LieferanschriftPlz = String.Empty
        _mIL_LieferanschriftLand = String.Empty

        _mIL_Fehlernummer = Nothing
        _mIL_Fehlertext = String.Empty

        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

    Property IL_Belegezaehler() As Short
        Get
            Return _mIL_Belegezaehler
        End Get
        Set(ByVal Value As Short)
            _mIL_Belegezaehler = Value
        End Set
    End Property

    Property IL_VERSION() As String
        Get
            Return _mIL_VERSION
        End Get
        Set(ByVal Value As String)
            _mIL_VERSION = Value
        End Set
    End Property

    Property IL_Liefertermin() As String
        Get
            Return _mIL_Liefertermin
        End Get
        Set(ByVal Value As String)
            _mIL_Liefertermin = Value
        End Set
    End Property

    Property IL_LieferanschriftName1() As String
        Get
            Return _mIL_LieferanschriftName1
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftName1 = Value
        End Set
    End Property

    Property IL_LieferanschriftName2() As String
        Get
            Return _mIL_LieferanschriftName2
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftName2 = Value
        End Set
    End Property

    Property IL_LieferanschriftName3() As String
        Get
            Return _mIL_LieferanschriftName3
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftName3 = Value
        End Set
    End Property

    Property IL_LieferanschriftStrasse1() As String
        Get
            Return _mIL_LieferanschriftStrasse1
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftStrasse1 = Value
        End Set
    End Property

    Property IL_LieferanschriftStrasse2() As String
        Get
            Return _mIL_LieferanschriftStrasse2
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftStrasse2 = Value
        End Set
    End Property

    Property IL_LieferanschriftStrasse3() As String
        Get
            Return _mIL_LieferanschriftStrasse3
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftStrasse3 = Value
        End Set
    End Property

    Property IL_LieferanschriftOrt() As String
        Get
            Return _mIL_LieferanschriftOrt
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftOrt = Value
        End Set
    End Property

    Property IL_LieferanschriftPlz() As String
        Get
            Return _mIL_LieferanschriftPlz
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftPlz = Value
        End Set
    End Property

    Property IL_LieferanschriftLand() As String
        Get
            Return _mIL_LieferanschriftLand
        End Get
        Set(ByVal Value As String)
            _mIL_LieferanschriftLand = Value
        End Set
    End Property

    Property IL_Fehlernummer() As Integer
        Get
            Return _mIL_Fehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mIL_Fehlernummer = Value
        End Set
    End Property

    Property IL_Fehlertext() As String
        Get
            Return _mIL_Fehlertext
        End Get
        Set(ByVal Value As String)
            _mIL_Fehlertext = Value
        End Set
    End Property

    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' Reads return DBNull.Value for unknown names, and writes to unknown names are ignored.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim retVal As Object = DBNull.Value
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                retVal = prop.Value
            End If
            Return retVal
        End Get
        Set(ByVal value As Object)
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                prop.Value = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' A list of EDI_IL240 records. Its Add overload stores a copy with every address field carried
''' over.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL240Col
    Inherits Generic.List(Of EDI_IL240)
    ''' <summary>
    ''' The copy order differs from the declaration order, but every property is set. Because each
    ''' setter only stores its own field, the order has no effect on the result.
    ''' </summary>
    Overloads Sub Add(ByRef ILx As EDI_IL240)
        Dim objectIL240 As EDI_IL240
        objectIL240 = New EDI_IL240
        objectIL240.IL_Belegezaehler = ILx.IL_Belegezaehler
        objectIL240.IL_VERSION = ILx.IL_VERSION
        objectIL240.IL_LieferanschriftLand = ILx.IL_LieferanschriftLand
        objectIL240.IL_LieferanschriftName1 = ILx.IL_LieferanschriftName1
        objectIL240.IL_LieferanschriftName2 = ILx.IL_LieferanschriftName2
        objectIL240.IL_LieferanschriftName3 = ILx.IL_LieferanschriftName3
        objectIL240.IL_LieferanschriftOrt = ILx.IL_LieferanschriftOrt
        objectIL240.IL_LieferanschriftPlz = ILx.IL_LieferanschriftPlz
        objectIL240.IL_LieferanschriftStrasse1 = ILx.IL_LieferanschriftStrasse1
        objectIL240.IL_LieferanschriftStrasse2 = ILx.IL_LieferanschriftStrasse2
        objectIL240.IL_LieferanschriftStrasse3 = ILx.IL_LieferanschriftStrasse3
        objectIL240.IL_Liefertermin = ILx.IL_Liefertermin
        ' The copy shares the source's user-defined fields, even though the user field collection
        ' is copied before the error fields.
        objectIL240.UserProperties = ILx.UserProperties
        objectIL240.IL_Fehlernummer = ILx.IL_Fehlernummer
        objectIL240.IL_Fehlertext = ILx.IL_Fehlertext
        MyBase.Add(objectIL240)
    End Sub
End Class

''' <summary>
''' Holds a gross weight with a separate unit string, plus a count. The weight is never converted
''' between units.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL300
    Dim _mIL_Belegezaehler As Short
    Dim _mIL_VERSION As String = String.Empty
    ''' <summary>
    ''' A Double that clear sets to 0.0. The unit in IL_BruttogewichtEinheit is free text that is
    ''' stored alongside it, not checked.
    ''' </summary>
    Dim _mIL_Bruttogewicht As Double
    Dim _mIL_BruttogewichtEinheit As String = String.Empty
    ''' <summary>
    ''' The position count is never computed from any list. It is whatever value the caller assigns.
    ''' </summary>
    Dim _mIL_AnzahlPositionen As Integer
    Dim _mIL_Fehlernummer As Integer
    Dim _mIL_Fehlertext As String = String.Empty
    Dim _mcolUserProperties As UserDefinedFieldCollection

    ''' <summary>
    ''' Assigning Nothing to the Double and Integer fields stores 0. This means a cleared weight of
    ''' 0.0 cannot be told apart from a real zero weight.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = Nothing
        _mIL_VERSION = String.Empty

        _mIL_Bruttogewicht = Nothing
        _mIL_BruttogewichtEinheit = String.Empty
        _mIL_AnzahlPositionen = Nothing

        _mIL_Fehlernummer = Nothing
        _mIL_Fehlertext = String.Empty

        _mcolUserProperties = New UserDefinedFieldCollection
    End Sub

    Property IL_Belegezaehler() As Short
        Get
            Return _mIL_Belegezaehler
        End Get
        Set(ByVal Value As Short)
            _mIL_Belegezaehler = Value
        End Set
    End Property

    Property IL_VERSION() As String
        Get
            Return _mIL_VERSION
        End Get
        Set(ByVal Value As String)
            _mIL_VERSION = Value
        End Set
    End Property

    Property IL_Bruttogewicht() As Double
        Get
            Return _mIL_Bruttogewicht
        End Get
        Set(ByVal Value As Double)
            _mIL_Bruttogewicht = Value
        End Set
    End Property

    Property IL_BruttogewichtEinheit() As String
        Get
            Return _mIL_BruttogewichtEinheit
        End Get
        Set(ByVal Value As String)
            _mIL_BruttogewichtEinheit = Value
        End Set
    End Property

    Property IL_AnzahlPositionen() As Integer
        Get
            Return _mIL_AnzahlPositionen
        End Get
        Set(ByVal Value As Integer)
            _mIL_AnzahlPositionen = Value
        End Set
    End Property

    Property IL_Fehlernummer() As Integer
        Get
            Return _mIL_Fehlernummer
        End Get
        Set(ByVal Value As Integer)
            _mIL_Fehlernummer = Value
        End Set
    End Property

    Property IL_Fehlertext() As String
        Get
            Return _mIL_Fehlertext
        End Get
        Set(ByVal Value As String)
            _mIL_Fehlertext = Value
        End Set
    End Property

    ''' <summary>
    ''' This lazily created collection is the one that the EDI_IL300Col copies share.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As UserDefinedFieldCollection)
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' The same lookup rules apply here: unknown names read as DBNull.Value, and assignments to
    ''' them are dropped.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim retVal As Object = DBNull.Value
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                retVal = prop.Value
            End If
            Return retVal
        End Get
        Set(ByVal value As Object)
            If UserProperties.Contains(name) Then
                Dim prop As UserDefinedField = UserProperties.Item(name)
                prop.Value = value
            End If
        End Set
    End Property
End Class

''' <summary>
''' A list of EDI_IL300 records. Its Add overload stores copies.
''' </summary>
<ComVisibleAttribute(False)> _
Public Class EDI_IL300Col
    Inherits Generic.List(Of EDI_IL300)
    ''' <summary>
    ''' Raises a NullReferenceException if ILx is Nothing. The weight and count are value types, so
    ''' the copy holds independent values.
    ''' </summary>
    Overloads Sub Add(ByRef ILx As EDI_IL300)
        Dim objectIL300 As EDI_IL300
        objectIL300 = New EDI_IL300
        objectIL300.IL_Belegezaehler = ILx.IL_Belegezaehler
        objectIL300.IL_VERSION = ILx.IL_VERSION
        objectIL300.IL_AnzahlPositionen = ILx.IL_AnzahlPositionen
        objectIL300.IL_Bruttogewicht = ILx.IL_Bruttogewicht
        objectIL300.IL_BruttogewichtEinheit = ILx.IL_BruttogewichtEinheit
        objectIL300.IL_Fehlernummer = ILx.IL_Fehlernummer
        objectIL300.IL_Fehlertext = ILx.IL_Fehlertext
        ' After this line, the source and the stored copy refer to the same user-defined field
        ' collection.
        objectIL300.UserProperties = ILx.UserProperties
        MyBase.Add(objectIL300)
    End Sub
End Class
#End Region
