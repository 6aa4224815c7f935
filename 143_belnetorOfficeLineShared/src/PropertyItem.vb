' Carries one setting row: its identity (Mandant id, type, setting number, area), its name, data
' type, cache flag and raw value. Identity fields are fixed at construction, Wert holds the
' untyped value and the Get methods convert it on each call through ConversionHelper.
' PropertyDataProvider loads the value through the Friend field _wert.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine

#Region "Namespace Imports"

#End Region

#Region "Class"
Public Class PropertyItem

#Region "Members"

    ''' <summary>
    ''' Set only by the Wert setter; loading through _wert leaves it False.
    ''' </summary>
    Private _dirty As Boolean
    Private _collectionKey As String
    Private _mandantId As Int16
    Private _eigenschaft As Int32
    Private _typ As PropertyTypeEnum
    Private _bereich As String
    Private _bezeichnung As String
    Friend _wert As Object
    Private _datentyp As UserDefinedFieldType
    Private _cache As Boolean

#End Region

#Region "Properties"

    Public ReadOnly Property CollectionKey() As String
        Get
            If String.IsNullOrEmpty(_collectionKey) Then
                ' Built once and kept, in the same format PropertyManager uses for lookups, e.g.
                ' Mandant 1, Allgemein, setting 500, area '*' gives '1:Allgemein:500:*'; a later
                ' change of Bereich does not alter it.
                _collectionKey = String.Format("{0}:{1}:{2}:{3}", Me._mandantId, Me._typ, Me._eigenschaft, Me._bereich)
            End If

            Return _collectionKey

        End Get
    End Property

    Public ReadOnly Property MandantId() As Int16
        Get
            Return _mandantId
        End Get
    End Property

    Public ReadOnly Property Eigenschaft() As Int32
        Get
            Return _eigenschaft
        End Get
    End Property

    Public ReadOnly Property Typ() As PropertyTypeEnum
        Get
            Return _typ
        End Get
    End Property

    Public Property Bereich() As String
        Get
            Return _bereich
        End Get
        Friend Set(ByVal value As String)
            _bereich = value
        End Set
    End Property

    Public Property Bezeichnung() As String
        Get
            Return _bezeichnung
        End Get
        Set(ByVal value As String)
            _bezeichnung = value
        End Set
    End Property

    Public Property Wert() As Object
        Get
            Return _wert
        End Get
        Set(ByVal value As Object)
            _wert = value
            _dirty = True
        End Set
    End Property

    Public ReadOnly Property DatenTyp() As UserDefinedFieldType
        Get
            Return _datentyp
        End Get
    End Property

    Public ReadOnly Property Cache() As Boolean
        Get
            Return _cache
        End Get
    End Property

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Used for the not-found result: every field keeps its default, Wert is Nothing and Cache is
    ''' False.
    ''' </summary>
    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Wert is not set here; callers assign it afterwards.
    ''' </summary>
    Public Sub New(ByVal mandantId As Int16, ByVal eigenschaft As Integer, ByVal typ As PropertyTypeEnum, ByVal bereich As String, _
                   ByVal bezeichnung As String, ByVal datentyp As UserDefinedFieldType, ByVal cache As Boolean)

        _mandantId = mandantId
        _eigenschaft = eigenschaft
        _typ = typ
        _bereich = bereich
        _bezeichnung = bezeichnung
        _datentyp = datentyp
        _cache = cache

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Each getter converts _wert anew; nothing is stored, and what Nothing or DBNull becomes is up
    ''' to ConversionHelper.
    ''' </summary>
    Public Function GetString() As String
        Return ConversionHelper.ToString(_wert)
    End Function


    Public Function GetInt16() As Int16
        Return ConversionHelper.ToInt16(_wert)
    End Function

    Public Function GetInt32() As Int32
        Return ConversionHelper.ToInt32(_wert)
    End Function

    Public Function GetDateTime() As DateTime
        Return ConversionHelper.ToDateTime(_wert)
    End Function

    Public Function GetDecimal() As Decimal
        Return ConversionHelper.ToDecimal(_wert)
    End Function

    Public Function GetBoolean() As Boolean
        Return ConversionHelper.ToBoolean(_wert)
    End Function

#End Region

End Class
#End Region
