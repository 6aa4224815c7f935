' Loads and deletes the batch (Charge) rows of a pallet position in abaPalettenPosChargen, keyed
' by Mandant, Versandeinheit, Belegjahr and StID. Load reads the rows in AnzeigeIndex order, turns
' each one into a Charge through Data2Object and appends it to the position's Chargen. The two
' Delete overloads remove either all batches of the position or only the named ones.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data
Imports Renlarex.Core.Tools

Public Class ChargeDataProvider

    ''' <summary>
    ''' Entries already in Chargen are not cleared first; the loaded rows are added after them. The
    ''' function returns True whenever no exception occurs, even when no rows match.
    ''' </summary>
    Public Shared Function Load(ByVal man As Mandant, ByVal palettePosition As PalettePosition) As Boolean
        Dim sql As New System.Text.StringBuilder
        Dim reader As IGenericReader = Nothing
        Try
            sql.Append("SELECT * FROM abaPalettenPosChargen WHERE ")
            ' The four key values are inserted into the statement as unquoted literals.
            sql.AppendFormat(" Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}",
                                   man.Id, palettePosition.Versandeinheit, palettePosition.Belegjahr, palettePosition.StID)
            sql.Append(" ORDER BY AnzeigeIndex")
            reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString)

            While reader.Read
                palettePosition.Chargen.Add(Data2Object(man, reader))
            End While
        Finally
            DisposeReader(reader)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Maps only the current row; the caller advances and disposes the reader.
    ''' </summary>
    Public Shared Function Data2Object(ByVal man As Mandant, ByVal reader As IGenericReader) As Charge
        Dim Charge As New Charge

        Charge.Menge = ConversionHelper.ToDecimal(reader("Menge"))
        Charge.Charge = ConversionHelper.ToString(reader("Charge"))
        Charge.AnzeigeIndex = ConversionHelper.ToInt32(reader("AnzeigeIndex"))
        Charge.LfdNummerInCharge = ConversionHelper.ToInt32(reader("LfdNummerInCharge"))
        Charge.LfdNummerInArtikelCharge = ConversionHelper.ToInt32(reader("LfdNummerInArtikelCharge"))

        Return Charge
    End Function

    ''' <summary>
    ''' Removes every batch row of the position. Null arguments are rejected before any SQL is
    ''' built.
    ''' </summary>
    Public Shared Sub Delete(ByVal man As Mandant, ByVal palettePosition As PalettePosition)
        Dim sql As New System.Text.StringBuilder

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        If palettePosition Is Nothing Then
            Throw New ArgumentNullException("PalettePosition")
        End If

        sql.Append("DELETE FROM abaPalettenPosChargen WHERE ")
        sql.AppendFormat(" Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}",
                                man.Id, palettePosition.Versandeinheit, palettePosition.Belegjahr, palettePosition.StID)

        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
    End Sub

    Public Shared Sub Delete(ByVal man As Mandant, ByVal palettePosition As PalettePosition, ByVal chargen As ChargenCollection)
        Dim sql As New System.Text.StringBuilder

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        If palettePosition Is Nothing Then
            Throw New ArgumentNullException("PalettePosition")
        End If
        If chargen Is Nothing Then
            Throw New ArgumentNullException("ChargenCollection")
        End If
        ' An empty collection deletes nothing, so an empty IN () list is never sent.
        If chargen.Count = 0 Then
            Exit Sub
        End If

        sql.Append("DELETE FROM abaPalettenPosChargen WHERE ")
        sql.AppendFormat(" Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}",
                                man.Id, palettePosition.Versandeinheit, palettePosition.Belegjahr, palettePosition.StID)

        Dim sqlId As New System.Text.StringBuilder
        ' Each batch name is quoted through SqlStrings.ToSqlString and joined with commas; the
        ' position key still limits which rows the IN list can match.
        For Each chg As Charge In chargen
            If sqlId.Length > 0 Then
                sqlId.Append(", ")
            End If
            sqlId.Append(SqlStrings.ToSqlString(chg.Charge))
        Next

        sql.AppendFormat(" AND Charge IN ({0})", sqlId.ToString)

        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
    End Sub
End Class
