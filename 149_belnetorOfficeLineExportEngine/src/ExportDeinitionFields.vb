''' <summary>
''' Holds one exported column's position, caption, field name, data type and format, as loaded row
''' by row by deepload.
''' </summary>
Public Class ExportDefinitionField
    Private _fieldId As Short

    Public Property PositionIndex As Short
    Public Property Caption As String
    Public Property FieldName As String
    Public Property Datatype As DataTypeEnum
    Public Property Format As String

End Class

Public Enum DataTypeEnum
    Ganzzahl = 3
    AllgemeineZahl = 6
    Datum = 7
    Zeichenfolge = 8
    JaNein = 1
End Enum
