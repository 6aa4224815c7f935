' Copies pallet data into the print staging tables of a PalettenPrintAddIn's database before
' printing. PalettePrintHelper writes one row per pallet and takes a fresh DruckIndex for the
' connection. For position pallets it hands each pallet position to PalettePosPrintHelper with
' that DruckIndex and the caller's position index. PalettePosPrintHelper writes the position row,
' then one row per batch, serial number, container and container batch, and then recurses into
' sub-positions. All rows of one pallet therefore share ConnId, ID and DruckIndex, which is how
' they are joined back together.
Namespace PrintAddIn
    Public Class PalettePosPrintHelper

        Public Shared Function PrintPreparePosition(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal palettePos As belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettePosition, ByVal printAddIn As PalettenPrintAddIn, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, ByVal index As Integer, druckIndex As Integer) As Boolean

            ' Or evaluates every operand. If any of these three is missing, nothing is written and
            ' False is returned; palettePos itself is not checked.
            If man Is Nothing Or printAddIn Is Nothing Or beleg Is Nothing Then Return False

            Dim result As Boolean = True

            ' The WHERE 1=2 filter returns no rows but still yields the table's columns, which is
            ' all AddNew needs to build the new row.
            Dim rs As DAO.Recordset = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintPositionPalettenPos WHERE 1=2")
            rs.AddNew()
            ' ID and DruckIndex come from the caller and are repeated on every child row below.
            ' That is how batches, serial numbers and containers are tied to this position row.
            rs.Fields("ID").Value = index
            rs.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
            rs.Fields("DruckIndex").Value = druckIndex
            rs.Fields("Versandeinheit").Value = Paletten.BasicFunctions.FormatVersandeinheit(man, palettePos.Versandeinheit)
            rs.Fields("BelegJahr").Value = palettePos.Belegjahr
            rs.Fields("StID").Value = palettePos.StID
            rs.Fields("ReferenzStID").Value = palettePos.ReferenzStID
            rs.Fields("Stuecklistentyp").Value = palettePos.StuecklistenTyp
            rs.Fields("StuecklistenAndruck").Value = palettePos.StuecklistenAndruck
            rs.Fields("Artikelnummer").Value = palettePos.Artikelnummer
            rs.Fields("AuspraegungID").Value = palettePos.AuspraegungID
            rs.Fields("Bezeichnung1").Value = palettePos.Bezeichnung1
            rs.Fields("Bezeichnung2").Value = palettePos.Bezeichnung2
            rs.Fields("Menge").Value = palettePos.Menge
            rs.Fields("Mengeneinheit").Value = palettePos.Mengeneinheit
            rs.Fields("Langtext").Value = palettePos.Langtext
            rs.Update()
            rs.Close()

            ' Chargen
            For Each ch As Integration.Charge In palettePos.Chargen
                ' Each batch gets its own row; a position without batches writes none here.
                rs = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintPositionPalettenPosChargen WHERE 1=2")
                rs.AddNew()
                rs.Fields("ID").Value = index
                rs.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
                rs.Fields("DruckIndex").Value = druckIndex
                rs.Fields("Versandeinheit").Value = Paletten.BasicFunctions.FormatVersandeinheit(man, palettePos.Versandeinheit)
                rs.Fields("BelegJahr").Value = palettePos.Belegjahr
                rs.Fields("StID").Value = palettePos.StID
                rs.Fields("Charge").Value = ch.Charge
                rs.Fields("Menge").Value = ch.Menge
                rs.Update()
                rs.Close()
            Next

            ' Seriennummern
            For Each sn As Renlarex.OfficeLine.Wawi.LagerEngine.SeriennummernEintrag In palettePos.Seriennummern
                ' Each serial number entry becomes one row carrying the same position keys.
                rs = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintPositionPalettenPosSerienNr WHERE 1=2")
                rs.AddNew()
                rs.Fields("ID").Value = index
                rs.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
                rs.Fields("DruckIndex").Value = druckIndex
                rs.Fields("Versandeinheit").Value = Paletten.BasicFunctions.FormatVersandeinheit(man, palettePos.Versandeinheit)
                rs.Fields("BelegJahr").Value = palettePos.Belegjahr
                rs.Fields("StID").Value = palettePos.StID
                rs.Fields("SerienNr").Value = sn.Seriennummer
                rs.Update()
                rs.Close()
            Next

            ' Behälter
            For Each col As Integration.Colli In palettePos.Collis
                ' The container row is written before its batches, which carry the same ColliID so
                ' they can be matched to it.
                rs = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintPositionPalettenPosCollis WHERE 1=2")
                rs.AddNew()
                rs.Fields("ID").Value = index
                rs.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
                rs.Fields("DruckIndex").Value = druckIndex
                rs.Fields("Versandeinheit").Value = Paletten.BasicFunctions.FormatVersandeinheit(man, palettePos.Versandeinheit)
                rs.Fields("BelegJahr").Value = palettePos.Belegjahr
                rs.Fields("StID").Value = palettePos.StID
                rs.Fields("ColliID").Value = col.ColliId
                rs.Fields("GRAI").Value = col.GRAI
                rs.Fields("Menge").Value = col.Menge
                rs.Update()
                rs.Close()

                ' Hier die Chargen der positionen auf die Chargen des Collis übertragen, da diese bei Chargenreinen WEs sonst fehlen.
                If col.Chargen.Count = 0 Then
                    For Each ch As Integration.Charge In palettePos.Chargen
                        Dim tmpCharge As Integration.Charge = ch.Clone()
                        tmpCharge.Menge = col.Menge
                        col.Chargen.Add(tmpCharge)
                    Next
                End If

                For Each ch As Integration.Charge In col.Chargen
                    rs = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintPositionPalettenPosCollisChargen WHERE 1=2")
                    rs.AddNew()
                    rs.Fields("ID").Value = index
                    rs.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
                    rs.Fields("DruckIndex").Value = druckIndex
                    rs.Fields("Versandeinheit").Value = Paletten.BasicFunctions.FormatVersandeinheit(man, palettePos.Versandeinheit)
                    rs.Fields("BelegJahr").Value = palettePos.Belegjahr
                    rs.Fields("StID").Value = palettePos.StID
                    rs.Fields("ColliID").Value = col.ColliId
                    rs.Fields("Charge").Value = ch.Charge
                    rs.Fields("Menge").Value = ch.Menge
                    Try
                        ' Both optional columns sit in one Try. If ME cannot be set, the expiry
                        ' lookup is skipped too. Any failure is swallowed, so the row is still
                        ' saved with the fields set before it.
                        rs.Fields("ME").Value = palettePos.MengeBasisEinheit

                        ' The filter quotes article number and batch through ToSqlString, while
                        ' the Mandant id is inserted as a number. The read uses ReadUnCommitted,
                        ' so batch data not yet committed can be seen.
                        Dim lf As String = String.Format("Mandant = {0} AND Artikel = {1} AND Charge = {2}", man.Id.ToString(), Renlarex.Core.Tools.SqlStrings.ToSqlString(palettePos.Artikelnummer), Renlarex.Core.Tools.SqlStrings.ToSqlString(ch.Charge))
                        rs.Fields("Verfallsdatum").Value = man.MainDevice.GenericConnection.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen WITH (ReadUnCommitted)", lf)

                    Catch ex As Exception
                        ' kann sein das neues Feld noch nicht existiert
                    End Try
                    rs.Update()
                    rs.Close()
                Next
            Next

            ' ggf. Unterpositionen behandeln
            If palettePos.SubPositionen.Count > 0 Then
                ' Sub-positions reuse the same ID and DruckIndex, so their rows fall under the
                ' same pallet print entry. Once a call returns False, the remaining sub-positions
                ' are skipped.
                Dim len As Integer = palettePos.SubPositionen.Count
                For i As Integer = 0 To len - 1
                    Dim subPos As Paletten.PalettePosition = CType(palettePos.SubPositionen(i), Paletten.PalettePosition)

                    If result Then result = PrintPreparePosition(man, subPos, printAddIn, beleg, pos, index, druckIndex)
                Next
            End If

            Return result
        End Function
    End Class


    Public Class PalettePrintHelper

        Friend Shared Function PrintPreparePosition(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As belnetor.OfficeLine.Wawi.RENROZO.Paletten.Palette, ByVal printAddIn As PalettenPrintAddIn, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, ByVal posIndex As Integer) As Boolean

            ' Returning Nothing from a Boolean function yields False.
            If man Is Nothing Or printAddIn Is Nothing Or beleg Is Nothing Then Return Nothing

            Dim result As Boolean = True
            ' Each pallet gets the next DruckIndex of this connection, for example 4 when the
            ' highest so far is 3. That number becomes the DruckIndex of every position row
            ' written below.
            Dim plid As Integer = printAddIn.GetNextPrintIndex("abaTblPrintPositionPaletten", "DruckIndex")

            ' Paletten-Informationen
            Dim rs As DAO.Recordset = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintPositionPaletten WHERE 1=2")
            rs.AddNew()
            ' Looping over the recordset's fields sets only the columns the table actually has,
            ' matched without regard to case. A table lacking, for example, RFID or Lagerkennung
            ' is still filled without error. PrintPrepareBeleg instead addresses each column
            ' directly.
            For Each f As DAO.Field In rs.Fields
                If f.Name.ToUpper = "ID".ToUpper Then f.Value = posIndex
                If f.Name.ToUpper = "ConnId".ToUpper Then f.Value = man.MultiUserServiceMain.ConnectionId
                If f.Name.ToUpper = "DruckIndex".ToUpper Then f.Value = plid

                If f.Name.ToUpper = "BelID".ToUpper Then f.Value = pos.BelegHandle
                If f.Name.ToUpper = "BelPosID".ToUpper Then f.Value = pos.Handle
                ' The pallet row links to the document and position handles; the position sub-id
                ' is fixed at 0.
                If f.Name.ToUpper = "BelPosStID".ToUpper Then f.Value = 0

                If f.Name.ToUpper = "Versandeinheit".ToUpper Then f.Value = Paletten.BasicFunctions.FormatVersandeinheit(man, pal.Versandeinheit)
                If f.Name.ToUpper = "BelegJahr".ToUpper Then f.Value = pal.Belegjahr
                If f.Name.ToUpper = "Palette".ToUpper Then f.Value = Paletten.BasicFunctions.FormatPalettennummer(man, pal.PalId)
                If f.Name.ToUpper = "RFID".ToUpper Then f.Value = pal.RFID
                If f.Name.ToUpper = "Langtext".ToUpper Then f.Value = pal.Langtext
                If f.Name.ToUpper = "Nettogewicht".ToUpper Then f.Value = pal.Nettogewicht
                If f.Name.ToUpper = "Bruttogewicht".ToUpper Then f.Value = pal.Bruttogewicht
                If f.Name.ToUpper = "Taragewicht".ToUpper Then f.Value = pal.Taragewicht
                If f.Name.ToUpper = "LagerplatzID".ToUpper Then f.Value = pal.LagerplatzID
                ' Lagerkennung is looked up from the pallet's LagerplatzID each time the row is
                ' written.
                If f.Name.ToUpper = "Lagerkennung".ToUpper Then f.Value = Renlarex.OfficeLine.Wawi.Tools.LagerHelper.GetLagerkennung(man, pal.LagerplatzID)
            Next
            rs.Update()
            rs.Close()

            ' die Positionen der Paletten
            For i As Integer = 0 To pal.Positionen.Count - 1
                Dim palPos As Paletten.PalettePosition = pal.Positionen(i)
                ' posIndex becomes the ID and plid the DruckIndex of all position rows. After the
                ' first False the rest are skipped and False is returned.
                If result Then result = PalettePosPrintHelper.PrintPreparePosition(man, palPos, printAddIn, beleg, pos, posIndex, plid)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Writes only the pallet header for a pallet attached to the whole document. BelPosID and
        ''' BelPosStID are 0, no positions are written, and weights and storage place are left out.
        ''' It returns True whenever the three arguments are present and no write throws.
        ''' </summary>
        Public Shared Function PrintPrepareBeleg(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal pal As belnetor.OfficeLine.Wawi.RENROZO.Paletten.Palette, ByVal printAddIn As PalettenPrintAddIn, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal posIndex As Integer) As Boolean

            If man Is Nothing Or printAddIn Is Nothing Or beleg Is Nothing Then Return Nothing

            Dim result As Boolean = True
            ' The index is taken the same way as for position pallets, so document and position
            ' pallets of one connection draw from one DruckIndex sequence.
            Dim plid As Integer = printAddIn.GetNextPrintIndex("abaTblPrintPositionPaletten", "DruckIndex")

            ' Paletten-Informationen
            Dim rs As DAO.Recordset = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintPositionPaletten WHERE 1=2")
            rs.AddNew()
            rs.Fields("ID").Value = posIndex
            rs.Fields("ConnId").Value = man.MultiUserServiceMain.ConnectionId
            rs.Fields("DruckIndex").Value = plid
            rs.Fields("BelID").Value = beleg.Handle
            rs.Fields("BelPosID").Value = 0
            rs.Fields("BelPosStID").Value = 0
            rs.Fields("Versandeinheit").Value = Paletten.BasicFunctions.FormatVersandeinheit(man, pal.Versandeinheit)
            rs.Fields("BelegJahr").Value = pal.Belegjahr
            rs.Fields("Palette").Value = Paletten.BasicFunctions.FormatPalettennummer(man, pal.PalId)
            rs.Fields("Langtext").Value = pal.Langtext
            rs.Fields("RFID").Value = pal.RFID
            rs.Update()
            rs.Close()

            Return result
        End Function
    End Class
End Namespace
