''' <summary>
''' Lists EDI_IO100 records; its Add stores a new copy of the given record, so later changes to the
''' caller's plain values do not reach the list entry.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class EDI_IO100col
    Inherits List(Of EDI_IO100)

    ''' <summary>
    ''' The copy happens only for calls through this type; a call through a List(Of EDI_IO100)
    ''' variable reaches the base Add.
    ''' </summary>
    Public Overloads Sub Add(ByRef IOx As EDI_IO100)
        Dim IO100 As New EDI_IO100
        With IO100
            .IO_Belegezaehler = IOx.IO_Belegezaehler
            .IO_Belegart = IOx.IO_Belegart
            .IO_Belegnummer = IOx.IO_Belegnummer
            .IO_Belegdatum = IOx.IO_Belegdatum
            .IO_Original = IOx.IO_Original
            .IO_EingangsDatum = IOx.IO_EingangsDatum
            .IO_LiefDat = IOx.IO_LiefDat
            .IO_LiefZeit = IOx.IO_LiefZeit
            .IO_LiefDatBis = IOx.IO_LiefDatBis
            .IO_LiefDatVon = IOx.IO_LiefDatVon
            .IO_LiefDatAkt = IOx.IO_LiefDatAkt
            ' This shares the collection instead of copying it, so both objects point at one
            ' collection; reading it also creates an empty one on IOx if IOx had none.
            .UserProperties = IOx.UserProperties
            .IO_Fehlernummer = IOx.IO_Fehlernummer
            .IO_Fehlertext = IOx.IO_Fehlertext
        End With
        Call MyBase.Add(IO100)
    End Sub

End Class
