' Holds one record of string fields, the Double fields PREIS, PREIS_BASIS and MWST_SATZ, a Short
' POS_NR and an error number and text, plus by-name access to user-defined fields. EDI_BE280col is
' a list of such records whose Add stores a copy built from the caller's record. Reading
' UserProperties creates the collection when it is unset, and Clear replaces it, so the getter
' never hands back Nothing. A copy shares its user-defined collection with the record it came
' from.
Imports System.Collections.Generic

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_BE280

    Private _mPREIS_QUALIFIER As String = String.Empty
    ''' <summary>
    ''' The Double fields default to 0, so an unset value reads the same as a stored 0.
    ''' </summary>
    Private _mPREIS As Double
    Private _mPREIS_EINHEIT As String = String.Empty
    Private _mPREIS_BASIS As Double
    Private _mPREIS_GUEL_VON As String = String.Empty
    Private _mPREIS_GUEL_BIS As String = String.Empty
    Private _mPREIS_BEMERKUNG As String = String.Empty
    Private _mMWST_SATZ As Double
    Private _mWAEHRUNG As String = String.Empty
    Private _mWAEHRUNG_QUALI As String = String.Empty
    Private _mPOS_NR As Short
    Private _mFehlernummer As Integer
    ''' <summary>
    ''' Fehlernummer and FehlerText are only stored here; nothing in this class sets or checks them.
    ''' </summary>
    Private _mFehlerText As String = String.Empty

    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection

    ''' <summary>
    ''' Strings go back to empty and numbers to 0; a new collection is assigned instead of emptying
    ''' the old one, so records that share the old collection keep its fields.
    ''' </summary>
    Public Overloads Sub Clear()
        _mPREIS_QUALIFIER = String.Empty
        _mPREIS = 0
        _mPREIS_EINHEIT = String.Empty
        _mPREIS_BASIS = 0
        _mPREIS_GUEL_VON = String.Empty
        _mPREIS_GUEL_BIS = String.Empty
        _mPREIS_BEMERKUNG = String.Empty
        _mMWST_SATZ = 0
        _mWAEHRUNG = String.Empty
        _mWAEHRUNG_QUALI = String.Empty
        _mPOS_NR = 0
        _mFehlernummer = 0
        _mFehlerText = String.Empty
        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
    End Sub

    Public Property PREIS_QUALIFIER() As String
        Get
            Return _mPREIS_QUALIFIER
        End Get
        Set(ByVal value As String)
            _mPREIS_QUALIFIER = value
        End Set
    End Property

    Public Property PREIS() As Double
        Get
            Return _mPREIS
        End Get
        Set(ByVal value As Double)
            _mPREIS = value
        End Set
    End Property
    Public Property PREIS_EINHEIT() As String
        Get
            Return _mPREIS_EINHEIT
        End Get
        Set(ByVal value As String)
            _mPREIS_EINHEIT = value
        End Set
    End Property
    Public Property PREIS_BASIS() As Double
        Get
            Return _mPREIS_BASIS
        End Get
        Set(ByVal value As Double)
            _mPREIS_BASIS = value
        End Set
    End Property
    Public Property PREIS_GUEL_VON() As String
        Get
            Return _mPREIS_GUEL_VON
        End Get
        Set(ByVal value As String)
            _mPREIS_GUEL_VON = value
        End Set
    End Property
    Public Property PREIS_GUEL_BIS() As String
        Get
            Return _mPREIS_GUEL_BIS
        End Get
        Set(ByVal value As String)
            _mPREIS_GUEL_BIS = value
        End Set
    End Property
    Public Property PREIS_BEMERKUNG() As String
        Get
            Return _mPREIS_BEMERKUNG
        End Get
        Set(ByVal value As String)
            _mPREIS_BEMERKUNG = value
        End Set
    End Property
    Public Property MWST_SATZ() As Double
        Get
            Return _mMWST_SATZ
        End Get
        Set(ByVal value As Double)
            _mMWST_SATZ = value
        End Set
    End Property
    Public Property WAEHRUNG() As String
        Get
            Return _mWAEHRUNG
        End Get
        Set(ByVal value As String)
            _mWAEHRUNG = value
        End Set
    End Property

    Public Property WAEHRUNG_QUALI() As String
        Get
            Return _mWAEHRUNG_QUALI
        End Get
        Set(ByVal value As String)
            _mWAEHRUNG_QUALI = value
        End Set
    End Property

    Public Property POS_NR() As Short
        Get
            Return _mPOS_NR
        End Get
        Set(ByVal value As Short)
            _mPOS_NR = value
        End Set
    End Property

    Public Property Fehlernummer() As Integer
        Get
            Return _mFehlernummer
        End Get
        Set(ByVal value As Integer)
            _mFehlernummer = value
        End Set
    End Property
    Public Property FehlerText() As String
        Get
            Return _mFehlerText
        End Get
        Set(ByVal value As String)
            _mFehlerText = value
        End Set
    End Property

    Public Property UserProperties() As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection
        Get
            ' Creating on demand means a record whose collection was set to Nothing still answers
            ' Contains and indexing.
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
            ' Nothing is allowed here; the getter then replaces it with a new empty collection.
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' A name not present reads as DBNull.Value, for example record("Y") with no field Y, and a
    ''' write to such a name is dropped without adding the field.
    ''' </summary>
    Default Public Property UserDefinedProperty(ByVal name As String) As Object
        Get
            Dim returnValue As Object = System.DBNull.Value
            If UserProperties.Contains(name) Then
                Dim udfx As Renlarex.OfficeLine.Engine.UserDefinedField = UserProperties(name)

                returnValue = udfx.Value
            End If

            Return returnValue
        End Get
        Set(ByVal value As [Object])
            If UserProperties.Contains(name) Then
                Dim udfx As Renlarex.OfficeLine.Engine.UserDefinedField = UserProperties(name)

                udfx.Value = value
            End If
        End Set
    End Property
End Class

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_BE280col
    Inherits List(Of EDI_BE280)
    ''' <summary>
    ''' The stored entry gets bestx's values, not bestx itself, so later edits to bestx's numbers or
    ''' strings leave the list unchanged. Because this hides List.Add rather than overriding it,
    ''' adding through a List(Of EDI_BE280) reference, AddRange or Insert skips the copy. A Nothing
    ''' bestx fails with NullReferenceException.
    ''' </summary>
    Public Overloads Sub Add(ByRef bestx As EDI_BE280)
        Dim toAddx As New EDI_BE280()
        With toAddx
            ' The order of these assignments does not matter, since each setter only stores its
            ' value.
            .MWST_SATZ = bestx.MWST_SATZ
            .PREIS = bestx.PREIS
            .PREIS_BASIS = bestx.PREIS_BASIS
            .PREIS_BEMERKUNG = bestx.PREIS_BEMERKUNG
            .PREIS_EINHEIT = bestx.PREIS_EINHEIT
            .PREIS_GUEL_BIS = bestx.PREIS_GUEL_BIS
            .PREIS_GUEL_VON = bestx.PREIS_GUEL_VON
            .PREIS_QUALIFIER = bestx.PREIS_QUALIFIER
            .WAEHRUNG = bestx.WAEHRUNG
            .WAEHRUNG_QUALI = bestx.WAEHRUNG_QUALI
            ' Only the reference is copied, so both records read and write the same user-defined
            ' fields.
            .UserProperties = bestx.UserProperties
            .POS_NR = bestx.POS_NR
            .Fehlernummer = bestx.Fehlernummer
            .FehlerText = bestx.FehlerText
        End With
        MyBase.Add(toAddx)
    End Sub
End Class
