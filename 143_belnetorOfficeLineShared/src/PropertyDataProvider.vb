' Reads and writes single settings in the abaEigenschaften table for one Mandant, keyed by type,
' setting number and area. A read looks for the requested area together with the wildcard area '*'
' and returns the first row, while a write tries an UPDATE and falls back to an INSERT.
' PropertyManager calls both and caches the results.
Imports System.Text

Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data.Core.DataSets


#Region "Class"
Friend Class PropertyDataProvider

#Region "Static Routines"

    Public Shared Function getPropertyItem(ByVal man As Mandant, ByVal typ As PropertyTypeEnum, ByVal eigenschaft As Integer, ByVal bereich As String) As PropertyItem

        Dim sb As New StringBuilder()

        ' An empty area means the wildcard, so only rows with Bereich '*' can match.
        If String.IsNullOrEmpty(bereich) Then
            bereich = "*"
        End If

        sb.Append("SELECT Typ, Eigenschaft, Bereich, Bezeichnung, Wert, Datentyp, Cache")
        sb.Append(" FROM abaEigenschaften")
        sb.Append(" WHERE Mandant = @Mandant AND Typ = @Typ AND Eigenschaft = @Eigenschaft AND (Bereich = @Bereich OR Bereich = '*')")
        ' Descending order puts a specific area ahead of '*', which sorts below letters and
        ' digits, so e.g. for 'LAGER' a row 'LAGER' wins over the '*' row.
        sb.Append(" ORDER BY Bereich DESC")

        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sb.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), CType(man, MandantBase).Id)
        cmd.AppendInParameter("Typ", GetType(Int16), CShort(typ))
        cmd.AppendInParameter("Eigenschaft", GetType(Int32), eigenschaft)
        cmd.AppendInParameter("Bereich", GetType(String), bereich)

        Using rdr As IGenericReader = cmd.ExecuteReader()
            If rdr.Read Then

                ' Bereich is taken from the row, so a fallback hit carries '*' and not the
                ' requested area.
                Dim item As New PropertyItem(CType(man, MandantBase).Id, _
                                                eigenschaft, _
                                                typ, _
                                                ConversionHelper.ToString(rdr.Item("Bereich")), _
                                                ConversionHelper.ToString(rdr.Item("Bezeichnung")), _
                                                CType(ConversionHelper.ToInt16(rdr.Item("Datentyp")), UserDefinedFieldType), _
                                                ConversionHelper.ToBoolean(rdr.Item("Cache")))

                ' The raw column value goes straight into the field, bypassing the Wert setter, so
                ' the item is not marked dirty.
                item._wert = rdr.Item("Wert")

                Return item
            End If
        End Using

        ' No row: an empty item whose Cache is False, so PropertyManager does not cache the miss.
        Return New PropertyItem

    End Function

    ''' <summary>
    ''' Writes the item's value and name to its abaEigenschaften row; a row that does not exist yet is added.
    ''' </summary>
    Public Shared Sub UpdateProperty(ByVal man As Mandant, ByVal item As PropertyItem)

        Dim bereich As String = If(String.IsNullOrEmpty(item.Bereich), "*", item.Bereich)
        ' The UPDATE runs first; the INSERT runs only when it changed no row, because a count
        ' above zero leaves the loop.
        For Each sql As String In {"UPDATE abaEigenschaften SET Wert = @Wert, Bezeichnung = @Bezeichnung, Datentyp = @Datentyp, Cache = @Cache WHERE Mandant = @Mandant AND Typ = @Typ AND Eigenschaft = @Eigenschaft AND Bereich = @Bereich",
                                   "INSERT INTO abaEigenschaften (Mandant, Typ, Eigenschaft, Bereich, Bezeichnung, Wert, Datentyp, Cache) VALUES (@Mandant, @Typ, @Eigenschaft, @Bereich, @Bezeichnung, @Wert, @Datentyp, @Cache)"}
            Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql)
            cmd.AppendInParameter("Mandant", GetType(Int16), CType(man, MandantBase).Id)
            cmd.AppendInParameter("Typ", GetType(Int16), CShort(item.Typ))
            cmd.AppendInParameter("Eigenschaft", GetType(Int32), item.Eigenschaft)
            cmd.AppendInParameter("Bereich", GetType(String), bereich)
            cmd.AppendInParameter("Bezeichnung", GetType(String), item.Bezeichnung)
            ' The value is always written as text, whatever DatenTyp says.
            cmd.AppendInParameter("Wert", GetType(String), ConversionHelper.ToString(item.Wert))
            cmd.AppendInParameter("Datentyp", GetType(Int16), CShort(item.DatenTyp))
            cmd.AppendInParameter("Cache", GetType(Int16), If(item.Cache, -1S, 0S))
            If cmd.ExecuteNonQuery() > 0 Then Exit For
        Next

    End Sub

#End Region

End Class
#End Region
