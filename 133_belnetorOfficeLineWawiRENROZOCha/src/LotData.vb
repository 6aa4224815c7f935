' Writes the attributes held in a lot's first FleischAttributes entry as one row in
' abaChargeXMLAttributes plus one row per listed place in abaChargeXMLAttributesAdressen, and
' deletes those rows again. Save has getInsertCommands build a list of parameterised insert
' commands, then runs them in one transaction on the mandant's GenericConnection. That list holds
' one getInsertlotCommand result followed by one GetInsertAddressCommand result per place. Every
' inserted row carries the mandant id, Ebene 0, the lot key (Artikel, AuspraegungId, Charge and
' the WE fields) and the current multi-user ConnectionId. Delete removes the rows of one lot key
' whatever their ConnId, while ClearAttributTables removes all rows written under the current
' ConnectionId.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools
Imports System.Text

Public Class LotData


   ''' <summary>
   ''' Builds the commands without running them. Only FleischAttributes(0) is read, so an empty
   ''' FleischAttributes collection fails here before any transaction is opened.
   ''' </summary>
   Private Shared Function getInsertCommands(man As Mandant, lot As Lot) As List(Of IGenericCommand)

      'Insert xml-Attributes & xml-Attribute-Addresses

      Dim res As New List(Of IGenericCommand)
      ' The lot row comes first, followed by the address rows in the fixed order Aufzucht,
      ' Schlachtung, Zerlegung, Vorverarbeitung, Verarbeitung. For example, two Aufzucht places,
      ' one Schlachtung place and no others give 1 + 2 + 1 = 4 commands.
      res.Add(getInsertlotCommand(man, lot))

      ' The loop index becomes PosIndex, so each list keeps its order in the table: two Aufzucht
      ' places give rows (Aufzucht, 0) and (Aufzucht, 1). An empty list adds no rows. The overload
      ' called depends on the declared element type of each list.
      For i As Integer = 0 To lot.FleischAttributes(0).OrteDerAufzucht.Count - 1
         res.Add(GetInsertAddressCommand(man, AddressElementEnum.Aufzucht, i, lot, lot.FleischAttributes(0).OrteDerAufzucht(i)))
      Next

      For i As Integer = 0 To lot.FleischAttributes(0).OrteDerSchlachtung.Count - 1
         res.Add(GetInsertAddressCommand(man, AddressElementEnum.Schlachtung, i, lot, lot.FleischAttributes(0).OrteDerSchlachtung(i)))
      Next

      For i As Integer = 0 To lot.FleischAttributes(0).OrteDerZerlegung.Count - 1
         res.Add(GetInsertAddressCommand(man, AddressElementEnum.Zerlegung, i, lot, lot.FleischAttributes(0).OrteDerZerlegung(i)))
      Next

      For i As Integer = 0 To lot.FleischAttributes(0).OrteDerVorverarbeitung.Count - 1
         res.Add(GetInsertAddressCommand(man, AddressElementEnum.Vorverarbeitung, i, lot, lot.FleischAttributes(0).OrteDerVorverarbeitung(i)))
      Next

      For i As Integer = 0 To lot.FleischAttributes(0).OrteDerVerarbeitung.Count - 1
         res.Add(GetInsertAddressCommand(man, AddressElementEnum.Verarbeitung, i, lot, lot.FleischAttributes(0).OrteDerVerarbeitung(i)))
      Next

      Return res

   End Function

   ''' <summary>
   ''' Builds one parameterised insert for the lot row. The values travel as parameters rather than
   ''' being spliced into the SQL text.
   ''' </summary>
   Private Shared Function getInsertlotCommand(man As Mandant, lot As Lot) As IGenericCommand
      Dim sb As New StringBuilder
      sb.Append(" INSERT INTO abaChargeXMLAttributes ")
      sb.Append(" (ConnId, Mandant, Ebene, Artikel, AuspraegungId, Charge, WEArtikel, WEAuspraegungId, WECharge, ProductName, ContractNumber")
      sb.Append(", TeilstueckTierart, Tierart, TeilstueckTag, TeilstueckWert, LandDerAufzucht")
      sb.Append(", RegionDerAufzuchtTag, RegionDerAufzuchtWert")
      sb.Append(", DatumDerSchlachtungVon")
      sb.Append(", DatumDerSchlachtungBis, DatumDerZerlegungVon, DatumDerZerlegungBis, DatumDerVorVerarbeitungVon, DatumDerVorVerarbeitungBis")
      sb.Append(", DatumDerVerarbeitungVon, DatumDerVerarbeitungBis, DatumDerFertigstellung ")

      sb.Append(" ) VALUES (")
      ' ISNULL makes a missing WEArtikel or WECharge stored as an empty string and a missing
      ' WEAuspraegungId as 0, so these columns get a value even when the lot has no WE data.
      sb.Append(" @ConnId, @Mandant, @Ebene, @Artikel, @AuspraegungId, @Charge, ISNULL(@WEArtikel, ''), ISNULL(@WEAuspraegungId, 0), ISNULL(@WECharge, ''), @ProductName, @ContractNumber")
      sb.Append(", @TeilstueckTierart, @Tierart, @TeilstueckTag, @TeilstueckWert, @LandDerAufzucht")
      sb.Append(", @RegionDerAufzuchtTag, @RegionDerAufzuchtWert")
      sb.Append(", @DatumDerSchlachtungVon")
      sb.Append(", @DatumDerSchlachtungBis, @DatumDerZerlegungVon, @DatumDerZerlegungBis, @DatumDerVorVerarbeitungVon, @DatumDerVorVerarbeitungBis")
      sb.Append(", @DatumDerVerarbeitungVon, @DatumDerVerarbeitungBis, @DatumDerFertigstellung ")
      sb.Append(" )")

      ' The command is created on the mandant's MainDevice connection, the same connection on
      ' which Save opens its transaction.
      Dim cmd As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb.ToString)
      cmd.AppendInParameter("ConnId", GetType(Integer), man.MultiUserServiceMain.ConnectionId)
      cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
      ' Ebene is always written as 0, by this command and by both address commands.
      cmd.AppendInParameter("Ebene", GetType(Integer), 0)
      cmd.AppendInParameter("Artikel", GetType(String), lot.Artikelnummer)
      cmd.AppendInParameter("AuspraegungId", GetType(Integer), lot.AuspraegungId)
      cmd.AppendInParameter("Charge", GetType(String), lot.Charge)
      cmd.AppendInParameter("WEArtikel", GetType(String), lot.WEArtikelnummer)
      cmd.AppendInParameter("WEAuspraegungId", GetType(Integer), lot.WEAuspraegungId)
      cmd.AppendInParameter("WECharge", GetType(String), lot.WECharge)
      cmd.AppendInParameter("ProductName", GetType(String), lot.ProductName)
      cmd.AppendInParameter("ContractNumber", GetType(String), lot.ContractNumber)

      ' The enum-like values are stored as their ToString text, while TeilstueckWert and
      ' RegionDerAufzuchtWert pass through unchanged.
      cmd.AppendInParameter("TeilstueckTierart", GetType(String), lot.FleischAttributes(0).TeilstueckTierart.Value.ToString)
      cmd.AppendInParameter("Tierart", GetType(String), lot.FleischAttributes(0).Tierart.Value.ToString)

      cmd.AppendInParameter("TeilstueckTag", GetType(String), lot.FleischAttributes(0).TeilstueckTag.ToString)
      cmd.AppendInParameter("TeilstueckWert", GetType(String), lot.FleischAttributes(0).TeilstueckValue)
      cmd.AppendInParameter("LandDerAufzucht", GetType(String), lot.FleischAttributes(0).LandDerAufzucht.Value.ToString)

      cmd.AppendInParameter("RegionDerAufzuchtTag", GetType(String), lot.FleischAttributes(0).RegionDerAufzuchtTag.ToString)
      cmd.AppendInParameter("RegionDerAufzuchtWert", GetType(String), lot.FleischAttributes(0).RegionDerAufzuchtValue)

      ' The nine date columns are passed as Date parameters straight from FleischAttributes(0).
      cmd.AppendInParameter("DatumDerSchlachtungVon", GetType(Date), lot.FleischAttributes(0).DatumDerSchlachtungVon)
      cmd.AppendInParameter("DatumDerSchlachtungBis", GetType(Date), lot.FleischAttributes(0).DatumDerSchlachtungBis)
      cmd.AppendInParameter("DatumDerZerlegungVon", GetType(Date), lot.FleischAttributes(0).DatumDerZerlegungVon)
      cmd.AppendInParameter("DatumDerZerlegungBis", GetType(Date), lot.FleischAttributes(0).DatumDerZerlegungBis)
      cmd.AppendInParameter("DatumDerVorVerarbeitungVon", GetType(Date), lot.FleischAttributes(0).DatumDerVorVerarbeitungVon)
      cmd.AppendInParameter("DatumDerVorVerarbeitungBis", GetType(Date), lot.FleischAttributes(0).DatumDerVorVerarbeitungBis)
      cmd.AppendInParameter("DatumDerVerarbeitungVon", GetType(Date), lot.FleischAttributes(0).DatumDerVerarbeitungVon)
      cmd.AppendInParameter("DatumDerVerarbeitungBis", GetType(Date), lot.FleischAttributes(0).DatumDerVerarbeitungBis)
      cmd.AppendInParameter("DatumDerFertigstellung", GetType(Date), lot.FleischAttributes(0).DatumDerFertigstellung)

      Return cmd

   End Function

   ''' <summary>
   ''' Builds an address row for an addressElementTypeRequired place, reading CityRequired and
   ''' CountryRequired. Apart from those two properties it matches the addressElementType overload
   ''' below.
   ''' </summary>
   Private Shared Function GetInsertAddressCommand(man As Mandant, element As AddressElementEnum, posIndex As Integer, lot As Lot, address As addressElementTypeRequired) As IGenericCommand
      'Insert xml-Attribute-Addresses
      Dim sb As New StringBuilder
      sb.Append(" INSERT INTO abaChargeXMLAttributesAdressen ")
      sb.Append(" ( ConnId, Mandant, Ebene, Artikel, AuspraegungId, Charge ")
      sb.Append(" , WEArtikel, WEAuspraegungId, WECharge, AddressElement, PosIndex, City ")
      sb.Append(" , Country, Zip, [State]) ")
      sb.Append(" VALUES (@ConnId, @Mandant, @Ebene, @Artikel, @AuspraegungId, @Charge, ISNULL(@WEArtikel, ''), ISNULL(@WEAuspraegungId, ''), ISNULL(@WECharge, ''), @AddressElement, @PosIndex, @City, @Country, @Zip, @State)")

      Dim cmd As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb.ToString)
      cmd.AppendInParameter("ConnId", GetType(Integer), man.MultiUserServiceMain.ConnectionId)
      cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
      cmd.AppendInParameter("Ebene", GetType(Integer), 0)
      cmd.AppendInParameter("Artikel", GetType(String), lot.Artikelnummer)
      cmd.AppendInParameter("AuspraegungId", GetType(Integer), lot.AuspraegungId)
      cmd.AppendInParameter("Charge", GetType(String), lot.Charge)
      cmd.AppendInParameter("WEArtikel", GetType(String), lot.WEArtikelnummer)
      cmd.AppendInParameter("WEAuspraegungId", GetType(Integer), lot.WEAuspraegungId)
      cmd.AppendInParameter("WECharge", GetType(String), lot.WECharge)

      ' The enum is stored as its Short value, which is what distinguishes the five place lists
      ' within the one address table.
      cmd.AppendInParameter("AddressElement", GetType(Short), CShort(element))
      cmd.AppendInParameter("PosIndex", GetType(Integer), posIndex)
      cmd.AppendInParameter("City", GetType(String), address.CityRequired)
      cmd.AppendInParameter("Country", GetType(String), address.CountryRequired)
      cmd.AppendInParameter("Zip", GetType(String), address.Zip)
      cmd.AppendInParameter("State", GetType(String), address.State)

      Return cmd

   End Function

   ''' <summary>
   ''' Same insert as the overload above, for addressElementType places, which expose City and
   ''' Country directly.
   ''' </summary>
   Private Shared Function GetInsertAddressCommand(man As Mandant, element As AddressElementEnum, posIndex As Integer, lot As Lot, address As addressElementType) As IGenericCommand
      'Insert xml-Attribute-Addresses
      Dim sb As New StringBuilder
      sb.Append(" INSERT INTO abaChargeXMLAttributesAdressen ")
      sb.Append(" ( ConnId, Mandant, Ebene, Artikel, AuspraegungId, Charge ")
      sb.Append(" , WEArtikel, WEAuspraegungId, WECharge, AddressElement, PosIndex, City ")
      sb.Append(" , Country, Zip, [State]) ")
      sb.Append(" VALUES (@ConnId, @Mandant, @Ebene, @Artikel, @AuspraegungId, @Charge, ISNULL(@WEArtikel, ''), ISNULL(@WEAuspraegungId, ''), ISNULL(@WECharge, ''), @AddressElement, @PosIndex, @City, @Country, @Zip, @State)")

      Dim cmd As IGenericCommand = CType(man.MainDevice, GenericDevice).GenericConnection.CreateSqlStringCommand(sb.ToString)
      cmd.AppendInParameter("ConnId", GetType(Integer), man.MultiUserServiceMain.ConnectionId)
      cmd.AppendInParameter("Mandant", GetType(Short), man.Id)
      cmd.AppendInParameter("Ebene", GetType(Integer), 0)
      cmd.AppendInParameter("Artikel", GetType(String), lot.Artikelnummer)
      cmd.AppendInParameter("AuspraegungId", GetType(Integer), lot.AuspraegungId)
      cmd.AppendInParameter("Charge", GetType(String), lot.Charge)
      cmd.AppendInParameter("WEArtikel", GetType(String), lot.WEArtikelnummer)
      cmd.AppendInParameter("WEAuspraegungId", GetType(Integer), lot.WEAuspraegungId)
      cmd.AppendInParameter("WECharge", GetType(String), lot.WECharge)

      cmd.AppendInParameter("AddressElement", GetType(Short), CShort(element))
      cmd.AppendInParameter("PosIndex", GetType(Integer), posIndex)
      cmd.AppendInParameter("City", GetType(String), address.City)
      cmd.AppendInParameter("Country", GetType(String), address.Country)
      cmd.AppendInParameter("Zip", GetType(String), address.Zip)
      cmd.AppendInParameter("State", GetType(String), address.State)

      Return cmd

   End Function

   ''' <summary>
   ''' Removes the attribute rows of one lot key for this mandant. ConnId is not in the filter, so
   ''' matching rows written under any connection are deleted.
   ''' </summary>
   Public Shared Sub [Delete](man As Mandant, artikel As String, auspraeungId As Integer, charge As String)
      Dim sb As New StringBuilder
      sb.Append("DELETE FROM abaChargeXMLAttributesAdressen ")
      ' Values are formatted into the SQL text. The string keys go through SqlStrings.ToSqlString
      ' and the numbers are inserted as they are.
      sb.AppendFormat(" WHERE Mandant = {0} AND Artikel = {1} AND AuspraegungId = {2} AND Charge = {3}",
         man.Id, SqlStrings.ToSqlString(artikel), auspraeungId, SqlStrings.ToSqlString(charge))
      ' The address rows are deleted before the lot rows, the reverse of the order Save inserts
      ' them. Both statements are sent as a single batch.
      sb.Append(";DELETE FROM abaChargeXMLAttributes ")
      sb.AppendFormat(" WHERE Mandant = {0} AND Artikel = {1} AND AuspraegungId = {2} AND Charge = {3}",
         man.Id, SqlStrings.ToSqlString(artikel), auspraeungId, SqlStrings.ToSqlString(charge))

      ' No transaction is opened here.
      CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sb.ToString)
   End Sub

   ''' <summary>
   ''' Only inserts. Rows already stored for the same lot key are not removed by this method; Delete
   ''' does that.
   ''' </summary>
   Public Shared Sub Save(man As Mandant, lot As Lot)

      ' The commands are built before the transaction starts, so an exception from missing
      ' attribute data leaves no transaction to roll back.
      Dim cmds As List(Of IGenericCommand) = getInsertCommands(man, lot)

      Dim commited As Boolean
      Try
         CType(man.MainDevice, GenericDevice).GenericConnection.BeginTransaction()
         ' Despite its name, the flag means the transaction was opened. It is set only after
         ' BeginTransaction returns, so a failing BeginTransaction skips the rollback below.
         commited = True

         'multi
         For Each cmd As IGenericCommand In cmds
            cmd.ExecuteNonQuery()
         Next

         'single
         If commited Then
            ' Commits all inserts together, so the lot row and its address rows are stored as one
            ' unit.
            CType(man.MainDevice, GenericDevice).GenericConnection.CommitTransaction()
            commited = True
         End If

      Catch ex As Exception
         ' Any failed insert rolls back the rows already written in this transaction, so no
         ' partial set is left behind.
         If commited Then
            CType(man.MainDevice, GenericDevice).GenericConnection.RollbackTransaction()
         End If
         ' The bare Throw rethrows the original exception with its stack trace to the caller.
         Throw
      End Try

   End Sub

   ''' <summary>
   ''' Clears all attribute and address rows stamped with the current ConnectionId, whatever mandant
   ''' or lot they belong to.
   ''' </summary>
   Public Shared Sub ClearAttributTables(man As Mandant)

      Dim sb As New StringBuilder
      ' As in Delete, the address rows go before the lot rows, and both statements run as one
      ' batch without a transaction.
      sb.AppendFormat("DELETE FROM abaChargeXMLAttributesAdressen WHERE ConnId = {0};", man.MultiUserServiceMain.ConnectionId)
      sb.AppendFormat("DELETE FROM abaChargeXMLAttributes WHERE ConnId = {0};", man.MultiUserServiceMain.ConnectionId)

      CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteNonQuery(sb.ToString)

   End Sub

End Class
