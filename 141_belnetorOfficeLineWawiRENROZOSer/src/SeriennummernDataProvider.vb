Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

''' <summary>
''' Reads and writes serial number rows through the statements of SeriennummernSql: the machines
''' (workstations) of a serial number and its material usages (abaSeriennummernWareneinsatz).
''' </summary>
Public Class SeriennummernDataProvider

    ''' <summary>
    ''' The caller must close the returned reader.
    ''' </summary>
    Public Shared Function getSeriennummernArbeitspatzReader(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String) As IGenericReader
        Return man.MainDevice.GenericConnection.ExecuteReader(SeriennummernSql.SeriennummerArbeitspatzSelect(man, artikel, auspraegungId, seriennummer))
    End Function

    Public Shared Function SeriennummerArbeitspatzSetzenCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal seriennummer As String, ByVal arbeitsplatz As String) As IGenericCommand
        Return SeriennummernSql.SeriennummerArbeitspatzSetzenCommand(man, artikel, auspraegungId, seriennummer, arbeitsplatz)
    End Function

    ''' <summary>
    ''' Inserts or updates the usage row; a WareneinsatzID of 0 draws a new one.
    ''' </summary>
    Public Shared Sub SaveSeriennummerWareneinsatz(ByVal man As Mandant, ByVal serienNrWareneinsatz As SeriennummernWareneinsatz)
        SeriennummernSql.SaveSeriennummernWareneinsatzCommand(man, serienNrWareneinsatz).ExecuteNonQuery()
    End Sub

End Class
