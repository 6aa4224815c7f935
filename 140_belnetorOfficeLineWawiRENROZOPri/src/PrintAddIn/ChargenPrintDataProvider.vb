' Moves batch (Charge) data into the print database (printAddIn.DbTarget) for a document printout,
' and reads it back. Every query and every written row is keyed by the session's
' MultiUserServiceMain.ConnectionId, so rows from different connections stay apart in the shared
' print tables. The read functions return open DAO recordsets from
' tblPrintPositionArtikel/tblPrintMain and tblPrintCharge, and UpdatePrintChargeVerfallsdatum
' writes an expiry date found by GetChargenVerfallsdatum into tblPrintCharge. WriteChargenDetails
' merges one row per article and batch into abaTblPrintChargenDetails, adding quantities and
' position and pallet lists on each call. WriteChargenAnalyse adds one row per analysis value to
' abaTblPrintChargenAnalysen. Both write functions are gated by the article's
' USER_DruckAnalysezertifikat field.
Imports Renlarex.OfficeLine.Data
Imports System.Text
Imports System.Runtime.CompilerServices
Imports belnetor.OfficeLine.Integration
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Imports belnetor.Sage100.Integration.Telrirel
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions
Imports belnetor.OfficeLine.Integration.Paletten

Namespace PrintAddIn
''' <summary>
''' Holds only Shared members and no state of its own; each call works through the ChargenPrintAddIn
''' it is passed, whose DbTarget holds the print tables.
''' </summary>
Public Class ChargenPrintDataProvider

