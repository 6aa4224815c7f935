' Reads and deletes the serial-number rows of a pallet position in table abaPalettenPosSerienNr,
' keyed by client id, Versandeinheit, Belegjahr and StID. Load fills the position's Seriennummern
' collection in AnzeigeIndex order, turning each row into an entry through Data2Object, which
' reads only the Seriennummer column. One Delete overload removes all rows of a position, and the
' other removes only the rows whose serial numbers are in a given collection. Every statement runs
' on the client's main device generic connection.
Imports System.Text
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.LagerEngine

Public Class SerienNrDataProvider

    ''' <summary>
    ''' Entries are appended to whatever Seriennummern already holds, because the collection is not
    ''' cleared first; the result is True whenever no exception is thrown.
    ''' </summary>
    Public Shared Function Load(ByVal man As Mandant, ByVal palettePosition As PalettePosition) _
        As Boolean


        Dim sql As New StringBuilder()
        Dim reader As IGenericReader = Nothing

        Try
            sql.Append("SELECT * FROM abaPalettenPosSerienNr WHERE ")
            sql.AppendFormat(" Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}",
                             man.Id, palettePosition.Versandeinheit, palettePosition.Belegjahr,
                             palettePosition.StID)

            sql.Append(" ORDER BY AnzeigeIndex")
            reader = man.MainDevice.GenericConnection.ExecuteReader(sql.ToString())

            While reader.Read()
                palettePosition.Seriennummern.Add(Data2Object(man, reader))
            End While

        Finally
            ' The reader is released even when the query, Read or mapping throws.
            Tools.DisposeReader(reader)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Maps only the row the reader currently points at, so the caller must already have called
    ''' Read; columns other than Seriennummer are ignored.
    ''' </summary>
    Public Shared Function Data2Object(ByVal man As Mandant, ByVal reader As IGenericReader) _
        As SeriennummernEintrag
        Dim ret As New SeriennummernEintrag()

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If
        ret.Seriennummer = ConversionHelper.ToString(reader.Item("Seriennummer"))
        Return ret
    End Function


    ''' <summary>
    ''' Removes every serial-number row of the position, whatever the serial value.
    ''' </summary>
    Public Shared Sub Delete(ByVal man As Mandant, ByVal palettePosition As PalettePosition)
        Dim sql As New StringBuilder()

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If

        If palettePosition Is Nothing Then
            Throw New ArgumentNullException("PalettePosition")
        End If

        sql.Append("DELETE * FROM abaPalettenPosSerienNr WHERE ")
        sql.AppendFormat(" Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}",
                         man.Id, palettePosition.Versandeinheit, palettePosition.Belegjahr, palettePosition.StID)


        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString())
    End Sub

    Public Shared Sub Delete(ByVal man As Mandant, ByVal palettePosition As PalettePosition,
                             ByVal serienNrs As SeriennummernEintragCollection)
        Dim sql As New StringBuilder()

        If man Is Nothing Then
            Throw New ArgumentNullException("Mandant")
        End If

        If palettePosition Is Nothing Then
            Throw New ArgumentNullException("PalettePosition")
        End If

        If serienNrs Is Nothing Then
            Throw New ArgumentNullException("LagerEngine.SeriennummernEintragCollection")
        End If

        ' An empty collection returns before any statement is built, so no empty IN list reaches
        ' the database.
        If serienNrs.Count = 0 Then
            Return
        End If

        sql.Append("DELETE * FROM abaPalettenPosSerienNr WHERE ")
        sql.AppendFormat(" Mandant = {0} AND Versandeinheit = {1} AND Belegjahr = {2} AND StID = {3}",
                         man.Id, palettePosition.Versandeinheit, palettePosition.Belegjahr, palettePosition.StID)

        Dim sqlSerialNr As New StringBuilder()
        ' The separator goes only before the second and later items, so two entries yield item1,
        ' item2, each formatted by SqlStrings.ToSqlString.
        For Each nr As SeriennummernEintrag In serienNrs
            If sqlSerialNr.Length > 0 Then
                sqlSerialNr.Append(", ")
            End If
            sqlSerialNr.Append(SqlStrings.ToSqlString(nr.Seriennummer))
        Next

        sql.AppendFormat(" AND Seriennummer IN ({0})", sqlSerialNr.ToString())
        man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString())
    End Sub

End Class
