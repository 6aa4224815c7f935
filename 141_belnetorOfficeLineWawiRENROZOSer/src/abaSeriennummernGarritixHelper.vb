''' <summary>
''' The customizing (GARRITIX) lists the serial number functions fire (Mandant.ExecuteGARRITIX): the
''' member name is the list name.
''' </summary>
Public Class abaSeriennummernGarritixHelper

    Public Enum abaGarritixListId
        belnetorSeriennummernCreateSeriennummer = 1
        belnetorSeriennummernSeriennummerBeforeSave = 2
        belnetorSeriennummernSeriennummerAfterSave = 3
    End Enum

    Public Shared Function GetDefinitionListname(ByVal garritixListId As abaGarritixListId) As String
        Return garritixListId.ToString()
    End Function

End Class
