''' <summary>
''' Lists EDI_IO115 records; its Add stores a new copy of the given record, so later changes to the
''' caller's plain values do not reach the list entry.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO115col
    Inherits List(Of EDI_IO115)

    Public Overloads Sub Add(ByRef IOx As EDI_IO115)
        Dim IO115 As New EDI_IO115
        With IO115
            .IO_Belegezaehler = IOx.IO_Belegezaehler
            .IO_ReferenzCode = IOx.IO_ReferenzCode
            .IO_Referenznummer = IOx.IO_Referenznummer
            .IO_Beschreibung = IOx.IO_Beschreibung
            .IO_REFDATCODE = IOx.IO_REFDATCODE
            .IO_REFDATUM = IOx.IO_REFDATUM
            ' The collection is not copied; the list entry and IOx share one collection.
            .UserProperties = IOx.UserProperties
            .IO_Fehlernummer = IOx.IO_Fehlernummer
            .IO_Fehlertext = IOx.IO_Fehlertext
        End With
        Call MyBase.Add(IO115)
    End Sub

End Class
