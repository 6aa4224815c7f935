''' <summary>
''' Adds export bookkeeping to the import content: export id, the WEArtikel, WEAuspraegungId and
''' WECharge batch, export and upload dates, and upload status.
''' </summary>
Public Class XMLContentExport
    Inherits XMLContentImport

    Public Property ExportId As Integer
    Public Property WEArtikel As String
    Public Property WEAuspraegungId As Integer
    Public Property WECharge As String
    Public Property ExportDate As Date
    Public Property UploadDate As Date
    Public Property UploadStatus As String
End Class
