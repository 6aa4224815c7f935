' Holds one record of string fields, a Short POS_NR and an error number and text, plus a
' collection of user-defined fields reached by name through a default property. EDI_BE205col is a
' list of these records whose Add stores a field-by-field copy instead of the caller's object. The
' user-defined field collection is created on first read, and Clear swaps in a new empty one, so
' the UserProperties getter never returns Nothing. A copy made by Add shares that collection with
' its source, while every other field is copied by value.
Imports System.Collections.Generic

''' <summary>
''' ComVisible(False) keeps this class out of the assembly's COM type exports.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_BE205

    Private _mPOS_NR As Short
    ''' <summary>
    ''' String fields start as String.Empty, so a new or cleared record reads back empty text; the
    ''' setters do not check their input, so assigning Nothing stores Nothing.
    ''' </summary>
    Private _mDAT_QUALIFIER As String = String.Empty
    Private _mDATUM As String = String.Empty
    Private _mZEIT As String = String.Empty
    Private _mREF_CODE As String = String.Empty
    Private _mREF_NUMMER As String = String.Empty
    Private _mBESCHREIBUNG As String = String.Empty
    Private _mDAT_TYP_FORMAT As String = String.Empty
    Private _mZEITRAUM_TAG As String = String.Empty
    Private _mZEITRAUM_STD As String = String.Empty
    Private _mDATUM_KW_KW As String = String.Empty
    Private _mDATUM_KW As String = String.Empty
    Private _mDATUM_MO As String = String.Empty
    Private _mFehlernummer As Integer
    Private _mFehlerText As String = String.Empty

    ''' <summary>
    ''' Stays Nothing until the UserProperties getter, its setter or Clear assigns it.
    ''' </summary>
    Private _mcolUserProperties As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection

    ''' <summary>
    ''' Resets every field; the user-defined collection is replaced rather than emptied, so a copy
    ''' made by EDI_BE205col.Add that still holds the old collection keeps its entries.
    ''' </summary>
    Public Overloads Sub Clear()
        _mDAT_QUALIFIER = String.Empty
        _mDATUM = String.Empty
        _mZEIT = String.Empty
        _mREF_CODE = String.Empty
        _mREF_NUMMER = String.Empty
        _mBESCHREIBUNG = String.Empty
        _mDAT_TYP_FORMAT = String.Empty
        _mZEITRAUM_TAG = String.Empty
        _mZEITRAUM_STD = String.Empty
        _mDATUM_KW_KW = String.Empty
        _mDATUM_KW = String.Empty
        _mDATUM_MO = String.Empty
        _mPOS_NR = 0
        _mFehlernummer = 0
        _mFehlerText = String.Empty
        _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
    End Sub

    Public Property POS_NR() As Short
        Get
            Return _mPOS_NR
        End Get
        Set(ByVal value As Short)
            _mPOS_NR = value
        End Set
    End Property

    Public Property DAT_QUALIFIER() As String
        Get
            Return _mDAT_QUALIFIER
        End Get
        Set(ByVal value As String)
            _mDAT_QUALIFIER = value
        End Set
    End Property

    Public Property DATUM() As String
        Get
            Return _mDATUM
        End Get
        Set(ByVal value As String)
            _mDATUM = value
        End Set
    End Property

    Public Property ZEIT() As String
        Get
            Return _mZEIT
        End Get
        Set(ByVal value As String)
            _mZEIT = value
        End Set
    End Property

    Public Property REF_CODE() As String
        Get
            Return _mREF_CODE
        End Get
        Set(ByVal value As String)
            _mREF_CODE = value
        End Set
    End Property

    Public Property REF_NUMMER() As String
        Get
            Return _mREF_NUMMER
        End Get
        Set(ByVal value As String)
            _mREF_NUMMER = value
        End Set
    End Property

    Public Property BESCHREIBUNG() As String
        Get
            Return _mBESCHREIBUNG
        End Get
        Set(ByVal value As String)
            _mBESCHREIBUNG = value
        End Set
    End Property

    Public Property DAT_TYP_FORMAT() As String
        Get
            Return _mDAT_TYP_FORMAT
        End Get
        Set(ByVal value As String)
            _mDAT_TYP_FORMAT = value
        End Set
    End Property

    Public Property ZEITRAUM_TAG() As String
        Get
            Return _mZEITRAUM_TAG
        End Get
        Set(ByVal value As String)
            _mZEITRAUM_TAG = value
        End Set
    End Property

    Public Property ZEITRAUM_STD() As String
        Get
            Return _mZEITRAUM_STD
        End Get
        Set(ByVal value As String)
            _mZEITRAUM_STD = value
        End Set
    End Property

    Public Property DATUM_KW_KW() As String
        Get
            Return _mDATUM_KW_KW
        End Get
        Set(ByVal value As String)
            _mDATUM_KW_KW = value
        End Set
    End Property
    Public Property DATUM_KW() As String
        Get
            Return _mDATUM_KW
        End Get
        Set(ByVal value As String)
            _mDATUM_KW = value
        End Set
    End Property

    Public Property DATUM_MO() As String
        Get
            Return _mDATUM_MO
        End Get
        Set(ByVal value As String)
            _mDATUM_MO = value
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
            ' Lazy creation lets callers index or call Contains without a null check, even after
            ' the setter stored Nothing.
            If _mcolUserProperties Is Nothing Then
                _mcolUserProperties = New Renlarex.OfficeLine.Engine.UserDefinedFieldCollection()
            End If
            Return _mcolUserProperties
        End Get
        Set(ByVal value As Renlarex.OfficeLine.Engine.UserDefinedFieldCollection)
            ' Passing Nothing is accepted; the next read then creates a fresh empty collection.
            _mcolUserProperties = Nothing
            _mcolUserProperties = value
        End Set
    End Property

    ''' <summary>
    ''' record("X") returns DBNull.Value when no field X exists, and writing record("X") is then
    ''' ignored, so this property never adds fields.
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
Public Class EDI_BE205col
    Inherits List(Of EDI_BE205)
    ''' <summary>
    ''' Later changes to bestx's plain fields do not reach the stored copy, but UserProperties is
    ''' passed by reference, so a value written through either record shows in both. Reading
    ''' bestx.UserProperties creates bestx's collection if it had none, and a Nothing bestx raises
    ''' NullReferenceException. This hides List.Add without overriding it, so Add through a List(Of
    ''' EDI_BE205) reference, AddRange or Insert stores the original object uncopied.
    ''' </summary>
    Public Overloads Sub Add(ByRef bestx As EDI_BE205)
        Dim toAddx As New EDI_BE205()
        With toAddx
            .BESCHREIBUNG = bestx.BESCHREIBUNG
            .DAT_QUALIFIER = bestx.DAT_QUALIFIER
            .DAT_TYP_FORMAT = bestx.DAT_TYP_FORMAT
            .DATUM = bestx.DATUM
            .DATUM_KW = bestx.DATUM_KW
            .DATUM_KW_KW = bestx.DATUM_KW_KW
            .DATUM_MO = bestx.DATUM_MO
            .REF_CODE = bestx.REF_CODE
            .REF_NUMMER = bestx.REF_NUMMER
            .ZEIT = bestx.ZEIT
            .ZEITRAUM_TAG = bestx.ZEITRAUM_TAG
            .ZEITRAUM_STD = bestx.ZEITRAUM_STD
            .UserProperties = bestx.UserProperties
            .POS_NR = bestx.POS_NR
            .Fehlernummer = bestx.Fehlernummer
            .FehlerText = bestx.FehlerText
        End With
        MyBase.Add(toAddx)
    End Sub
End Class
