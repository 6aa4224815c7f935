' Shared helpers that read, count and save records in the "abaLagerplatzbestandsGrenzen" table and
' read and count rows of the "abavwMdeKommLagerFuellenBestand" view. Query and save SQL come from
' SqlLagerplatzBestandsgrenzen. Counts instead run RowCount over a where-clause built from the
' same filter arguments. Every call goes through the passed Mandant's connection, and the class
' keeps no state.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports belnetor.Sage100.Integration
Imports belnetor.OfficeLine.Wawi.Extension.LagerIntegration

Public Class LagerplatzbestandsGrenzenDataProvider

    ''' <summary>
    ''' The caller supplies a ready clause and must execute the returned command itself.
    ''' </summary>
    Public Shared Function getLagerplatzbestandsGrenzenSelectCommand(ByVal man As Mandant,
                                                                     ByVal clause As String, ByVal onlyActive As Boolean) As IGenericCommand
        Return SqlLagerplatzBestandsgrenzen.LagerplatzBestandsgrenzenSelect(man, clause, onlyActive)
    End Function

    Public Shared Function CountLagerplatzbestandsGrenzen(ByVal man As Mandant, ByVal lagerStandort As String,
                                                  ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer,
                                                  ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal onlyActive As Boolean) As Integer
        ' The clause is built from the individual filter values, so a count can be taken without
        ' writing a clause by hand.
        Dim clause As String = SqlLagerplatzBestandsgrenzen.getLagerplatzBestandsgrenzenClause(man, lagerStandort, lagerKommissionierzone,
                                                                                 lagerkennung, lagerplatzID, artikelnummer, auspraegungID, onlyActive)
        ' Only the number of matching rows is fetched, through the connection's RowCount lookup.
        ' No select command is run.
        Return man.MainDevice.GenericConnection.Lookup.RowCount("abaLagerplatzbestandsGrenzen", clause)
    End Function

    Public Shared Sub SaveLagerplatzbestandsGrenze(ByVal man As Mandant, ByVal lpBestandsGrenze As abaLagerplatzbestandsGrenze)
        Dim command As IGenericCommand
        ' The save command is built for this one record and executed at once.
        command = SqlLagerplatzBestandsgrenzen.LagerplatzBestandsgrenzeSaveCommand(man, lpBestandsGrenze)
        command.ExecuteNonQuery()
    End Sub

    Public Shared Sub SaveLagerplatzbestandsGrenzen(ByVal man As Mandant, ByVal lpBestandsGrenzen As abaLagerplatzbestandsGrenzen)
        Dim command As IGenericCommand
        ' Each element gets its own save command, executed in enumeration order. An empty
        ' collection executes nothing. If ExecuteNonQuery throws, the loop stops, and earlier
        ' elements stay saved because no transaction is opened here.
        For Each lpBestandsGrenze As abaLagerplatzbestandsGrenze In lpBestandsGrenzen
            command = SqlLagerplatzBestandsgrenzen.LagerplatzBestandsgrenzeSaveCommand(man, lpBestandsGrenze)
            command.ExecuteNonQuery()
        Next
    End Sub

    Public Shared Function getVwMdeKommLagerFuellenBestandSelectCommand(ByVal man As Mandant, ByVal lagerStandort As String,
                                                     ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer,
                                                     ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal istNachfuellen As Boolean) As IGenericCommand
        Return SqlLagerplatzBestandsgrenzen.VwMdeKommLagerFuellenBestandSelect(man, lagerStandort, lagerKommissionierzone, lagerkennung, lagerplatzID, artikelnummer, auspraegungID, istNachfuellen)
    End Function

    Public Shared Function CountVwMdeKommLagerFuellenBestand(ByVal man As Mandant, ByVal lagerStandort As String,
                                                     ByVal lagerKommissionierzone As String, ByVal lagerkennung As String, ByVal lagerplatzID As Integer,
                                                     ByVal artikelnummer As String, ByVal auspraegungID As Integer, ByVal istNachfuellen As Boolean) As Integer
        ' The clause comes from the same arguments the matching select method takes, including
        ' istNachfuellen.
        Dim clause As String = SqlLagerplatzBestandsgrenzen.getVwMdeKommLagerFuellenBestandClause(man, lagerStandort, lagerKommissionierzone,
                                                                                 lagerkennung, lagerplatzID, artikelnummer, auspraegungID, istNachfuellen)
        ' The rows are counted in the view, not in the limits table.
        Return man.MainDevice.GenericConnection.Lookup.RowCount("abavwMdeKommLagerFuellenBestand", clause)
    End Function
End Class
