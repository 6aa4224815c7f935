' Loads and saves the batch (Charge) entries that belong to one position reference of an MDE
' document, using the table chosen by the save mode. Loading empties the reference's batch list
' and counts matching rows. When there is at least one row it opens a reader, builds one batch per
' row through data2Object and then loads that batch's analyses through the analysis provider.
' Saving writes the batch row, then each of its analyses, then reads the stored RowGuid back. A
' batch is marked unchanged only after all of these steps have succeeded.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.Extension

''' <summary>
''' Data-Provider für die mde-Repräsentation einer Ref.-Charge
''' </summary>
Public Class MdeBelegPositionReferenzChDataProvider

    Public Shared Sub LoadMdeBelPosRefChargen(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)
        Dim reader As IGenericReader = Nothing
        Try
            'Liste eventuell vorhandener Elemente löschen
            For i As Integer = mdePosRef.MdePosRefChargen.Count - 1 To 0 Step -1
                ' Removing from the highest index down keeps the indices of the items not yet
                ' removed unchanged, so every entry goes.
                mdePosRef.MdePosRefChargen.RemoveAt(i)
            Next i

            Dim rowCount As Integer = 0
            ' A count of zero skips the select entirely, so a reference without batches ends with
            ' an empty list and the reader stays Nothing.
            rowCount = CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowCount(SqlMdeBelegPositionReferenzCh.getTableName(saveMode), SqlMdeBelegPositionReferenz.getClauseMdePosRefChargen(man, mdePosRef, saveMode).ToString)

            If rowCount > 0 Then
                reader = CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(SqlMdeBelegPositionReferenzCh.MdeBelPosRefChargenSelect(man, mdePosRef, saveMode, aenderungsNummer))
                While reader.Read
                    Try
                        'Positionsreferenzcharge anlegen
                        Dim mdePosRefCh As MdePositionRefCh = mdePosRef.AddMdePositionCharge(reader.GetString("Charge"))

                        ' Fills the batch that was just added under the row's Charge value with
                        ' its keys, expiry date, quantity, messages and RowGuid.
                        data2Object(man, mdePosRefCh, saveMode, reader)

                        'Analysen lesen
                        MdeBelegPositionReferenzChAnalyseDataProvider.LoadMdeBelPosRefChargenAnalysen(man, mdePosRefCh, saveMode, aenderungsNummer)
                        ' Reset only after the analyses are loaded, so the freshly read batch
                        ' counts as unchanged until it is edited.
                        mdePosRefCh.Dirty = False
                        mdePosRefCh = Nothing
                    Catch ex As Exception
                        Throw
                    End Try
                End While
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on failure, so the reader is released even if mapping a row
            ' throws.
            ToolsErrors.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' A new ID comes from GetBelnetorTan only when MdeBelPosChID is zero or negative, so an
    ''' existing ID is kept across repeated saves. The analyses are written only after the batch row
    ''' itself.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Mandant, ByVal mdePosRefCh As MdePositionRefCh, ByVal saveMode As MdeEnum.MDE_SAVE_MODE)
        Try
            'TAN vergeben
            If mdePosRefCh.MdeBelPosChID <= 0 Then mdePosRefCh.MdeBelPosChID = Integration.BasicFunctions.GetBelnetorTan(man, "abaMdeBelegePositionenReferenzCh", 1)

            'sichern
            SqlMdeBelegPositionReferenzCh.SaveCommand(man, mdePosRefCh, saveMode).ExecuteNonQuery()

            'Analysen
            For i As Integer = 0 To mdePosRefCh.MdePosRefChargenAnalysen.Count - 1
                Dim mdePosRefChAnalyse As MdePositionRefChAnalyse = mdePosRefCh.MdePosRefChargenAnalysen(i)
                MdeBelegPositionReferenzChAnalyseDataProvider.Save(man, mdePosRefChAnalyse, saveMode)
            Next i

            'RowGuid holen
            mdePosRefCh.RowGuid = ConversionHelper.ToString(CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPositionReferenzCh.getTableName(saveMode), SqlMdeBelegPositionReferenzCh.getClause(man, mdePosRefCh, saveMode).ToString, DBNull.Value))

            ' Reached only if the batch write, every analysis save and the RowGuid lookup all
            ' succeeded; any exception is rethrown and leaves Dirty as it was.
            mdePosRefCh.Dirty = False
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Expects the reader to be on a row with the columns Charge, Verfallsdatum, Menge, MdeFehler,
    ''' MdeWarnungen and RowGuid.
    ''' </summary>
    Private Shared Sub data2Object(ByVal man As Mandant, ByVal mdeposRefCh As MdePositionRefCh, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal reader As IGenericReader)
        Try
            'Schlüsselinfos lesen
            mdeposRefCh.ReadKeys(reader, saveMode)
        Catch ex As Exception
            Throw
        End Try

        mdeposRefCh.Charge = reader.GetString("Charge")
        mdeposRefCh.Verfallsdatum = reader.GetDateTime("Verfallsdatum")
        mdeposRefCh.Menge = reader.GetDecimal("Menge")

        Dim fehler As String = reader.GetString("MdeFehler")
        Dim warnung As String = reader.GetString("MdeWarnungen")
        ' Stored error and warning texts are attached again under code 5400; a Nothing or empty
        ' text adds no entry.
        If Not String.IsNullOrEmpty(fehler) Then mdeposRefCh.Errors.AppendError(5400, fehler)
        If Not String.IsNullOrEmpty(warnung) Then mdeposRefCh.Errors.AppendWarning(5400, warnung)

        'RowGuid
        mdeposRefCh.RowGuid = reader.GetValue("RowGuid").ToString()

    End Sub

End Class
