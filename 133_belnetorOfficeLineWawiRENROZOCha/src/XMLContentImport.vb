''' <summary>
''' Holds one lot import of an article charge: parsed lot, source file, supplier, status and import
''' date.
''' </summary>
Public Class XMLContentImport
    Property Artikel As String
    Property Charge As String
    Property AuspraegungId As Integer
    Property FileName As String
    Property LotType As lotType
    Property SupplierCode As String
    Property Status As String
    Property ImportDate As Date

End Class
