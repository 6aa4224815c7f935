' Holds one log entry's source, key, message and TraceLevel, fixed at construction, for Protokoll
' to buffer and save.
#Region "Namespace Imports"

#End Region
Public Class ProtokollEntity
    Private _message As String
    Private _source As String
    Private _key As String
    Private _severity As System.Diagnostics.TraceLevel


#Region "Properties"

    Public ReadOnly Property Key() As String
        Get
            Return _key
        End Get
    End Property

    Public ReadOnly Property Message() As String
        Get
            Return _message
        End Get
    End Property

    Public ReadOnly Property Source() As String
        Get
            Return _source
        End Get
    End Property

    Public ReadOnly Property Severity() As System.Diagnostics.TraceLevel
        Get
            Return _severity
        End Get
    End Property

#End Region

#Region "Consturctor"


    ''' <summary>
    ''' No value is checked here; saveProtokolItem reads the Length of source, key and message, so
    ''' Nothing in any of them fails only when the entry is saved.
    ''' </summary>
    Public Sub New(ByVal source As String, ByVal key As String, ByVal message As String, ByVal severity As System.Diagnostics.TraceLevel)
        _source = source
        _message = message
        _severity = severity
        _key = key

    End Sub
#End Region

End Class
