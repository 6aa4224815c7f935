' Loads and saves the colli entries of one pallet reference, each identified by an ID and a GRAI.
' Loading clears the pallet's colli list and adds one colli per row, mapping quantity, GRAI and
' RowGuid through data2Object. When the object two Parent levels up holds exactly one batch, it
' also gives the colli a batch built from that one, carrying the colli's own quantity. Saving
' fills in a missing ID and RowGuid, writes the row and replaces the RowGuid with the stored one.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports belnetor.OfficeLine.Integration

''' <summary>
''' Data-Provider für die mde-Repräsentation einer Rferenz
''' </summary>
Public Class MdeBelegPositionReferenzPalColliDataProvider


    Public Shared Sub LoadMdeBelPosRefPalCollis(ByVal man As Mandant, ByVal mdePosRefPal As MdePositionRefPal, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)

        Dim reader As IGenericReader = Nothing

        Try
            'Liste eventuell vorhandener Elemente löschen
            For i As Integer = mdePosRefPal.MdePosRefPalCollis.Count - 1 To 0 Step -1
                ' Removal runs from the last index down so that the remaining indices stay valid
                ' while items are removed.
                mdePosRefPal.MdePosRefPalCollis.RemoveAt(i)
            Next i

            Dim rowCount As Integer = 0
            ' A zero count skips the select, leaving the pallet without collis.
            rowCount = CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowCount(SqlMdeBelegPositionReferenzPalColli.getTableName(saveMode), SqlMdeBelegPositionReferenzPal.getClauseMdePosRefPalCollis(man, mdePosRefPal, saveMode).ToString)

            If rowCount > 0 Then
                reader = CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(SqlMdeBelegPositionReferenzPalColli.MdeBelPosRefPalCollisSelect(man, mdePosRefPal, saveMode, aenderungsNummer))
                While reader.Read

                    Dim mdePosRefPalColli As MdePositionRefPalColli = mdePosRefPal.addMdePositionPaletteColli(reader.GetInt32("MdeBelPosPalColliID"), reader.GetString("GRAI"))
                    ' A Nothing result from the add aborts the whole load with error 5403. Its
                    ' text is the parent error prefix plus errAddColli formatted with the row's
                    ' GRAI.
                    If mdePosRefPalColli Is Nothing Then
                        Dim err As String = mdePosRefPal.Errors.ParentErrorPrefix & String.Format(My.Resources.errAddColli, reader.GetString("GRAI"))
                        Throw New OfficeLineException(5403, err)
                    End If

                    data2Object(man, mdePosRefPalColli, saveMode, reader)

                    ' Only exactly one batch two Parent levels up gives an unambiguous source.
                    ' With none or several, the colli gets no batch. Example: a single batch and a
                    ' colli with Menge 12 give the colli one new Charge built from that batch,
                    ' with Menge 12.
                    If mdePosRefPalColli.Parent.Parent.Chargen.Count = 1 Then
                        'Colli-Chargen anlegen !!! ausschließlich sinnvoll, wenn die Colli-Chargen aus der PME-Charge gebildet werden !!!
                        Dim ch As New belnetor.OfficeLine.Integration.Charge(mdePosRefPalColli.Parent.Parent.Chargen(0))
                        ch.Menge = mdePosRefPalColli.Colli.Menge
                        mdePosRefPalColli.Colli.Chargen.Add(ch)
                        ch = Nothing
                    End If

                    ' Marked unchanged after the optional batch has been attached, so the load
                    ' itself does not count as an edit.
                    mdePosRefPalColli.Dirty = False
                    mdePosRefPalColli = Nothing
                End While

            End If
        Catch ex As Exception
            Throw
        Finally
            ' Releases the reader even when an add or mapping error was thrown.
            ToolsErrors.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' Both keys are filled before the write. The ID comes from GetBelnetorTan when it is zero or
    ''' negative, and RowGuid becomes a fresh Guid string when it is Nothing or empty. After the
    ''' write, the RowGuid stored in the table replaces the local one.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Mandant, ByVal mdePosRefPalColli As MdePositionRefPalColli, ByVal saveMode As MdeEnum.MDE_SAVE_MODE)
        Try
            'TAN vergeben
            If mdePosRefPalColli.MdeBelPosPalColliID <= 0 Then mdePosRefPalColli.MdeBelPosPalColliID = BasicFunctions.GetBelnetorTan(man, "abaMdeBelegePositionenReferenzPalCollis", 1)

            If String.IsNullOrEmpty(mdePosRefPalColli.RowGuid) Then mdePosRefPalColli.RowGuid = Guid.NewGuid().ToString()
            'sichern
            SqlMdeBelegPositionReferenzPalColli.SaveCommand(man, mdePosRefPalColli, saveMode).ExecuteNonQuery()

            'RowGuid holen
            mdePosRefPalColli.RowGuid = ConversionHelper.ToString(CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPositionReferenzPalColli.getTableName(saveMode), SqlMdeBelegPositionReferenzPalColli.getClause(man, mdePosRefPalColli, saveMode).ToString, DBNull.Value))

            mdePosRefPalColli.Dirty = False
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Has no try block of its own, so a failing ReadKeys or column read propagates unchanged to
    ''' the load loop. Colli rows get no MdeFehler or MdeWarnungen handling here.
    ''' </summary>
    Private Shared Sub data2Object(ByVal man As Mandant, ByVal mdePosRefPalColli As MdePositionRefPalColli, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal reader As IGenericReader)


        'Schlüsselinfos lesen
        mdePosRefPalColli.ReadKeys(reader, saveMode)


        mdePosRefPalColli.Colli.Menge = reader.GetDecimal("Menge")
        mdePosRefPalColli.Colli.GRAI = reader.GetString("GRAI")

        'RowGuid
        mdePosRefPalColli.RowGuid = reader.GetValue("RowGuid").ToString()


    End Sub

End Class
