' Collects batch data for one document position and writes it to the batch print tables. Prepare
' first passes a report-engine flag check, a print-process lookup in the database, and the account
' and article flags. It then walks the position's storage entries, or recursively its sales BOM
' components. For each batch it writes quantities and pallet numbers into the shared Bag, queues a
' detail save command and queues one command per loaded analysis. Both command lists are executed
' together at the end. PrintHelper clears or refreshes all ten tables named in PrintConst, but
' only when printing goes through the report engine.
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared.Customizing
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.PrintEngine
Imports Renlarex.OfficeLine.Data
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Chargen
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools
Imports belnetor.OfficeLine.Wawi.RENROZO.Print.DataAccess
Imports System.Text
Imports belnetor.OfficeLine.Integration.Print
Imports belnetor.Shared.Data
Imports belnetor.Sage100.Integration.Telrirel
Imports Renlarex.OfficeLine.Data.Entities
Imports ArtikelMengenart = Renlarex.OfficeLine.Data.Entities.ArtikelMengenart

Namespace PrintEngine

    ''' <summary>
    ''' ABA_Druckprozeduren für den Belegdruck
    ''' </summary>
    Public Class PrintChargenBelegAbf
        ''' <summary>
        ''' Detail save commands, one per batch entry met during the walk. They are executed at the
        ''' end of Prepare, before the analysis commands.
        ''' </summary>
        Private cmdCh As New List(Of IGenericCommand)
        ''' <summary>
        ''' Analysis save commands for every analysis that loads successfully for a batch, tagged
        ''' with the BOM component handle or 0.
        ''' </summary>
        Private cmdChAnalyse As New List(Of IGenericCommand)
        ''' <summary>
        ''' Mandant, document, position and the Bag all come from this wrapped engine; the
        ''' constructors only differ in whether it is built from a position or a document.
        ''' </summary>
        Private ReadOnly _printEngine As PrintEngineBelegAbf

        Public ReadOnly Property PrintEngine() As PrintEngineBelegAbf
            Get
                Return _printEngine
            End Get
        End Property

        Public Sub New(ByVal man As Mandant, ByVal infodruckId As Integer, ByVal infodruckDatum As Date, ByVal currentTableItemIndex As Integer, ByVal prepareInfoDruck As Boolean, ByVal usedSubDataSources As List(Of String), ByVal belegPosition As BelegPosition)
            _printEngine = New PrintEngineBelegAbf(man, infodruckId, infodruckDatum, currentTableItemIndex, prepareInfoDruck, usedSubDataSources, belegPosition)
        End Sub
        ''' <summary>
        ''' Prepare reads _printEngine.BelegPosition throughout, and GARRITIXHandler only calls it on an
        ''' instance built from a position.
        ''' </summary>
        Public Sub New(ByVal man As Mandant, ByVal infodruckId As Integer, ByVal infodruckDatum As Date, ByVal currentTableItemIndex As Integer, ByVal prepareInfoDruck As Boolean, ByVal usedSubDataSources As List(Of String), ByVal beleg As Beleg)
            _printEngine = New PrintEngineBelegAbf(man, infodruckId, infodruckDatum, currentTableItemIndex, prepareInfoDruck, usedSubDataSources, beleg)
        End Sub


        ''' <summary>
        ''' Liest die Chargeninformationen 
        ''' </summary>
        Public Sub Prepare()
            ' Nur wenn ausdrücklich verlangt
            If (Not _printEngine.PrintByReportEngine) Then
                ' Without report-engine printing nothing is read and no command is queued.
                Exit Sub
            End If
            ' prüfen ob Analysenzertifikat bedruckt werden soll
            If (Not ValidateDruckProzess()) Then
                ' The lookup returns False unless a print process configured for this document
                ' type and marker includes a report whose name matches the analysis-certificate
                ' pattern.
                Exit Sub
            End If
            addUseDatasources()
            ' Das geht entweder über Kopf oder Position
            ' Neu wird nur bedruckt, wenn es in Kopf und Position erlaubt ist
            If Not ConversionHelper.ToBoolean(_printEngine.Beleg.KontokorrentItem(_printEngine.Mandant).UserDefinedFields.Item("USER_DruckAnalysezertifikat").Value) Then
                Exit Sub
            End If
            If ConversionHelper.ToInt16(_printEngine.BelegPosition.ArtikelItem(_printEngine.Mandant).UserDefinedFields.Item("USER_DruckAnalysezertifikat").Value) = 0 Then
                Exit Sub
            End If
            ' For a sales BOM the walk goes through the components; otherwise it goes through the
            ' position's own storage entries.
            If _printEngine.BelegPosition.Stuecklistentyp = Stuecklistentyp.Verkaufsstueckliste Then
                Prepare(_printEngine.BelegPosition.Stueckliste)
            Else
                Prepare(_printEngine.BelegPosition.Lagerplatz)
            End If


            ' A data source is registered only when at least one command of that kind was queued.
            If (cmdCh.Count > 0) Then
                _printEngine.AddUseDatasources(PrintConst.DataSourcePrintEngineChargenDetails)
            End If
            If (cmdChAnalyse.Count > 0) Then
                _printEngine.AddUseDatasources(PrintConst.DataSourcePrintEngineChargenAnalysen)
            End If
            ' Detail commands are executed before analysis commands.
            _printEngine.ExecuteCommandList(cmdCh)
            _printEngine.ExecuteCommandList(cmdChAnalyse)
        End Sub
        ''' <summary>
        ''' Nested sales BOMs recurse until a component that is not a sales BOM is reached, whose
        ''' storage entries are then walked. A missing collection ends that branch.
        ''' </summary>
        Private Sub Prepare(ByVal stuecklisten As BelegStuecklisteCollection)
            If (stuecklisten Is Nothing) Then
                Exit Sub
            End If

            For Each stueckliste As BelegStueckliste In stuecklisten
                If stueckliste.Stuecklistentyp = Stuecklistentyp.Verkaufsstueckliste Then
                    Prepare(stueckliste.Stuecklisten)
                Else
                    Prepare(stueckliste.Lagerplatz, stueckliste)
                End If
            Next
        End Sub
        ''' <summary>
        ''' Passing Nothing as the component makes the walk take its units, quantities and article
        ''' data from the position itself.
        ''' </summary>
        Private Sub Prepare(ByVal lagerPosCollection As LagerPositionCollection)
            Prepare(lagerPosCollection, Nothing)
        End Sub
        Private Sub Prepare(ByVal lagerPosCollection As LagerPositionCollection, ByVal stueckliste As BelegStueckliste)
            If (lagerPosCollection Is Nothing) Then
                Exit Sub
            End If
            ' die vom Beleg kommenden Artikel-Parameter 
            Dim stuecklisteHandle As Integer = 0
            Dim artikelnummer As String = _printEngine.BelegPosition.Artikelnummer
            Dim auspraegungHandle As Integer = _printEngine.BelegPosition.AuspraegungsHandle

            If stueckliste IsNot Nothing Then
                stuecklisteHandle = stueckliste.Handle
                artikelnummer = stueckliste.Artikelnummer
                auspraegungHandle = stueckliste.AuspraegungsHandle
            End If

            For Each lagerPos As LagerPosition In lagerPosCollection
                ' A storage entry without a batch collection contributes nothing.
                If lagerPos.ChargenCollection Is Nothing Then
                    Continue For
                End If
                For Each charge As ChargenEintrag In CType(lagerPos.ChargenCollection, List(Of ChargenEintrag))
                    ' For each batch, quantities and pallet numbers are written into the shared
                    ' Bag just before the detail command is built, so every batch overwrites the
                    ' Bag values of the previous one.
                    PrepareChargenDetails(charge, stueckliste)
                    MergePalettenForCharge(charge)
                    cmdCh.Add(SqlPrint.ChargePrintSaveCommand(charge, _printEngine))
                    PrepareChargenAnalysen(charge, artikelnummer, auspraegungHandle, stuecklisteHandle) ' Analysen
                Next
            Next
        End Sub

        ''' <summary>
        ''' Sets delivery and batch quantities, their unit strings and one decimal count in the Bag.
        ''' For a position the quantities are converted according to its Mengenart; for a BOM
        ''' component they are taken in the base unit.
        ''' </summary>
        Private Sub PrepareChargenDetails(ByVal charge As ChargenEintrag, ByVal stueckliste As BelegStueckliste)
            Dim lmenge As Decimal = PrintEngine.BelegPosition.MengeBasis
            Dim cmenge As Decimal = charge.Menge
            Dim ChargeMenge As Decimal = 0
            Dim ChargenMengeART As Decimal = 0
            Dim nks As Int16 = 0
            If stueckliste Is Nothing Then
                _printEngine.Bag.StringValues.Item("LiefermengeME") = PrintEngine.BelegPosition.Mengeneinheit
                _printEngine.Bag.StringValues.Item("ChargenmengeME") = PrintEngine.BelegPosition.Mengeneinheit
                ' A Mengenart other than these three leaves both quantities and nks at 0.
                Select Case PrintEngine.BelegPosition.Mengenart
                    Case ArtikelMengenart.BasisME
                        ChargeMenge = lmenge
                        ChargenMengeART = cmenge
                        nks = PrintEngine.BelegPosition.MengeBasisNks
                    Case ArtikelMengenart.HandelsME
                        ' Both the position's base quantity and the batch quantity go through the
                        ' same trade-unit factor, with the trade-unit decimals passed in.
                        ChargeMenge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(CDec(lmenge), CDec(_printEngine.BelegPosition.UmrechnungsfaktorHandelME), False, CShort(_printEngine.BelegPosition.MengeHandelNks), 0)
                        ChargenMengeART = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(CDec(cmenge), CDec(_printEngine.BelegPosition.UmrechnungsfaktorHandelME), False, CShort(_printEngine.BelegPosition.MengeHandelNks), 0)
                        nks = _printEngine.BelegPosition.MengeHandelNks
                    Case ArtikelMengenart.VerkaufsVPME
                        ' The factor here is the product of the trade factor and the sales
                        ' packaging factor; for example 2 and 12 give 24. The packaging decimals
                        ' are passed in.
                        ChargeMenge = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(CDec(lmenge), _printEngine.BelegPosition.UmrechnungsfaktorHandelME * _printEngine.BelegPosition.VKUmrechnungsfaktorVerpackungsME, False, CShort(_printEngine.BelegPosition.VKMengeVerpackungNks), 0)
                        ChargenMengeART = Renlarex.OfficeLine.Shared.ArtikelMengen.Transform(CDec(cmenge), _printEngine.BelegPosition.UmrechnungsfaktorHandelME * _printEngine.BelegPosition.VKUmrechnungsfaktorVerpackungsME, False, CShort(_printEngine.BelegPosition.VKMengeVerpackungNks), 0)
                        nks = _printEngine.BelegPosition.VKMengeVerpackungNks
                End Select
            Else
                ' For a BOM component both quantities stay in the base unit without conversion,
                ' and the delivery quantity comes from the component.
                _printEngine.Bag.StringValues.Item("LiefermengeME") = stueckliste.MengeneinheitBasis
                _printEngine.Bag.StringValues.Item("ChargenmengeME") = stueckliste.MengeneinheitBasis
                ChargeMenge = stueckliste.MengeBasis
                ChargenMengeART = cmenge
                nks = stueckliste.MengeBasisNks
            End If


            ' The same nks is stored for the delivery quantity and the batch quantity.
            _printEngine.Bag.DecimalValues.Item("Liefermenge") = ChargeMenge
            _printEngine.Bag.ShortValues("LiefermengeNks") = nks

            _printEngine.Bag.DecimalValues.Item("Chargenmenge") = ChargenMengeART
            _printEngine.Bag.ShortValues("ChargenmengeNks") = nks
        End Sub

        ''' <summary>
        ''' Pallets for the position are fetched again on every batch. Matching pallet numbers are
        ''' joined into a short and a long text form.
        ''' </summary>
        Private Sub MergePalettenForCharge(ByVal charge As ChargenEintrag)
            Dim paletten As PalettenCollection = PalettenDataProvider.GetPaletten(_printEngine.Mandant, _printEngine.BelegPosition)
            ' When no pallet collection comes back, the method returns before touching the Bag, so
            ' the values from an earlier batch remain.
            If (paletten Is Nothing) Then
                Exit Sub
            End If

            Dim palettennummernKurz As New StringBuilder
            Dim palettennummernLang As New StringBuilder
            For Each pal As Palette In paletten
                For Each palPos As PalettePosition In pal.Positionen
                    ' Only pallet positions carrying the position's article number count, and
                    ' within them only batches equal to this batch number.
                    If palPos.Artikelnummer <> _printEngine.BelegPosition.Artikelnummer Then
                        Continue For
                    End If
                    For Each palCharge As Integration.Charge In palPos.Chargen
                        If Not palCharge.Charge.Equals(charge.Charge) Then
                            Continue For
                        End If
                        ' The separator goes before every entry except the first, giving for
                        ' example "P1" and then "P1, P2".
                        If palettennummernKurz.Length > 0 Then
                            palettennummernKurz.Append(", ")
                        End If
                        palettennummernKurz.Append(RENROZO.Paletten.BasicFunctions.Versandeinheit2Palettennummer(_printEngine.Mandant, palPos.Versandeinheit))
                        If palettennummernLang.Length > 0 Then
                            palettennummernLang.Append(", ")
                        End If
                        palettennummernLang.Append(RENROZO.Paletten.BasicFunctions.FormatVersandeinheit(_printEngine.Mandant, palPos.Versandeinheit))
                    Next
                Next
            Next
            ' When nothing matches, both strings are set to empty.
            _printEngine.Bag.StringValues.Item("PalettennummernKurz") = palettennummernKurz.ToString
            _printEngine.Bag.StringValues.Item("PalettennummernLang") = palettennummernLang.ToString
        End Sub
        Private Sub PrepareChargenAnalysen(ByVal charge As ChargenEintrag, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal belPosStId As Integer)
            ' Prüfen of die Analyse aus der Charge nachgedruckt wird
            If ConversionHelper.ToInt16(PrintEngine.BelegPosition.ArtikelItem(PrintEngine.Mandant).UserDefinedFields.Item("USER_DruckAnalysezertifikat").Value) = 0 Then
                Exit Sub
            End If
            Try
                ' The reader yields one AnalysenID per row for this article, variant and batch.
                Using rdr As IGenericReader = ChargenDataProvider.getChargenAnalysenIDReader(PrintEngine.Mandant, artikelnummer, auspraegungId, charge.Charge, "EMPTY", True)
                    While rdr.Read()
                        Dim analyse As New dalnoViaAnalyse
                        analyse.Initialize(PrintEngine.Mandant)

                        ' Each analysis is loaded with its own fresh ApplicationStateInfo, and a
                        ' failed load queues no command.
                        If analyse.Load(rdr.GetInt32("AnalysenID"), New ApplicationStateInfo) Then
                            cmdChAnalyse.Add(SqlPrint.ChargenAnalysePrintSaveCommand(analyse, belPosStId, _printEngine))
                        End If

                        ' The analysis object is disposed on every row, whether or not it loaded.
                        analyse.Dispose()

                    End While
                End Using
            Catch ex As Exception
                ' Only the message is traced before rethrowing. The exception then leaves Prepare
                ' before either command list is executed.
                Integration.Tools.TraceLog().Error(ex.Message)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Builds an EXISTS predicate as text and asks RowExists whether any row of the outer
        ''' print-report table satisfies it. The property and library-version test chooses which of
        ''' two table layouts is queried.
        ''' </summary>
        Private Function ValidateDruckProzess() As Boolean
            Dim sb As New StringBuilder
            If (ConversionHelper.ToInt32(_printEngine.Mandant.PropertyManager.GetValue(40029)) = 4) Or (ConversionHelper.ToInt32(CommonConstants.LibraryVersion) > 81) Then
                ' Version 10 und größer
                sb.Append("EXISTS (SELECT 1 FROM ELBELORDruckprozesse2 WITH (ReadUnCommitted)")
                sb.Append("	       INNER JOIN ELBELORDruckprozesseBelegarten2 WITH (ReadUnCommitted)")
                ' The subquery correlates with ELBELORDruckprozesseDruckbelege2, the outer table
                ' passed to RowExists below, so this text only works with that table name.
                sb.Append("	         ON ELBELORDruckprozesseDruckbelege2.DruckprozessTAN = ELBELORDruckprozesseBelegarten2.DruckprozessTAN")
                sb.Append("	       WHERE ELBELORDruckprozesseDruckbelege2.DruckprozessTAN = ELBELORDruckprozesse2.TAN")
                sb.Append("	        AND ELBELORDruckprozesseDruckbelege2.BerichtName LIKE '%Analyse%zertifikat%'")
                ' Typ is compared with the document's Erfassungsart as Int16, and the document
                ' marker is quoted with SqlStrings.ToSqlString.
                sb.AppendFormat("	AND ELBELORDruckprozesse2.Typ = {0}", ConversionHelper.ToInt16(_printEngine.Beleg.Erfassungsart))
                sb.AppendFormat("	AND ELBELORDruckprozesseBelegarten2.Belegkennzeichen = {0}", SqlStrings.ToSqlString(_printEngine.Beleg.Kennzeichen))
                ' With a form variant set, a process matches if it has this variant for this
                ' Mandant or no variant under Mandant 0. Without a variant, no variant filter is
                ' applied.
                If Not String.IsNullOrEmpty(_printEngine.Beleg.Formularvariante) Then
                    sb.AppendFormat("	AND ((ELBELORDruckprozesse2.Variante = {0}", SqlStrings.ToSqlString(_printEngine.Beleg.Formularvariante))
                    sb.AppendFormat("	AND ELBELORDruckprozesse2.Mandant = {0})", _printEngine.Mandant.Id)
                    sb.AppendFormat("	OR (ELBELORDruckprozesse2.Variante IS NULL")
                    sb.AppendFormat("	AND ELBELORDruckprozesse2.Mandant = 0))")
                End If

                ' This closes the EXISTS opened at the start, so every condition must be appended
                ' before it.
                sb.Append(")")

                ' True when at least one report row satisfies the predicate.
                Return _printEngine.Mandant.MainDevice.GenericConnection.Lookup.RowExists("BerichtName", "ELBELORDruckprozesseDruckbelege2 WITH (ReadUnCommitted)", sb.ToString)
            Else
                sb.Append("EXISTS (SELECT 1 FROM ELBELORDruckprozesseDruckbelege WITH (ReadUnCommitted)")
                sb.Append("	       INNER JOIN ELBELORDruckprozesseBelegarten WITH (ReadUnCommitted)")
                sb.Append("	        ON ELBELORDruckprozesseDruckbelege.Typ = ELBELORDruckprozesseBelegarten.Typ")
                sb.Append("	        AND ELBELORDruckprozesseDruckbelege.Druckprozess = ELBELORDruckprozesseBelegarten.Druckprozess")
                ' The subquery correlates with ELBELORDruckbelege, the outer table passed to RowExists
                ' below.
                sb.Append("	       WHERE ELBELORDruckbelege.Typ = ELBELORDruckprozesseDruckbelege.Typ")
                sb.Append("	        AND ELBELORDruckbelege.Druckbeleg = ELBELORDruckprozesseDruckbelege.Druckbeleg")
                sb.Append("	        AND ELBELORDruckbelege.Report LIKE '%Analyse%zertifikat%'")
                sb.AppendFormat("	AND ELBELORDruckbelege.Typ = {0}", ConversionHelper.ToInt16(_printEngine.Beleg.Erfassungsart))
                ' In this layout a stored variant of '*' matches any form variant.
                If Not String.IsNullOrEmpty(_printEngine.Beleg.Formularvariante) Then
                    sb.AppendFormat("	AND (ELBELORDruckprozesseBelegarten.Formularvariante = {0}", SqlStrings.ToSqlString(_printEngine.Beleg.Formularvariante))
                    sb.AppendFormat("	OR ELBELORDruckprozesseBelegarten.Formularvariante = '*')")
                End If

                ' The closing parenthesis ends the EXISTS, so this condition must stay last.
                sb.AppendFormat("	AND ELBELORDruckprozesseBelegarten.Belegkennzeichen = {0})", SqlStrings.ToSqlString(_printEngine.Beleg.Kennzeichen))

                Return _printEngine.Mandant.MainDevice.GenericConnection.Lookup.RowExists("Report", "ELBELORDruckbelege WITH (ReadUnCommitted)", sb.ToString)
            End If
        End Function

        Private Sub addUseDatasources()
        End Sub

    End Class

    ''' <summary>
    ''' Shared helpers that act on all ten print tables of PrintConst through a given engine.
    ''' </summary>
    Public Class PrintHelper
        Public Shared Sub InitializeTempTables(ByVal printEngine As PrintEngineBelegAbf)
            ' Without report-engine printing, no table is cleared.
            If Not printEngine.PrintByReportEngine Then
                Exit Sub
            End If
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEnginePalette)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEnginePalettePos)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEnginePalettePosCh)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEnginePalettePosSn)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEnginePalettePosCollis)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEnginePalettePosCollisCh)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEnginePaletteFormatiert)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEngineLadungstraeger)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEngineChargenDetails)
            printEngine.ClearPrintTableData(PrintConst.DataSourcePrintEngineChargenAnalysen)
        End Sub
        ''' <summary>
        ''' Calls UpdatePrintTableData on the same ten data sources, in the same order that
        ''' InitializeTempTables clears them.
        ''' </summary>
        Public Shared Sub UpdateTempTables(ByVal printEngine As PrintEngineBelegAbf)
            ' Without report-engine printing, no table is updated.
            If Not printEngine.PrintByReportEngine Then
                Exit Sub
            End If
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEnginePalette)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEnginePalettePos)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEnginePalettePosCh)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEnginePalettePosSn)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEnginePalettePosCollis)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEnginePalettePosCollisCh)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEnginePaletteFormatiert)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEngineLadungstraeger)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEngineChargenDetails)
            printEngine.UpdatePrintTableData(PrintConst.DataSourcePrintEngineChargenAnalysen)
        End Sub
    End Class

End Namespace
