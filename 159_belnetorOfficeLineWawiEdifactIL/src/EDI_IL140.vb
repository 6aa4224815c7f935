' Holds one record as typed fields plus a lazily created collection of user-defined fields, and a
' list type that stores copies of such records. A caller fills one instance, passes it to the
' list's Add, and can then call clear and refill the same instance for the next record, because
' the list keeps its own object. The copy shares the user-defined field collection with the
' source; clear breaks that link by giving the source a new collection instead of emptying the
' shared one.
Imports System
Imports Renlarex.OfficeLine.Engine
<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL140

#Region "Felder"
    Private _mIL_Belegezaehler As Int16
    Private _mIL_VERSION As String = String.Empty
    Private _mIL_Transportart As String = String.Empty
    Private _mIL_Frachtfuehrer As String = String.Empty
    Private _mIL_Fehlernummer As Integer
    Private _mIL_Fehlertext As String = String.Empty

    ''' <summary>
    ''' Stays Nothing until the UserProperties getter or clear creates it.
    ''' </summary>
    Private _mcolUserProperties As UserDefinedFieldCollection

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Strings go back to empty and numbers to 0, and the field collection is replaced by a new
    ''' empty one, so a list item still holding the old collection keeps its values.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = 0
        _mIL_VERSION = String.Empty
        _mIL_Transportart = String.Empty
        _mIL_Frachtfuehrer = String.Empty
        _mIL_Fehlernummer = 0
        _mIL_Fehlertext = String.Empty
        _mcolUserProperties = New UserDefinedFieldCollection()
    End Sub

#End Region

#Region "Eigenschaften"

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

    Public Property IL_Transportart() As String
        Get
            Return _mIL_Transportart
        End Get
        Set(ByVal value As String)
            _mIL_Transportart = value
        End Set
    End Property

    Public Property IL_Frachtfuehrer() As String
        Get
            Return _mIL_Frachtfuehrer
        End Get
        Set(ByVal value As String)
            _mIL_Frachtfuehrer = value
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
    ''' Get yields DBNull.Value for a name the collection lacks; Set only updates an existing field
    ''' and silently ignores an unknown name, so it never adds fields.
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

<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL140col : Inherits List(Of EDI_IL140)


    ''' <summary>
    ''' Hides List(Of T).Add, so only calls made through this type copy; AddRange, Insert or calls
    ''' through a base-typed variable store the instance itself. A Nothing argument throws at the
    ''' first property read.
    ''' </summary>
    Public Sub Add(ByRef ILx As EDI_IL140)
        Dim ILxx As New EDI_IL140
        ILxx.IL_Belegezaehler = ILx.IL_Belegezaehler
        ILxx.IL_VERSION = ILx.IL_VERSION
        ILxx.IL_Frachtfuehrer = ILx.IL_Frachtfuehrer
        ILxx.IL_Transportart = ILx.IL_Transportart
        ILxx.UserProperties = ILx.UserProperties
        ILxx.IL_Fehlernummer = ILx.IL_Fehlernummer
        ILxx.IL_Fehlertext = ILx.IL_Fehlertext
        MyBase.Add(ILxx)
    End Sub
End Class
