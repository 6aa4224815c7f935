' An export definition (row of abaExportDefinition with its fields from abaExportDefinitionFields) as
' ExportDefinitionData.GetDefinition fills it.
Public Class ExportDefinition
    ''' <summary>
    ''' The id is set only in the constructor and read through GetExportDefinitionId, so it cannot
    ''' change after construction.
    ''' </summary>
    Private ReadOnly _exportDefinitionId As Integer

    Public Sub New(ByVal exportDefinitionId As Integer)
        _exportDefinitionId = exportDefinitionId
    End Sub

    Public Function GetExportDefinitionId() As Integer
        Return _exportDefinitionId
    End Function

    Public Property Caption As String
    Public Property DataSourceName As String
    Public Property FileName As String
    Public Property HasHeader As Boolean
    Public Property Separator As String
    Public Property Dezimaltrennzeichen As String
    Public Property Textbegrenzung As String
    Public Property Ansprechpartner As String
    Public Property EMailversand As Boolean
    Public Property EMailText As String
    Public Property EMailKonfig As String
    ''' <summary>
    ''' The list is created empty with the object. The reference is read-only, but fields can still
    ''' be added or removed.
    ''' </summary>
    Public ReadOnly Property Fields As New List(Of ExportDefinitionField)
End Class