#Region "Druckdaten ermitteln"
    ''' <summary>
    ''' Daten zur Artikelposition der Charge ermitteln
    ''' </summary>
    ''' <param name="man">Mandantenobjekt</param>
    ''' <returns>Recordset mit den Daten</returns>
    Friend Shared Function GetPrintArtikelRecordsetForCharge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal printAddIn As ChargenPrintAddIn, ByVal chargeId As Integer, ByVal previousChargeId As Integer) As DAO.Recordset
        ' The argument checks throw rather than returning an empty result, because the query needs
        ' both the connection id and the target database.
        If man Is Nothing Then
            Throw New ArgumentNullException(NameOf(man))
        End If
        If printAddIn Is Nothing Then
            Throw New ArgumentNullException(NameOf(printAddIn))
        End If
        Try
            Dim sbSql As New Text.StringBuilder
            ' TOP 1 together with ORDER BY ID DESC returns the article row with the highest ID
            ' strictly between previousChargeId and chargeId. Example: previousChargeId 10,
            ' chargeId 15 and article rows with IDs 8, 12 and 14 give row 14. If chargeId -
            ' previousChargeId is 1 or less, the recordset is empty.
            sbSql.Append("SELECT TOP 1 tA.ID, tA.Artikelnummer")
            sbSql.AppendFormat(" FROM {0} AS tA INNER JOIN {1} AS tM", _
                               "tblPrintPositionArtikel", _
                               "tblPrintMain")
            ' The join requires both ConnID and ID to match, so only article rows that have a
            ' tblPrintMain row with the same ID are found.
            sbSql.Append(" ON tM.ConnID = tA.ConnID AND tM.ID = tA.ID")
            sbSql.AppendFormat(" WHERE tA.ConnID = {0}", man.MultiUserServiceMain.ConnectionId)
            sbSql.AppendFormat(" AND tA.ID > {0}", previousChargeId)
            sbSql.AppendFormat(" AND tA.ID < {0}", chargeId)
            ' Only main rows whose PrintPosType equals 21 count. The value is passed as a Short.
            sbSql.AppendFormat(" AND tM.PrintPosType = {0}", CShort(21))
            sbSql.Append(" ORDER BY tA.ID DESC")

            ' The caller receives the open recordset and is responsible for closing it.
            Return printAddIn.DbTarget.OpenRecordset(sbSql.ToString)
        Catch ex As Exception
            ' A bare Throw rethrows the exception with its original stack trace, so the Try block
            ' adds nothing to the error path.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Daten sofern nicht vorhanden erstellen
    ''' </summary>
    ''' <param name="man">Mandantenobjekt</param>
    ''' <returns>Recordset mit den Daten</returns>
    Friend Shared Function GetPrintChargenRecordset(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal printAddIn As ChargenPrintAddIn) As DAO.Recordset
        If man Is Nothing Then
            Throw New ArgumentNullException(NameOf(man))
        End If
        If printAddIn Is Nothing Then
            Throw New ArgumentNullException(NameOf(printAddIn))
        End If
        Try
            Dim sbSql As New StringBuilder
            ' Reads every batch row of the current connection. The table is not filtered by
            ' document or article.
            sbSql.AppendFormat("SELECT ID, Charge FROM {0} ", "tblPrintCharge")
            sbSql.AppendFormat(" WHERE ConnID = {0}", man.MultiUserServiceMain.ConnectionId)
            ' Sorting by ID and then Charge returns the batches in the order of their print IDs.
            sbSql.Append(" ORDER BY ID, Charge")
            Return printAddIn.DbTarget.OpenRecordset(sbSql.ToString)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Update-Funktionen"

    ''' <summary>
    ''' Ermitteln des Hersteller-Verfallsdatums der Charge aus der Tabelle ELBELORChargen. Für eine korrekte Ermittlung des Haltbarkeitsdatums
    ''' </summary>
    ''' <param name="man">Instanz der Mandant-Klasse</param>
    ''' <param name="artikel">Artikelnummer</param>
    ''' <param name="charge">Chargencode</param>
    ''' <returns>Das Verfallsdatum der Charge</returns>
    Friend Shared Function GetChargenVerfallsdatum(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal artikel As String, ByVal charge As String) As Date
        'Verfallsdatum aus Chargendetail ermitteln
        If man Is Nothing Then
            Throw New ArgumentNullException(NameOf(man))
        End If

        Dim mhd As System.DateTime
        Dim sbWhere As Text.StringBuilder

        sbWhere = New StringBuilder()
        ' Artikel and Charge go through ToSqlString for quoting, while man.Id is inserted as a
        ' number without quotes.
        sbWhere.AppendFormat("Mandant = {0} AND Artikel = {1} AND Charge = {2}",
                 man.Id, Renlarex.Core.Tools.SqlStrings.ToSqlString(artikel), Renlarex.Core.Tools.SqlStrings.ToSqlString(charge))

        ' The looked-up value passes through ConversionHelper.ToDateTime. Nothing here checks for
        ' a missing ELBELORChargen row, so that case depends on the conversion helper.
        mhd = ConversionHelper.ToDateTime(man.MainDevice.GenericConnection.Lookup.GetDateTime("Verfallsdatum", "ELBELORChargen", sbWhere.ToString()))

        Return mhd
    End Function

    ''' <summary>
    ''' Writes mhd into Verfallsdatum of the tblPrintCharge row that has this connection and ID
    ''' chargeId. If no row matches, the UPDATE changes nothing and raises no error.
    ''' </summary>
    Friend Shared Sub UpdatePrintChargeVerfallsdatum(ByVal man As Renlarex.OfficeLine.Engine.Mandant, printAddIn As ChargenPrintAddIn, ByVal chargeId As Integer, ByVal mhd As Date)

        If man Is Nothing Then
            Throw New ArgumentNullException(NameOf(man))
        End If
        If printAddIn Is Nothing Then
            Throw New ArgumentNullException(NameOf(printAddIn))
        End If

        Try
            ' A date that DateTimeHelper.IsValidDate rejects skips the update silently, so the
            ' column keeps its old value.
            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(mhd) Then
                Dim sbWhere As New Text.StringBuilder
                sbWhere.AppendFormat("ConnID = {0} AND ID = {1}", man.MultiUserServiceMain.ConnectionId, chargeId)
                ' In Druck-Datenbank updaten
                Dim sbSql As New Text.StringBuilder
                ' DateToJet turns the date into a literal for the Jet SQL text. The connection id
                ' and chargeId are numbers and need no quoting.
                sbSql.AppendFormat("UPDATE {0} SET Verfallsdatum = {1} WHERE {2}", "tblPrintCharge", _
                                   Renlarex.Core.Tools.DateTimeHelper.DateToJet(mhd), sbWhere.ToString)
                printAddIn.DbTarget.Execute(sbSql.ToString)
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Chargen-Details schreiben
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="pos">Beleg-Position</param>
    ''' <param name="charge">Chargencode</param>
    ''' <param name="printAddIn">Druck-Addin mit Datenbankcode</param>
    ''' <param name="posIndex">Index der Position in Bezug auf die Artikelposition</param>
    ''' <returns>True, wenn erfolgreich, sonst False</returns>
    Friend Shared Function WriteChargenDetails(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                               ByVal pos As AbfBelegPositionsBaseElement, _
                                               ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, _
                                               ByVal printAddIn As ChargenPrintAddIn, _
                                               ByVal posIndex As Integer) As Boolean
        'Pruefen, ob Chargen ausgegeben werden sollen
        If man Is Nothing OrElse printAddIn Is Nothing OrElse pos Is Nothing OrElse charge Is Nothing Then
            ' Missing arguments count as success. Nothing is written and the caller sees True.
            Return True
        End If

        ' The article's USER_DruckAnalysezertifikat decides the output. 0 skips, 1 always writes,
        ' 2 writes only when the customer account has the same flag set, and any other value falls
        ' through to Case Else and writes as well.
        Dim acDruckflag As Integer = ConversionHelper.ToInt16(pos.BelegPosition.ArtikelItem(man).UserDefinedFields.Item("USER_DruckAnalysezertifikat").Value)
        Select Case acDruckflag
            Case 0
                Return True

            Case 1

            Case 2 'beim Kunden...
                ' The null-conditional ?. stops a missing account from throwing here. The
                ' resulting Nothing is left to ConversionHelper.ToBoolean.
                Dim lKundePositionen As Boolean = ConversionHelper.ToBoolean(pos.BelegPosition.Parent.KontokorrentItem(man)?.UserDefinedFields.Item("USER_DruckAnalysezertifikat").Value)
                If Not lKundePositionen Then
                    Return True
                End If
            Case Else
        End Select

        '###############################################################################################################
        Dim rstDruck As DAO.Recordset = Nothing
        Try
            Dim sbWhere As New StringBuilder
            ' The key is connection, article number and batch code, so every position that
            ' delivers the same article batch merges into one details row.
            sbWhere.AppendFormat("ConnID = {0} AND Artikelnummer = {1} AND Charge = {2}", _
                                  man.MultiUserServiceMain.ConnectionId, SqlStrings.ToSqlString(pos.Artikelnummer), SqlStrings.ToSqlString(charge.Charge))

            Dim existsRow As Boolean
            ' existsRow decides whether the row is edited or inserted. In the loop below it also
            ' decides which fields are written only once.
            If printAddIn.RowExists("abaTblPrintChargenDetails", sbWhere.ToString) Then
                existsRow = True
            Else
                existsRow = False
            End If

            Dim sbSQL As New StringBuilder
            Dim druckIndex As Integer
            If existsRow Then
                sbSQL.AppendFormat("SELECT * FROM {0} WHERE {1}", "abaTblPrintChargenDetails", sbWhere.ToString)
                rstDruck = printAddIn.DbTarget.OpenRecordset(sbSQL.ToString)
                rstDruck.Edit()
            Else
                ' A print index is taken only for a new row. On the edit path druckIndex stays 0,
                ' but DruckIndex is then never written.
                druckIndex = printAddIn.GetNextPrintIndex("abaTblPrintChargenDetails", "DruckIndex")
                ' WHERE 1=2 opens an empty recordset that still carries the table's columns, ready
                ' for AddNew.
                sbSQL.AppendFormat("SELECT * FROM {0} WHERE 1=2", "abaTblPrintChargenDetails")
                rstDruck = printAddIn.DbTarget.OpenRecordset(sbSQL.ToString)
                rstDruck.AddNew()
            End If

            ' Matching each column by its upper-cased name makes the fill independent of column
            ' order. A name the table does not have simply never matches.
            For Each fld As DAO.Field In rstDruck.Fields
                ' Identity, document and description fields are set only on insert. A merged row
                ' keeps the values of the position that created it.
                If Not existsRow Then
                    If fld.Name.ToUpper = "ConnId".ToUpper Then fld.Value = man.MultiUserServiceMain.ConnectionId
                    If fld.Name.ToUpper = "ID".ToUpper Then fld.Value = posIndex
                    If fld.Name.ToUpper = "Artikelnummer".ToUpper Then fld.Value = pos.Artikelnummer
                    If fld.Name.ToUpper = "Charge".ToUpper Then fld.Value = charge.Charge
                    If fld.Name.ToUpper = "Verfallsdatum".ToUpper Then
                        ' vorläufig Virtuelle Daten verhindern...
                        Dim vdat As DateTime = DateTime.MinValue
                        Dim fabelid As Integer = 0
                        ' ChargeGetDetails fills vdat and fabelid by reference. When it returns
                        ' False, Verfallsdatum and FABelID are not assigned.
                        If ChargenFunctions.ChargeGetDetails(man, pos.Artikelnummer, pos.AuspraegungsHandle, charge.Charge, _
                                                             vdat, Nothing, False, 0, DateTime.MinValue, Nothing, fabelid, 0, 0, DateTime.MinValue) Then
                            If Renlarex.Core.Tools.DateTimeHelper.IsValidDate(vdat) Then
                                fld.Value = vdat
                            Else
                                fld.Value = DBNull.Value
                            End If
                            ' The empty Catch swallows the error when the table has no FABelID
                            ' column, so the rest of the row is still written.
                            Try
                                rstDruck.Fields.Item("FABelID").Value = fabelid  ' Mussen wir erst mal testen, ob vorhanden..... wahrscheinlich nicht!
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                    If fld.Name.ToUpper = "DruckIndex".ToUpper Then fld.Value = druckIndex
                    If fld.Name.ToUpper = "BelID".ToUpper Then
                        fld.Value = pos.BelegHandle
                    End If
                    If fld.Name.ToUpper = "Bezeichnung1".ToUpper Then
                        fld.Value = pos.Bezeichnung1
                    End If
                    If fld.Name.ToUpper = "Bezeichnung2".ToUpper Then
                        fld.Value = pos.Bezeichnung2
                    End If
                    ' pos is either a document position or a bill-of-materials line. For a BOM
                    ' line the document header is reached through BelegStueckliste.Parent.Parent.
                    If pos.istBelegPosition Then
                        If fld.Name.ToUpper = "Belegnummer".ToUpper Then fld.Value = pos.BelegPosition.Parent.BelegnummerFormatiert
                        If pos.BelegPosition.Parent.BelegHandleReferenzbelegeCount > 0 Then
                        End If
                        If fld.Name.ToUpper = "ReferenzBelID".ToUpper Then fld.Value = pos.BelegPosition.Parent.HandleReferenzbeleg
                        If fld.Name.ToUpper = "Referenznummer".ToUpper Then fld.Value = pos.BelegPosition.Parent.Referenznummer
                        If fld.Name.ToUpper = "Referenzzeichen".ToUpper Then fld.Value = pos.BelegPosition.Parent.Referenzzeichen
                    Else
                        If fld.Name.ToUpper = "Belegnummer".ToUpper Then fld.Value = pos.BelegStueckliste.Parent.Parent.BelegnummerFormatiert
                        If pos.BelegStueckliste.Parent.Parent.BelegHandleReferenzbelegeCount > 0 Then
                        End If
                        If fld.Name.ToUpper = "ReferenzBelID".ToUpper Then fld.Value = pos.BelegStueckliste.Parent.Parent.HandleReferenzbeleg
                        If fld.Name.ToUpper = "Referenznummer".ToUpper Then fld.Value = pos.BelegStueckliste.Parent.Parent.Referenznummer
                        If fld.Name.ToUpper = "Referenzzeichen".ToUpper Then fld.Value = pos.BelegStueckliste.Parent.Parent.Referenzzeichen
                    End If

                End If
                ' Each call adds this position's handle, on insert and on edit alike, so a batch
                ' spread over handles 5 and 7 gives "5, 7". Unlike the pallet lists, no check
                ' prevents the same handle from being added twice.
                If fld.Name.ToUpper = "BelPosIDs".ToUpper Then
                    Dim s As String = ConversionHelper.ToString(fld.Value)
                    If String.IsNullOrEmpty(s) Then
                        fld.Value = pos.Handle.ToString
                    Else
                        fld.Value = s & ", " & pos.Handle.ToString
                    End If
                End If
                ' A BOM line is written as the parent position number followed by its Sortierung
                ' in brackets, for example "3(2)" beside a plain "4".
                If fld.Name.ToUpper = "Positionsnummern".ToUpper Then
                    Dim s As String = ConversionHelper.ToString(fld.Value)
                    If pos.istBelegPosition Then
                        If String.IsNullOrEmpty(s) Then
                            fld.Value = pos.BelegPosition.Positionsnummer
                        Else
                            fld.Value = s & ", " & pos.BelegPosition.Positionsnummer
                        End If
                    Else
                        If String.IsNullOrEmpty(s) Then
                            fld.Value = pos.BelegStueckliste.Parent.Positionsnummer & "(" & pos.BelegStueckliste.Sortierung & ")"
                        Else
                            fld.Value = s & ", " & pos.BelegStueckliste.Parent.Positionsnummer & "(" & pos.BelegStueckliste.Sortierung & ")"
                        End If
                    End If
                End If
                If fld.Name.ToUpper = "LiefermengeBasis".ToUpper Then
                    Dim pmenge As Decimal         ' in Position enthaltene Menge
                    Dim chmenge As Decimal        ' in Chargencode enthaltene Menge
                    Dim pmengeHandel As Decimal   ' in Position enthaltene Menge
                    pmengeHandel = 0
                    Dim chmengeHandel As Decimal   ' in Chargencode enthaltene Menge
                    chmengeHandel = 0
                    Dim pmengeNks As Short
                    pmengeNks = 0

                    ' pmenge is the position's quantity in base units and chmenge is this batch's
                    ' share of it. Both are then converted into the unit the document position is
                    ' entered in.
                    pmenge = pos.MengeBasis
                    chmenge = charge.Menge
                    If pos.istBelegPosition Then
                        ' Basis keeps the base quantities. Handelseinheit converts with
                        ' UmrechnungsfaktorHandelME, and Verpackung with that factor times
                        ' VKUmrechnungsfaktorVerpackungsME, each together with the decimal places
                        ' of that unit. Any other Mengenart leaves the converted quantities and
                        ' Nks at 0.
                        Select Case pos.BelegPosition.Mengenart
                            Case Renlarex.OfficeLine.Engine.ArtikelMengenart.Basis
                                pmengeHandel = pmenge
                                chmengeHandel = chmenge
                                pmengeNks = pos.MengeBasisNks
                            Case Renlarex.OfficeLine.Engine.ArtikelMengenart.Handelseinheit
                                pmengeHandel = ArtikelMengen.Transform(pmenge, pos.BelegPosition.UmrechnungsfaktorHandelME, False, pos.BelegPosition.MengeHandelNks, 0)
                                chmengeHandel = ArtikelMengen.Transform(chmenge, pos.BelegPosition.UmrechnungsfaktorHandelME, False, pos.BelegPosition.MengeHandelNks, 0)
                                pmengeNks = pos.BelegPosition.MengeHandelNks
                            Case Renlarex.OfficeLine.Engine.ArtikelMengenart.Verpackung
                                pmengeHandel = ArtikelMengen.Transform(pmenge, pos.BelegPosition.UmrechnungsfaktorHandelME * pos.BelegPosition.VKUmrechnungsfaktorVerpackungsME, False, pos.BelegPosition.VKMengeVerpackungNks, 0)
                                chmengeHandel = ArtikelMengen.Transform(chmenge, pos.BelegPosition.UmrechnungsfaktorHandelME * pos.BelegPosition.VKUmrechnungsfaktorVerpackungsME, False, pos.BelegPosition.VKMengeVerpackungNks, 0)
                                pmengeNks = pos.BelegPosition.VKMengeVerpackungNks
                        End Select
                    Else
                        ' BOM lines are not converted, so the unit quantities equal the base
                        ' quantities.
                        pmengeHandel = pmenge
                        chmengeHandel = chmenge
                        pmengeNks = pos.BelegStueckliste.MengeBasisNks
                    End If
                    ' Any error in this block is swallowed, so a missing quantity column does not
                    ' stop the row from being saved.
                    Try
                        ' Delivery quantities and units are set only when the row is created. A
                        ' merged row therefore shows the first position's delivery quantity, while
                        ' the batch quantities below keep adding up.
                        If Not existsRow Then
                            rstDruck.Fields.Item("LiefermengeBasis").Value = ConversionHelper.ToDecimal(rstDruck.Fields.Item("LiefermengeBasis").Value) + pmenge
                            rstDruck.Fields.Item("LiefermengeBasisME").Value = pos.BasisMengeneinheit
                            rstDruck.Fields.Item("Liefermenge").Value = ConversionHelper.ToDecimal(rstDruck.Fields.Item("Liefermenge").Value) + pmengeHandel
                            rstDruck.Fields.Item("LiefermengeNks").Value = pmengeNks

                            If pos.istBelegPosition Then
                                rstDruck.Fields.Item("LiefermengeME").Value = pos.BelegPosition.Mengeneinheit
                                rstDruck.Fields.Item("ChargenmengeME").Value = pos.BelegPosition.Mengeneinheit
                            Else
                                rstDruck.Fields.Item("LiefermengeME").Value = pos.BelegStueckliste.MengeneinheitBasis
                                rstDruck.Fields.Item("ChargenmengeME").Value = pos.BelegStueckliste.MengeneinheitBasis
                            End If
                            rstDruck.Fields.Item("ChargenmengeBasisME").Value = pos.BasisMengeneinheit
                            rstDruck.Fields.Item("ChargenmengeNks").Value = pmengeNks
                        End If
                        ' The batch quantities add up on every call. Example: a batch first seen
                        ' with chmenge 4 and then with 6 ends with ChargenmengeBasis 10.
                        rstDruck.Fields.Item("ChargenmengeBasis").Value = ConversionHelper.ToDecimal(rstDruck.Fields.Item("ChargenmengeBasis").Value) + chmenge
                        rstDruck.Fields.Item("Chargenmenge").Value = ConversionHelper.ToDecimal(rstDruck.Fields.Item("Chargenmenge").Value) + chmengeHandel
                    Catch ex As Exception
                        'do nothing
                    End Try
                End If
                ' Paletten-Zusatzinfo
                If fld.Name.ToUpper = "PalettennummernKurz".ToUpper Then
                    ' Loads the pallets of the document position (for a BOM line, of its parent
                    ' position). It then adds the short and long pallet number of every pallet
                    ' position that has the same article and the same batch code.
                    Dim pall As belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenCollection
                    Dim s As String
                    If pos.istBelegPosition Then
                        pall = belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider.GetPaletten(man, pos.BelegPosition)
                    Else
                        pall = belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettenDataProvider.GetPaletten(man, pos.BelegStueckliste.Parent)
                    End If
                    If pall IsNot Nothing Then
                        For Each p As belnetor.OfficeLine.Wawi.RENROZO.Paletten.Palette In pall
                            For Each pp As belnetor.OfficeLine.Wawi.RENROZO.Paletten.PalettePosition In p.Positionen
                                If pp.Artikelnummer = pos.Artikelnummer Then
                                    For Each ch As belnetor.OfficeLine.Integration.Charge In pp.Chargen
                                        ' Equals compares the batch codes exactly, case included.
                                        If ch.Charge.Equals(charge.Charge) Then
                                            Dim paN As String = belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions.Versandeinheit2Palettennummer(man, pp.Versandeinheit)
                                            Dim paL As String = belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions.FormatVersandeinheit(man, pp.Versandeinheit)
                                            'Kurz'
                                            s = ConversionHelper.ToString(rstDruck.Fields.Item("PalettennummernKurz").Value)
                                            ' The list is split on ", " and a number is appended
                                            ' only if it is not already there. Example: "P1, P2"
                                            ' plus P2 stays the same, while plus P3 it becomes
                                            ' "P1, P2, P3".
                                            If String.IsNullOrEmpty(s) Then
                                                rstDruck.Fields.Item("PalettennummernKurz").Value = paN
                                            ElseIf Array.IndexOf(s.Split(New String() {", "}, StringSplitOptions.None), paN) < 0 Then
                                                rstDruck.Fields.Item("PalettennummernKurz").Value = s & ", " & paN
                                            End If
                                            'Lang'
                                            s = ConversionHelper.ToString(rstDruck.Fields.Item("PalettennummernLang").Value)
                                            If String.IsNullOrEmpty(s) Then
                                                rstDruck.Fields.Item("PalettennummernLang").Value = paL
                                            ElseIf Array.IndexOf(s.Split(New String() {", "}, StringSplitOptions.None), paL) < 0 Then
                                                rstDruck.Fields.Item("PalettennummernLang").Value = s & ", " & paL
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    End If
                End If
            Next
            ' Update saves either the Edit or the AddNew begun above. The recordset is then
            ' closed, because this function opened it.
            rstDruck.Update()
            rstDruck.Close()
            Return True

        Catch ex As Exception
            ' Errors are logged and reported as False instead of being thrown, and the recordset
            ' is closed through the helper that ignores errors.
            belnetor.OfficeLine.Wawi.RENROZO.Paletten.TraceLog.LogException(ex)
            CloseRecordset(rstDruck)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Chargen-Analysen schreiben
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="printAddIn">Druck-Addin mit Datenbankcode</param>
    ''' <param name="pos">Artikel-Beleg-Position bzw. Stückliste</param>
    ''' <param name="charge">Chargencode</param>
    ''' <param name="chargenAnalyse">Chargen-Analyse</param>
    ''' <param name="posIndex">Index der Position in Bezug auf die Artikelposition</param>
    ''' <returns>True, wenn erfolgreich, sonst False</returns>
    Friend Shared Function WriteChargenAnalyse(ByVal man As Renlarex.OfficeLine.Engine.Mandant, _
                                                ByVal printAddIn As ChargenPrintAddIn, _
                                                ByVal pos As AbfBelegPositionsBaseElement, _
                                                ByVal charge As Renlarex.OfficeLine.Wawi.LagerEngine.ChargenEintrag, _
                                                ByVal chargenAnalyse As dalnoViaAnalyse, _
                                                ByVal posIndex As Integer) As Boolean
        ' Unlike WriteChargenDetails, missing arguments here throw instead of returning True.
        If man Is Nothing Then
            Throw New ArgumentNullException(NameOf(man))
        End If
        If printAddIn Is Nothing Then
            Throw New ArgumentNullException(NameOf(printAddIn))
        End If
        If pos Is Nothing Then
            Throw New ArgumentNullException(NameOf(pos))
        End If
        If charge Is Nothing Then
            Throw New ArgumentNullException(NameOf(charge))
        End If
        If chargenAnalyse Is Nothing Then
            Throw New ArgumentNullException(NameOf(chargenAnalyse))
        End If

        ' The same USER_DruckAnalysezertifikat gate as in WriteChargenDetails, with the same
        ' meaning for 0, 1, 2 and other values.
        Dim acDruckflag As Integer = ConversionHelper.ToInt16(pos.BelegPosition.ArtikelItem(man).UserDefinedFields.Item("USER_DruckAnalysezertifikat").Value)

        Select Case acDruckflag
            Case 0
                Return True

            Case 1

            Case 2 'beim Kunden...
                Dim lKundePositionen As Boolean = ConversionHelper.ToBoolean(pos.BelegPosition.Parent.KontokorrentItem(man)?.UserDefinedFields.Item("USER_DruckAnalysezertifikat").Value)
                If Not lKundePositionen Then
                    Return True
                End If
            Case Else
        End Select

        '###############################################################################################################
        Dim rstDruck As DAO.Recordset = Nothing
        Try
            ' There is no existing-row check, so every call inserts a new row with a fresh
            ' DruckIndex. Calling twice for the same analysis gives two rows.
            Dim druckIndex As Integer = printAddIn.GetNextPrintIndex("abaTblPrintChargenAnalysen", "DruckIndex")
            ' The language of the document header selects the localized texts. A BOM line reaches
            ' the header through Parent.Parent.
            Dim strSprache As String = (If(pos.istBelegPosition, pos.BelegPosition.Parent.Sprache, pos.BelegStueckliste.Parent.Parent.Sprache))

            rstDruck = printAddIn.DbTarget.OpenRecordset("SELECT * FROM abaTblPrintChargenAnalysen WHERE 1=2")
            rstDruck.AddNew()

            For Each fld As DAO.Field In rstDruck.Fields

                If fld.Name.ToUpper = "ConnId".ToUpper Then fld.Value = man.MultiUserServiceMain.ConnectionId
                If fld.Name.ToUpper = "Mandant".ToUpper Then fld.Value = man.Id
                If fld.Name.ToUpper = "ID".ToUpper Then fld.Value = posIndex
                If fld.Name.ToUpper = "DruckIndex".ToUpper Then fld.Value = druckIndex
                If fld.Name.ToUpper = "BelID".ToUpper Then fld.Value = pos.BelegHandle
                If fld.Name.ToUpper = "BelPosID".ToUpper Then fld.Value = pos.Handle
                ' BelPosStID is always written as 0. pos.Handle goes into BelPosID, even for a BOM
                ' line.
                If fld.Name.ToUpper = "BelPosStID".ToUpper Then fld.Value = 0

                If fld.Name.ToUpper = "Artikelnummer".ToUpper Then fld.Value = pos.Artikelnummer
                If fld.Name.ToUpper = "Charge".ToUpper Then fld.Value = charge.Charge
                If fld.Name.ToUpper = "AnalysenReferenz".ToUpper Then fld.Value = chargenAnalyse.AnalysenReferenz
                If fld.Name.ToUpper = "AnalysenID".ToUpper Then fld.Value = chargenAnalyse.AnalysenID
                If fld.Name.ToUpper = "MerkmalID".ToUpper Then fld.Value = chargenAnalyse.MerkmalID
                If fld.Name.ToUpper = "MerkmalBezeichnung".ToUpper Then
                    ' The characteristic name is taken in the document language when one exists,
                    ' otherwise chargenAnalyse.Bezeichnung is used.
                    If chargenAnalyse.abaAnalysenMerkmal.Bezeichnungen.ContainsKey(strSprache) Then
                        fld.Value = chargenAnalyse.abaAnalysenMerkmal.Bezeichnungen(strSprache)
                    Else
                        fld.Value = chargenAnalyse.Bezeichnung
                    End If
                End If
                If fld.Name.ToUpper = "MerkmalGruppe".ToUpper Then fld.Value = chargenAnalyse.MerkmalGruppe
                If fld.Name.ToUpper = "MerkmalGruppeBezeichnung".ToUpper Then _
                    fld.Value = belnetor.OfficeLine.Wawi.RENROZO.Chargen.BasicFunctions.AnalysenMerkmalGruppeBezeichnung(man, chargenAnalyse.MerkmalGruppe, strSprache)

                ' Values that are Nothing or empty are skipped, so those columns keep the defaults
                ' of the new row. Values that are set are written as the formatted strings the
                ' analysis object produces.
                If fld.Name.ToUpper = "Istwert".ToUpper AndAlso chargenAnalyse.Istwert IsNot Nothing Then fld.Value = chargenAnalyse.IstwertFormatiert()
                If fld.Name.ToUpper = "Sollwert".ToUpper AndAlso chargenAnalyse.Sollwert IsNot Nothing Then fld.Value = chargenAnalyse.SollwertFormatiert()
                If fld.Name.ToUpper = "ToleranzAbsolutMin".ToUpper AndAlso chargenAnalyse.ToleranzAbsolutMin IsNot Nothing Then fld.Value = chargenAnalyse.ToleranzAbsolutMinFormatiert()
                If fld.Name.ToUpper = "ToleranzAbsolutMax".ToUpper AndAlso chargenAnalyse.ToleranzAbsolutMax IsNot Nothing Then fld.Value = chargenAnalyse.ToleranzAbsolutMaxFormatiert()
                If fld.Name.ToUpper = "IstwertOperator".ToUpper AndAlso Not String.IsNullOrEmpty(chargenAnalyse.IstwertOperator) Then fld.Value = chargenAnalyse.IstwertOperator
                If fld.Name.ToUpper = "IstAusserToleranz".ToUpper AndAlso chargenAnalyse.IstAusserToleranz.HasValue Then fld.Value = chargenAnalyse.IstAusserToleranz
                ' Probendatum is stored as Datum.ToString(), so its text follows the current
                ' culture's format.
                If fld.Name.ToUpper = "Probendatum".ToUpper Then fld.Value = chargenAnalyse.Datum.ToString()
                ' Left cuts the remarks to the column's defined size, so longer text does not fail
                ' the Update.
                If fld.Name.ToUpper = "Bemerkungen".ToUpper Then fld.Value = Left(chargenAnalyse.Bemerkungen, fld.Size)

                If fld.Name.ToUpper = "Nks".ToUpper Then fld.Value = chargenAnalyse.abaAnalysenMerkmal.Nks
                If fld.Name.ToUpper = "Typ".ToUpper Then fld.Value = CInt(chargenAnalyse.abaAnalysenMerkmal.Type)
                If fld.Name.ToUpper = "Size".ToUpper Then fld.Value = chargenAnalyse.abaAnalysenMerkmal.Size

            Next
            ' Update adds the single new row, and the recordset is closed straight after.
            rstDruck.Update()
            rstDruck.Close()
            Return True

        Catch ex As Exception
            belnetor.OfficeLine.Wawi.RENROZO.Paletten.TraceLog.LogException(ex)
            CloseRecordset(rstDruck)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes a recordset that may be Nothing or already closed, and ignores any error from Close,
    ''' so the error paths of the write functions can still log and return False.
    ''' </summary>
    Private Shared Sub CloseRecordset(ByVal rst As DAO.Recordset)
        If rst Is Nothing Then Return
        Try
            rst.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
