''' <summary>
''' Lists EDI_IO110 records; its Add stores a new copy of the given record instead of the caller's
''' object.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO110Col
    Inherits List(Of EDI_IO110)

    Public Overloads Sub Add(ByRef IOx As EDI_IO110)
        Dim IO110 As New EDI_IO110
        With IO110
            .IO_Belegezaehler = IOx.IO_Belegezaehler
            .IO_Textcode = IOx.IO_Textcode
            .IO_Text1 = IOx.IO_Text1
            .IO_Text2 = IOx.IO_Text2
            .IO_Text3 = IOx.IO_Text3
            .IO_Text4 = IOx.IO_Text4
            .IO_Text5 = IOx.IO_Text5
            ' The collection is shared between the copy and IOx, not duplicated.
            .UserProperties = IOx.UserProperties
            .IO_Fehlernummer = IOx.IO_Fehlernummer
            .IO_Fehlertext = IOx.IO_Fehlertext
        End With
        Call MyBase.Add(IO110)
    End Sub

End Class
