' Loads and saves the references of one MDE document position, together with the serial numbers,
' batches and pallets each reference owns. Loading clears the position's reference list and counts
' matching rows. For each row it creates a reference, maps its columns through data2Object, then
' has the serial-number, batch and pallet providers load that reference's children. Saving follows
' the same shape: it writes the reference row, saves every serial number, batch and pallet through
' their providers, and reads the RowGuid back. Children are handled in the same order in both
' directions: serial numbers, then batches, then pallets.
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Utilities
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.BelegEngine

''' <summary>
''' Data-Provider für die mde-Repräsentation einer Referenz
''' </summary>
Public Class MdeBelegPositionReferenzDataProvider
    Public Shared Sub LoadMdeBelegPositionReferenzen(ByVal man As Mandant, ByVal mdePos As MdeBelegPosition, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer)
        Dim reader As IGenericReader = Nothing
        Try
            'Liste eventuell vorhandener Elemente löschen
            mdePos.MdePosReferenzen.Clear()

            Dim rowCount As Integer = 0
            ' A zero count skips opening a reader, so a position without references ends with an
            ' empty list.
            rowCount = CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.RowCount(SqlMdeBelegPositionReferenz.getTableName(saveMode), SqlMdeBelegPosition.getClauseMdePosReferenzen(man, mdePos, saveMode).ToString)

            If rowCount > 0 Then
                reader = CType(man.MainDevice, GenericDevice).GenericConnection.ExecuteReader(SqlMdeBelegPositionReferenz.MdeBelPosReferenzenSelect(man, mdePos, saveMode, aenderungsNummer))
                While reader.Read
                    ' A new reference is added to the position for each row before its columns are
                    ' read, so a failing row leaves a partly filled entry in the list when the
                    ' exception propagates.
                    Dim mdePosRef As MdePositionReferenz = mdePos.addMdePositionReferenz()

                    data2Object(man, mdePosRef, saveMode, aenderungsNummer, reader)

                    ' The child loads come after data2Object, so the reference already holds its
                    ' keys when they run. The batch and pallet providers empty their own lists
                    ' first, so repeated loads do not duplicate children.
                    MdeBelegPositionReferenzSnDataProvider.LoadMdeBelPosRefSeriennummern(man, mdePosRef, saveMode, aenderungsNummer)
                    MdeBelegPositionReferenzChDataProvider.LoadMdeBelPosRefChargen(man, mdePosRef, saveMode, aenderungsNummer)
                    MdeBelegPositionReferenzPalDataProvider.LoadMdeBelPosRefPaletten(man, mdePosRef, saveMode, aenderungsNummer)

                    ' Reset after all three child loads, so the loaded reference counts as
                    ' unchanged.
                    mdePosRef.Dirty = False
                    mdePosRef = Nothing
                End While
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Releases the reader whether or not a row or a child load failed.
            ToolsErrors.DisposeReader(reader)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the batch, pallet and colli providers, this method assigns no ID itself; SaveCommand
    ''' is run with whatever key the reference already carries.
    ''' </summary>
    Public Shared Sub Save(ByVal man As Mandant, ByVal mdePosRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE)
        Try
            'sichern
            SqlMdeBelegPositionReferenz.SaveCommand(man, mdePosRef, saveMode).ExecuteNonQuery()

            'Seriennummern
            For i As Integer = 0 To mdePosRef.MdePosRefSeriennummern.Count - 1
                Dim mdePosRefSn As MdePositionRefSn = mdePosRef.MdePosRefSeriennummern(i)
                ' Each child is saved only after its parent row has been written. A failure in any
                ' child rethrows at once: later children are not saved and the reference keeps its
                ' Dirty state.
                MdeBelegPositionReferenzSnDataProvider.Save(man, mdePosRefSn, saveMode)
            Next i

            'Chargen
            For i As Integer = 0 To mdePosRef.MdePosRefChargen.Count - 1
                Dim mdePosRefCh As MdePositionRefCh = mdePosRef.MdePosRefChargen(i)
                MdeBelegPositionReferenzChDataProvider.Save(man, mdePosRefCh, saveMode)
            Next i

            'Paletten
            For i As Integer = 0 To mdePosRef.MdePosRefPaletten.Count - 1
                Dim mdePosRefPal As MdePositionRefPal = mdePosRef.MdePosRefPaletten(i)
                MdeBelegPositionReferenzPalDataProvider.Save(man, mdePosRefPal, saveMode)
            Next i

            'RowGuid holen
            mdePosRef.RowGuid = ConversionHelper.ToString(CType(man.MainDevice, GenericDevice).GenericConnection.Lookup.GetValue("RowGuid", SqlMdeBelegPositionReferenz.getTableName(saveMode), SqlMdeBelegPositionReferenz.getClause(man, mdePosRef, saveMode).ToString, DBNull.Value))

            ' Reached only after the reference row, all children and the RowGuid lookup succeeded.
            mdePosRef.Dirty = False
        Catch ex As Exception
            Throw
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Friend rather than Private, so other code in the same assembly can map a reference row. The
    ''' reader must be positioned on a row that carries all the columns read below.
    ''' </summary>
    Friend Shared Sub data2Object(ByVal man As Mandant, ByVal mdeposRef As MdePositionReferenz, ByVal saveMode As MdeEnum.MDE_SAVE_MODE, ByVal aenderungsNummer As Integer, ByVal reader As IGenericReader)
        Try
            'Schlüsselinfos lesen
            mdeposRef.ReadKeys(reader, saveMode)

            mdeposRef.ReferenzTyp = reader.GetString("ReferenzTyp")
            mdeposRef.ReferenzBelId = reader.GetInt32("ReferenzBelID")
            mdeposRef.Referenznummer = reader.GetString("Referenznummer")
            mdeposRef.ReferenzA0Empfaenger = reader.GetString("ReferenzA0Empfaenger")
            mdeposRef.ReferenzA1AdressNr = reader.GetInt32("ReferenzA1AdressNr")
            mdeposRef.Menge = reader.GetDecimal("Menge")
            mdeposRef.MengeBasis = reader.GetDecimal("MengeBasis")
            mdeposRef.MengeVerarbeitet = reader.GetDecimal("MengeVerarbeitet")
            mdeposRef.MengeBasisGescannt = reader.GetDecimal("MengeBasisGescannt")
            mdeposRef.VorPosId = reader.GetInt32("VorPosID")
            mdeposRef.Liefertermin = reader.GetDateTime("Liefertermin")
            mdeposRef.Kostenstelle = reader.GetString("Kostenstelle")
            mdeposRef.Kostentraeger = reader.GetString("Kostentraeger")
            mdeposRef.IstVerarbeitet = reader.GetDBBoolean("IstVerarbeitet")
            mdeposRef.BelPosIdELBELOR = reader.GetInt32("BelPosIdELBELOR")
            mdeposRef.BelIdELBELOR = reader.GetInt32("BelIdELBELOR")
            mdeposRef.BelegnummerELBELOR = reader.GetString("BelegnummerELBELOR")

            Dim fehler As String = reader.GetString("MdeFehler")
            Dim warnung As String = reader.GetString("MdeWarnungen")
            ' Non-empty stored messages become error or warning entries under code 5400; Nothing
            ' or empty texts are skipped.
            If Not String.IsNullOrEmpty(fehler) Then mdeposRef.Errors.AppendError(5400, fehler)
            If Not String.IsNullOrEmpty(warnung) Then mdeposRef.Errors.AppendWarning(5400, warnung)

            'RowGuid
            mdeposRef.RowGuid = reader.GetValue("RowGuid").ToString()

        Catch ex As Exception
            ' Any exception while reading is wrapped in OfficeLineException 5403. Example: with
            ' parent prefix P and original message X, the text is P, then the errLoadMdePosRef
            ' resource text, then " (X)"; the original exception object itself is not passed on.
            Dim err As String = mdeposRef.Errors.ParentErrorPrefix & My.Resources.errLoadMdePosRef
            err = err & " (" & ex.Message & ")"
            Throw New OfficeLineException(5403, err)
        End Try
    End Sub

End Class
