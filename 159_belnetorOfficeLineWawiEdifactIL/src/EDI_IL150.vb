' Holds one record with an SSCC code, a size type id and its description, plus user-defined
' fields, and a list type whose Add stores a field-by-field copy. The caller fills an instance,
' adds it, and can clear and refill it, since the list holds a separate object. The user-defined
' field collection is the exception: the copy and the source share it until clear gives the source
' a new one.
Imports System
Imports Renlarex.OfficeLine.Engine
<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL150

#Region "Felder"
    Private _mIL_Belegezaehler As Int16
    Private _mIL_VERSION As String = String.Empty
    ''' <summary>
    ''' Kept as a String, so leading zeros survive, and no length or check digit is validated here.
    ''' </summary>
    Private _mIL_SSCCCode As String = String.Empty
    Private _mIL_GroesseTypID As String = String.Empty
    Private _mIL_GroesseTypBezeichnung As String = String.Empty

    Private _mIL_Fehlernummer As Integer
    Private _mIL_Fehlertext As String = String.Empty

    ''' <summary>
    ''' Created on demand by the UserProperties getter, or eagerly by clear.
    ''' </summary>
    Private _mcolUserProperties As UserDefinedFieldCollection

#End Region

#Region "Methoden"

    ''' <summary>
    ''' Resets every typed field to empty or 0 and swaps in a new empty collection, leaving any
    ''' collection already handed to a list item untouched.
    ''' </summary>
    Public Sub clear()
        _mIL_Belegezaehler = 0
        _mIL_VERSION = String.Empty
        _mIL_SSCCCode = String.Empty
        _mIL_GroesseTypID = String.Empty
        _mIL_GroesseTypBezeichnung = String.Empty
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

    Public Property IL_SSCCCode() As String
        Get
            Return _mIL_SSCCCode
        End Get
        Set(ByVal value As String)
            _mIL_SSCCCode = value
        End Set
    End Property

    Public Property IL_GroesseTypID() As String
        Get
            Return _mIL_GroesseTypID
        End Get
        Set(ByVal value As String)
            _mIL_GroesseTypID = value
        End Set
    End Property
    Public Property IL_GroesseTypBezeichnung() As String
        Get
            Return _mIL_GroesseTypBezeichnung
        End Get
        Set(ByVal value As String)
            _mIL_GroesseTypBezeichnung = value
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
    ''' Lazy creation guarantees callers and the indexer below never see Nothing here.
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
    ''' A missing name reads as DBNull.Value and a write to a missing name is dropped, so fields
    ''' must already exist in the collection to be set.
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

<System.Runtime.InteropServices.ComVisible(False)> Public Class EDI_IL150col : Inherits List(Of EDI_IL150)


    ''' <summary>
    ''' Hides List(Of T).Add; AddRange, Insert or a base-typed reference store the instance itself
    ''' without copying. A Nothing argument throws at the first property read.
    ''' </summary>
    Public Sub Add(ByRef ILx As EDI_IL150)
        Dim ILxx As New EDI_IL150
        ILxx.IL_Belegezaehler = ILx.IL_Belegezaehler
        ILxx.IL_VERSION = ILx.IL_VERSION
        ' The assignment order differs from the declaration order but has no effect, since each
        ' line sets a separate field.
        ILxx.IL_GroesseTypBezeichnung = ILx.IL_GroesseTypBezeichnung
        ILxx.IL_GroesseTypID = ILx.IL_GroesseTypID
        ILxx.IL_SSCCCode = ILx.IL_SSCCCode
        ILxx.IL_Fehlernummer = ILx.IL_Fehlernummer
        ILxx.IL_Fehlertext = ILx.IL_Fehlertext
        ' Both records end up referencing the same collection, so an indexer write on either is
        ' visible through the other.
        ILxx.UserProperties = ILx.UserProperties
        MyBase.Add(ILxx)
    End Sub
End Class
