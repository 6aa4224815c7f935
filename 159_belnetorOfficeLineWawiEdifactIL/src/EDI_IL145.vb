' Holds one record with a text code and five text slots, a counter, a version and two Fehler
' fields, plus user-defined fields, and a list type that stores copies. Data flows from a
' caller-filled instance through the list's Add, which builds a new instance field by field, so
' the caller may clear and reuse its own instance. Source and copy share one user-defined field
' collection object, but clear assigns a new collection, so clearing the source afterwards leaves
' the stored copy's fields intact.
Imports System
Imports Renlarex.OfficeLine.Engine
<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL145

#Region "Felder"
    Private _mIL_Belegezaehler As Int16
    Private _mIL_VERSION As String = String.Empty
    Private _mIL_TextCode As String = String.Empty
    ''' <summary>
    ''' The five text slots are independent: nothing here limits their length or requires lower
    ''' slots to be filled first.
    ''' </summary>
    Private _mIL_Text1 As String = String.Empty
    Private _mIL_Text2 As String = String.Empty
    Private _mIL_Text3 As String = String.Empty
    Private _mIL_Text4 As String = String.Empty
    Private _mIL_Text5 As String = String.Empty
    Private _mIL_Fehlernummer As Integer
    Private _mIL_Fehlertext As String = String.Empty

    Private _mcolUserProperties As UserDefinedFieldCollection

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Matches the state after construction except for the collection: the initializers leave it
    ''' Nothing, while clear creates an empty one at once.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = 0
        _mIL_VERSION = String.Empty
        _mIL_TextCode = String.Empty
        _mIL_Text1 = String.Empty
        _mIL_Text2 = String.Empty
        _mIL_Text3 = String.Empty
        _mIL_Text4 = String.Empty
        _mIL_Text5 = String.Empty
        _mIL_Fehlernummer = 0
        _mIL_Fehlertext = String.Empty
        _mcolUserProperties = New UserDefinedFieldCollection()
    End Sub

#End Region

#Region "Eigenschaften"

    ''' <summary>
    ''' Int16 limits the counter to -32768..32767; converting a larger Integer such as 40000 to it
    ''' throws OverflowException at the caller.
    ''' </summary>
    Public Property IL_Belegezaehler() As Int16
        Get
            Return _mIL_Belegezaehler
        End Get
        Set(ByVal value As Int16)
            _mIL_Belegezaehler = value
        End Set
    End Property

    Public Property IL_VERSION() As String
        Get
            Return _mIL_VERSION
        End Get
        Set(ByVal value As String)
            _mIL_VERSION = value
        End Set
    End Property

    Public Property IL_TextCode() As String
        Get
            Return _mIL_TextCode
        End Get
        Set(ByVal value As String)
            _mIL_TextCode = value
        End Set
    End Property
    Public Property IL_Text1() As String
        Get
            Return _mIL_Text1
        End Get
        Set(ByVal value As String)
            _mIL_Text1 = value
        End Set
    End Property

    Public Property IL_Text2() As String
        Get
            Return _mIL_Text2
        End Get
        Set(ByVal value As String)
            _mIL_Text2 = value
        End Set
    End Property
    Public Property IL_Text3() As String
        Get
            Return _mIL_Text3
        End Get
        Set(ByVal value As String)
            _mIL_Text3 = value
        End Set
    End Property
    Public Property IL_Text4() As String
        Get
            Return _mIL_Text4
        End Get
        Set(ByVal value As String)
            _mIL_Text4 = value
        End Set
    End Property
    Public Property IL_Text5() As String
        Get
            Return _mIL_Text5
        End Get
        Set(ByVal value As String)
            _mIL_Text5 = value
        End Set
    End Property

    Public Property IL_Fehlernummer() As Integer
        Get
            Return _mIL_Fehlernummer
        End Get
        Set(ByVal value As Integer)
            _mIL_Fehlernummer = value
        End Set
    End Property

    Public Property IL_Fehlertext() As String
        Get
            Return _mIL_Fehlertext
        End Get
        Set(ByVal value As String)
            _mIL_Fehlertext = value
        End Set
    End Property

    ''' <summary>
    ''' The getter never returns Nothing, even after the setter was given Nothing, because it
    ''' creates an empty collection on first read; the setter stores the reference it receives, so
    ''' that collection stays shared with whoever passed it.
    ''' </summary>
    Public Property UserProperties() As UserDefinedFieldCollection
        Get

            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New UserDefinedFieldCollection()
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As UserDefinedFieldCollection)

            _mcolUserProperties = Nothing
            _mcolUserProperties = value

        End Set
    End Property

    ''' <summary>
    ''' For example, item("X") on an empty collection returns DBNull.Value rather than Nothing or an
    ''' error, and assigning item("X") changes nothing.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object

        Get
            Dim ret As Object = DBNull.Value

            If UserProperties.Contains(name) Then
                ret = UserProperties(name).Value

            End If

            Return ret
        End Get
        Set(ByVal value As Object)

            If UserProperties.Contains(name) Then
                UserProperties(name).Value = value

            End If
        End Set
    End Property

#End Region

End Class

<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL145col : Inherits List(Of EDI_IL145)


    ''' <summary>
    ''' Copies the ten scalar fields into a fresh instance, so later changes to the argument's
    ''' fields do not reach the stored item. ByRef is never used to reassign the caller's variable.
    ''' </summary>
    Public Sub Add(ByRef ILx As EDI_IL145)
        Dim ILxx As New EDI_IL145
        ILxx.IL_Belegezaehler = ILx.IL_Belegezaehler
        ILxx.IL_VERSION = ILx.IL_VERSION
        ILxx.IL_TextCode = ILx.IL_TextCode
        ILxx.IL_Text1 = ILx.IL_Text1
        ILxx.IL_Text2 = ILx.IL_Text2
        ILxx.IL_Text3 = ILx.IL_Text3
        ILxx.IL_Text4 = ILx.IL_Text4
        ILxx.IL_Text5 = ILx.IL_Text5
        ' Reading ILx.UserProperties creates a collection on the source if it had none, so both
        ' records then point at that one object.
        ILxx.UserProperties = ILx.UserProperties
        ILxx.IL_Fehlernummer = ILx.IL_Fehlernummer
        ILxx.IL_Fehlertext = ILx.IL_Fehlertext
        MyBase.Add(ILxx)
    End Sub
End Class
