' Builds an Excel workbook through Office interop from one of two planning data sets, then saves
' it under a file name and opens it visibly in Excel. A caller constructs the manager with a
' mandant, a target file name and an export mode. It then passes the matching collection to
' SetCollection, which also fixes the column count that every formatting loop walks, and finally
' calls ExportToExcel. ExportToExcel picks exportGrobplan or exportGrundproduktion by mode; both
' write cells row by row and call shared format helpers that read the mode and the column count.
' Errors raised while filling the sheet are rethrown to ExportToExcel, which logs them and stops
' before anything is saved.
Imports Microsoft.Office.Interop
Imports Renlarex.OfficeLine.Engine
Imports System.IO
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.Grobplan
Imports belnetor.OfficeLine.Wawi.RENROZO.PPS.Grobplan.Entity.GrobplanGrundproduktion
Imports Renlarex.Core.Tools
Imports System.Text
Imports Renlarex.OfficeLine.Wawi.Tools

Namespace BusinessLogic
    ''' <summary>
    ''' Holds the target file, the export mode, the two possible data sets and the column count as
    ''' private fields; the public properties only read them, and the fields are set by the
    ''' constructor and SetCollection.
    ''' </summary>
    Public Class ExportManager
        Inherits BaseCore

#Region "Properties"

        ''' <summary>
        ''' Target path, set only by the parameterized constructor; ExportToExcel uses it for the
        ''' write test, the delete, SaveAs and the reopen.
        ''' </summary>
        Private _fileName As String
        Public ReadOnly Property FileName() As String
            Get
                Return _fileName
            End Get
        End Property
        ''' <summary>
        ''' Fixed at construction; it selects the export routine in ExportToExcel and changes which
        ''' columns formatColumn and formatDezimalstellen treat as numbers.
        ''' </summary>
        Private _excelExportModus As GrobplanEnum.abaExcelExportModus
        Public ReadOnly Property ExcelExportModus() As GrobplanEnum.abaExcelExportModus
            Get
                Return _excelExportModus
            End Get
        End Property
        Private _grobplanApCollection As GrobplanApCollection
        Public ReadOnly Property GrobplanApCollection() As GrobplanApCollection
            Get
                ' Created empty on first access, so when SetCollection was never called,
                ' exportGrobplan sees Count = 0 and writes nothing instead of failing on Nothing.
                If _grobplanApCollection Is Nothing Then _grobplanApCollection = New GrobplanApCollection()
                Return _grobplanApCollection
            End Get
        End Property

        Private _grobplanIntervallGrundproduktionCollection As GrobplanIntervallGrundproduktionCollection
        Public ReadOnly Property GrobplanIntervallGrundproduktionCollection() As GrobplanIntervallGrundproduktionCollection
            Get
                ' Same lazy empty default as GrobplanApCollection, so exportGrundproduktion also
                ' ends early with no data.
                If _grobplanIntervallGrundproduktionCollection Is Nothing Then _grobplanIntervallGrundproduktionCollection = New GrobplanIntervallGrundproduktionCollection()
                Return _grobplanIntervallGrundproduktionCollection
            End Get
        End Property

        ''' <summary>
        ''' Width of the written table; it stays 0 until SetCollection runs, and with 0 the
        ''' formatting loops in formatHeadline, formatKwMemo, formatColumn and the sum formatters do
        ''' nothing.
        ''' </summary>
        Private _anzahlSpalten As Integer
        Public ReadOnly Property AnzahlSpalten() As Integer
            Get
                Return _anzahlSpalten
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Creates a hidden Excel instance with one workbook, fills its active sheet for the
        ''' current mode, autofits the columns, checks that the target file can be written, replaces
        ''' any existing file, saves, and reopens the result visibly; each failing stage is logged
        ''' through basTools.LogError into Errors.
        ''' </summary>
        Public Sub ExportToExcel()
            Dim excelApp As New Excel.Application
            ' Workbooks.Add returns a new workbook whose active sheet is the only sheet this
            ' export writes to.
            Dim wb As Excel.Workbook = excelApp.Workbooks.Add
            'Workbook mit 1 Arbeitsblatt anlegen
            Dim wSheet = CType(wb.ActiveSheet, Excel.Worksheet)

            Try
                Select Case ExcelExportModus
                    Case GrobplanEnum.abaExcelExportModus.Grobplan
                        exportGrobplan(wSheet)
                    Case GrobplanEnum.abaExcelExportModus.Grundproduktion
                        exportGrundproduktion(wSheet)
                End Select
            Catch ex As Exception
                ' A fill error ends the export here, so neither the write test nor the save runs
                ' and the workbook is not shown.
                basTools.LogError(ex, Errors)
                Exit Sub
            End Try

            'Spaltenbreite automatisch anpassen
            wSheet.Columns.AutoFit()

            'Test ob die Datei noch geaendert werden kann
            Dim fileWriteable As Boolean = False
            ' File.OpenWrite creates the file when it is missing and throws when access is denied
            ' or another process holds the file, for example when it is still open in Excel; in
            ' that case the export is logged and abandoned.
            Dim fStream As FileStream
            Try
                fStream = File.OpenWrite(_fileName)
                fStream.Close()
            Catch ex As Exception
                basTools.LogError(ex, Errors)
                Exit Sub
            End Try

            'Datei löschen, wenn schreibbar
            If File.Exists(FileName) Then
                ' Removes the existing file, including an empty one OpenWrite may have just
                ' created, so SaveAs writes to a free path.
                File.Delete(_fileName)
            End If

            'Save
            Try
                wb.SaveAs(_fileName)
                ' Opens the saved file in the same Excel instance and makes that instance visible
                ' for the user; an error at this stage is logged only, after the file may already
                ' have been written.
                excelApp.Workbooks.Open(_fileName)
                excelApp.Visible = True
            Catch ex As Exception
                basTools.LogError(ex, Errors)
            End Try
        End Sub

        ''' <summary>
        ''' Builds an Excel number format from the decimal count of the column, appending one "0"
        ''' per decimal after a comma; with 2 decimals the result is "#.##0,00", and with 0 it stays
        ''' "#.##0".
        ''' </summary>
        Private Function formatNumber(ByVal column As Integer) As String
            Dim formatString As String = "#.##0"
            Dim dezimalstellen As Short = formatDezimalstellen(column)
            If dezimalstellen > 0 Then
                Dim sb As New StringBuilder
                For i As Short = 1 To dezimalstellen
                    sb.Append("0")
                Next
                If sb.Length > 0 Then formatString = String.Format("{0},{1}", formatString, sb.ToString)
            End If
            Return formatString
        End Function

        ''' <summary>
        ''' Uses the MengeneinheitDezimalstellen setting, except that in Grobplan mode the first
        ''' column of each three-column interval block (5, 8, 11, ...) gets 0 decimals; for example
        ''' column 8 gives (8-5) Mod 3 = 0, so 0 decimals, while column 9 keeps the setting.
        ''' </summary>
        Private Function formatDezimalstellen(ByVal column As Integer) As Short
            Dim dezimalstellen As Short = MengeneinheitDezimalstellen
            If ExcelExportModus = GrobplanEnum.abaExcelExportModus.Grobplan Then
                If (column - 5) Mod 3 = 0 Then dezimalstellen = 0
            End If
            Return dezimalstellen
        End Function

        ''' <summary>
        ''' Writes a subtotal row for one packaging line: the line name in column 4 is merged over
        ''' columns 1 to 4, followed by three totals per interval taken from the collection for that
        ''' line and interval date, and the row is then colored and formatted as a packaging sum.
        ''' </summary>
        Private Sub addVerpackungslinie(ByVal wSheet As Excel.Worksheet, ByVal verpackungslinie As String, ByVal row As Integer)
            wSheet.Cells(row, 4) = verpackungslinie
            wSheet.Range(wSheet.Cells(row, 1), wSheet.Cells(row, 4)).Merge()

            Dim column As Integer = 5
            ' The interval columns are laid out from the first article of the first workplace,
            ' exactly as in the header of exportGrobplan, so each article's intervals have to come
            ' in the same order for the totals to line up with the headers.
            Dim ersterArtikel As GrobplanApArtikel = Me.GrobplanApCollection.Item(0).GrobplanApArtikelCollection(0)
            For Each gApAI As GrobplanApArtikelIntervall In ersterArtikel.GrobplanApArtikelIntervallCollection
                wSheet.Cells(row, column) = Me.GrobplanApCollection.AnzahlPalettenGesamt(verpackungslinie, gApAI.Intervall.Intervall)
                column += 1
                wSheet.Cells(row, column) = Me.GrobplanApCollection(verpackungslinie, gApAI.Intervall.Intervall)
                column += 1
                wSheet.Cells(row, column) = Me.GrobplanApCollection.FertigungsmengeFaMengeneinheitGesamt(verpackungslinie, gApAI.Intervall.Intervall)
                column += 1
            Next
            formatVerpackungSumme(wSheet, row, MengeneinheitDezimalstellen)
        End Sub

        ''' <summary>
        ''' Writes the legend label in column 1 and four lines of text in column 2, starting at the
        ''' given row; each line's fill color is the matching production order status color.
        ''' </summary>
        Private Sub addLegend(ByVal wSheet As Excel.Worksheet, ByVal row As Integer)
            With wSheet
                .Cells(row, 1) = My.Resources.Legende
                .Cells(row, 2) = My.Resources.LegendeFaNichtEingelastet
                .Range(.Cells(row, 2), .Cells(row, 2)).Interior.Color = FarblDarstellungFaNichtEingelastet
                .Cells(row + 1, 2) = My.Resources.LegendeFaBegonnen
                .Range(.Cells(row + 1, 2), .Cells(row + 1, 2)).Interior.Color = FarblDarstellungFaBegonnen
                .Cells(row + 2, 2) = My.Resources.LegendeFaBeendet
                .Range(.Cells(row + 2, 2), .Cells(row + 2, 2)).Interior.Color = FarblDarstellungFaBeendet
                .Cells(row + 3, 2) = My.Resources.LegendeFaNeu
                .Range(.Cells(row + 3, 2), .Cells(row + 3, 2)).Interior.Color = FarblDarstellungFaNeu
            End With
        End Sub

        ''' <summary>
        ''' Makes every cell from row 1 to the given row and from column 1 to AnzahlSpalten bold and
        ''' bordered; both exports pass 1, so only the first header row is affected.
        ''' </summary>
        Private Sub formatHeadline(ByVal wSheet As Excel.Worksheet, ByVal row As Integer)
            For r As Integer = 1 To row
                For c As Integer = 1 To AnzahlSpalten
                    With wSheet
                        .Range(.Cells(r, c), .Cells(r, c)).Font.Bold = True
                        .Range(.Cells(r, c), .Cells(r, c)).BorderAround()
                    End With
                Next
            Next
        End Sub

        ''' <summary>
        ''' Colors and borders the whole memo row, which exportGrobplan places in row 2 under the
        ''' calendar week headings.
        ''' </summary>
        Private Sub formatKwMemo(ByVal wSheet As Excel.Worksheet, ByVal row As Integer)
            For c As Integer = 1 To AnzahlSpalten
                With wSheet
                    .Range(.Cells(row, c), .Cells(row, c)).Interior.Color = FarblDarstellungKalenderwocheMemo
                    .Range(.Cells(row, c), .Cells(row, c)).BorderAround()
                End With
            Next
        End Sub

        ''' <summary>
        ''' Borders every cell of a data row and gives number formats to all but the text columns:
        ''' in Grobplan mode columns 1 to 3 (workplace, article, matchcode) stay text, and in
        ''' Grundproduktion mode only column 1 does.
        ''' </summary>
        Private Sub formatColumn(ByVal wSheet As Excel.Worksheet, ByVal row As Integer)
            For c As Integer = 1 To AnzahlSpalten
                Dim numberFormat As Boolean = True
                Select Case ExcelExportModus
                    Case GrobplanEnum.abaExcelExportModus.Grobplan
                        If c < 4 Then numberFormat = False
                    Case GrobplanEnum.abaExcelExportModus.Grundproduktion
                        If c < 2 Then numberFormat = False
                End Select
                formatColumn(wSheet, row, c, numberFormat)
            Next
        End Sub

        ''' <summary>
        ''' Single-cell worker shared by all format routines: it always draws a border and applies
        ''' formatNumber only when numberFormat is True.
        ''' </summary>
        Private Sub formatColumn(ByVal wSheet As Excel.Worksheet, ByVal row As Integer, ByVal column As Integer, ByVal numberFormat As Boolean)
            With wSheet
                .Range(.Cells(row, column), .Cells(row, column)).BorderAround()
                If numberFormat Then
                    .Range(.Cells(row, column), .Cells(row, column)).NumberFormat = formatNumber(column)
                End If
            End With
        End Sub

        ''' <summary>
        ''' Formats a workplace sum row: cells whose font color converts to anything other than 0
        ''' become bold, every cell gets the alignment and the week-sum fill, and columns 1 to 4 are
        ''' bordered without a number format.
        ''' </summary>
        Private Sub formatKwSumme(ByVal wSheet As Excel.Worksheet, ByVal row As Integer)
            For column As Integer = 1 To AnzahlSpalten
                ' Only cells given an explicit font color, such as the total colored by
                ' FertigungsmengeGesamtFarbe, end up bold.
                If Not ConversionHelper.ToInt32(wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column)).Font.Color) = 0 Then
                    wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column)).Font.Bold = True
                End If
                wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column)).HorizontalAlignment = 4
                wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column)).Interior.Color = FarblDarstellungKalenderwocheSumme
                formatColumn(wSheet, row, column, Not column <= 4)
            Next
        End Sub

        ''' <summary>
        ''' Same pattern as formatKwSumme, but with the workplace group sum color and without
        ''' changing the alignment.
        ''' </summary>
        Private Sub formatVerpackungSumme(ByVal wSheet As Excel.Worksheet, ByVal row As Integer, ByVal dezimalstellen As Short)
            For column As Integer = 1 To AnzahlSpalten
                If Not ConversionHelper.ToInt32(wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column)).Font.Color) = 0 Then
                    wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column)).Font.Bold = True
                End If
                wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column)).Interior.Color = FarblDarstellungArbeitsplatzgruppeSumme
                formatColumn(wSheet, row, column, Not column <= 4)
            Next
        End Sub

        ''' <summary>
        ''' Writes the rough plan: three header rows, then for each displayed workplace one row per
        ''' article and a sum row, with a packaging line subtotal whenever the line changes and
        ''' after the last workplace, and finally the header formats and the legend.
        ''' </summary>
        Private Sub exportGrobplan(ByVal wSheet As Microsoft.Office.Interop.Excel.Worksheet)
            ' With no workplaces the method returns normally, so ExportToExcel still saves and
            ' opens an empty sheet.
            If Me.GrobplanApCollection.Count = 0 Then Exit Sub

            ' The "none" resource text acts as a marker that no packaging line has been seen yet.
            Dim verpackungslinie As String = My.Resources.VerpackungslinieKeine
            Dim row As Integer = 1
            Try
                wSheet.Cells(row, 1) = My.Resources.HeaderArbeitsplatz
                wSheet.Cells(row, 2) = My.Resources.HeaderArtikel
                wSheet.Cells(row, 3) = My.Resources.HeaderArtikelMatchcode
                wSheet.Cells(row, 4) = My.Resources.HeaderFertigungsmenge
                ' Rows 2 and 3 under the four fixed headers are merged into one block, because
                ' those rows carry only the memo and the sub-headings of the interval columns.
                wSheet.Range(wSheet.Cells(row + 1, 1), wSheet.Cells(row + 2, 4)).Merge()
                wSheet.Range(wSheet.Cells(row + 1, 1), wSheet.Cells(row + 2, 4)).BorderAround()
                Dim column As Integer = 5
                ' Each interval gets three columns: the calendar week is merged across them in row
                ' 1, the memo in row 2, and row 3 holds the three sub-headings for pallets,
                ' production quantity and quantity in the production unit.
                For Each gAp As GrobplanApArtikelIntervall In Me.GrobplanApCollection.Item(0).GrobplanApArtikelCollection(0).GrobplanApArtikelIntervallCollection
                    wSheet.Cells(row, column) = gAp.KalenderwocheFormatted
                    wSheet.Range(wSheet.Cells(row, column), wSheet.Cells(row, column + 2)).Merge()
                    wSheet.Cells(row + 1, column) = gAp.Memo
                    wSheet.Range(wSheet.Cells(row + 1, column), wSheet.Cells(row + 1, column + 2)).Merge()
                    wSheet.Cells(row + 2, column) = My.Resources.HeaderKwAnzahlPaletten
                    wSheet.Range(wSheet.Cells(row + 2, column), wSheet.Cells(row + 2, column)).BorderAround()
                    wSheet.Cells(row + 2, column + 1) = My.Resources.HeaderKwFertMenge
                    wSheet.Range(wSheet.Cells(row + 2, column + 1), wSheet.Cells(row + 2, column + 1)).BorderAround()
                    wSheet.Cells(row + 2, column + 2) = My.Resources.HeaderKwFertMengeFaMengeneinheit
                    wSheet.Range(wSheet.Cells(row + 2, column + 2), wSheet.Cells(row + 2, column + 2)).BorderAround()
                    column += 3
                Next
                ' Data starts in row 4, below the three header rows.
                row += 3
                For Each gA As GrobplanAp In Me.GrobplanApCollection
                    ' Hidden workplaces write no rows and do not take part in the packaging line
                    ' change check.
                    If Not gA.AnzeigeGrobplan Then Continue For

                    If verpackungslinie = My.Resources.VerpackungslinieKeine Then verpackungslinie = gA.Verpackungslinie
                    ' Example: for workplaces with lines A, A, B, the first one adopts A, the
                    ' third one sees B and writes A's subtotal row before its own articles, and
                    ' B's subtotal follows after the loop.
                    If Not verpackungslinie = gA.Verpackungslinie Then
                        addVerpackungslinie(wSheet, verpackungslinie, row)
                        verpackungslinie = gA.Verpackungslinie
                        row += 1
                    End If

                    For Each apArtikel As GrobplanApArtikel In gA.GrobplanApArtikelCollection
                        wSheet.Cells(row, 1) = apArtikel.Parent.Arbeitsplatz
                        wSheet.Cells(row, 2) = apArtikel.Artikelnummer
                        wSheet.Cells(row, 3) = apArtikel.ArtikelnummerMatchcode
                        wSheet.Cells(row, 4) = apArtikel.Fertigungsmenge
                        column = 5
                        For Each gAi As GrobplanApArtikelIntervall In apArtikel.GrobplanApArtikelIntervallCollection
                            With wSheet 'GrobplanApArtikelIntervall
                                .Cells(row, column) = gAi.AnzahlPaletten
                                .Range(.Cells(row, column), .Cells(row, column)).Font.Color = gAi.FarbeId
                                ' Workplace totals go into the row below the article; the next
                                ' article overwrites them, so only the last article's totals
                                ' remain, in the row that becomes the workplace sum row.
                                .Cells(row + 1, column) = gA.AnzahlPalettenGesamt(gAi.Intervall.Intervall)

                                column += 1
                                .Cells(row, column) = gAi.Fertigungsmenge
                                .Cells(row + 1, column) = gA(gAi.Intervall.Intervall)

                                column += 1
                                .Cells(row, column) = gAi.FertigungsmengeFaMengeneinheit
                                .Range(.Cells(row, column), .Cells(row, column)).Font.Color = gAi.FarbeId
                                If gAi.FertigungsmengeFaMengeneinheit > 0 Then
                                    ' A cell note listing the production order documents is added
                                    ' only for a positive quantity.
                                    .Range(.Cells(row, column), .Cells(row, column)).AddComment(gAi.ToStringFaBelege)
                                End If
                                .Cells(row + 1, column) = gA.FertigungsmengeFaMengeneinheitGesamt(gAi.Intervall.Intervall)
                                ' The total's font color depends on the interval date and the
                                ' interval length; a non-zero color later makes formatKwSumme bold
                                ' the cell.
                                .Range(.Cells(row + 1, column), .Cells(row + 1, column)).Font.Color = gA.FertigungsmengeGesamtFarbe(gAi.Intervall.Intervall, gAi.Intervall.IntervallDauer)
                                column += 1
                            End With
                        Next
                        ' Only the article row is formatted here; the totals row below it is
                        ' formatted by formatKwSumme once it becomes the sum row.
                        formatColumn(wSheet, row)
                        row += 1
                    Next
                    ' This row already holds the last article's workplace totals; it gets the sum
                    ' label merged over columns 1 to 4.
                    wSheet.Cells(row, 4) = My.Resources.HeaderKalenderwocheSumme
                    wSheet.Range(wSheet.Cells(row, 1), wSheet.Cells(row, 4)).Merge()
                    formatKwSumme(wSheet, row)
                    row += 1
                Next
                ' Writes the subtotal of the last packaging line, which the change check inside
                ' the loop never reaches.
                If Not verpackungslinie = My.Resources.VerpackungslinieKeine Then addVerpackungslinie(wSheet, verpackungslinie, row)
                formatHeadline(wSheet, 1)
                formatKwMemo(wSheet, 2)
                ' Leaves one empty row between the table and the legend.
                addLegend(wSheet, row + 2)
            Catch
                ' Rethrown unchanged so that ExportToExcel logs the error and skips the save.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Writes the basic production view with one column per interval: workplace quantities,
        ''' fixed summary rows, a block of production capacity per workplace shared by all
        ''' intervals, and the available quantity below it.
        ''' </summary>
        Private Sub exportGrundproduktion(ByVal wSheet As Excel.Worksheet)
            ' An empty collection returns normally, so an empty sheet is still saved.
            If Not Me.GrobplanIntervallGrundproduktionCollection.Count > 0 Then Exit Sub

            Dim landeKopfdaten As Boolean = False
            Dim rowSumme As Integer = 0

            Try
                wSheet.Cells(1, 1) = My.Resources.HeaderBedarf
                Dim rowArtikel As Integer = 2
                ' The row labels come from the first interval's workplaces, so each interval has
                ' to list its workplaces in the same order for its values to land in the right
                ' rows.
                For Each kopfAp As GrobplanIntervallGrundproduktionAp In GrobplanIntervallGrundproduktionCollection(0).GrobplanIntervallGrundproduktionApCollection
                    wSheet.Cells(rowArtikel, 1) = String.Format("{0} {1}", kopfAp.Arbeitsplatz, kopfAp.ArbeitsplatzMatchcode)
                    rowArtikel += 1
                Next
                ' Interval columns start at 2; with 3 intervals they use columns 2, 3 and 4,
                ' matching AnzahlSpalten = 1 + 3.
                Dim columnKopfdaten As Integer = 2
                For Each gIG As GrobplanIntervallGrundproduktion In GrobplanIntervallGrundproduktionCollection
                    Dim row As Integer = 1
                    ' The heading text comes from a substring of the interval date: of the short
                    ' date string for working-day intervals, and of the interval's ToString
                    ' otherwise.
                    If gIG.Intervall.IntervallDauer = GrobplanEnum.GrobplanIntervallDauer.Arbeitstage Then
                        wSheet.Cells(row, columnKopfdaten) = String.Format("{0} {1}", My.Resources.HeaderKalenderwoche, gIG.Intervall.Intervall.ToShortDateString.Substring(6))
                    Else
                        wSheet.Cells(row, columnKopfdaten) = String.Format("{0} {1}", My.Resources.HeaderKalenderwoche, gIG.Intervall.ToString.Substring(4))
                    End If
                    row += 1
                    For Each gIGAp As GrobplanIntervallGrundproduktionAp In gIG.GrobplanIntervallGrundproduktionApCollection
                        wSheet.Cells(row, columnKopfdaten) = gIGAp.Grundproduktionsmenge
                        formatColumn(wSheet, row, columnKopfdaten, True)
                        row += 1
                    Next
                    ' The summary row labels in column 1 are rewritten with the same text for
                    ' every interval; only the value column changes.
                    wSheet.Cells(row, 1) = My.Resources.BedarfGesamt
                    wSheet.Range(wSheet.Cells(row, 1), wSheet.Cells(row, 1)).Interior.Color = FarblDarstellungKalenderwocheSumme
                    formatColumn(wSheet, row, 1, False)
                    wSheet.Cells(row, columnKopfdaten) = gIG.Grundproduktionsmenge
                    wSheet.Range(wSheet.Cells(row, columnKopfdaten), wSheet.Cells(row, columnKopfdaten)).Interior.Color = FarblDarstellungKalenderwocheSumme
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1

                    wSheet.Cells(row, 1) = My.Resources.BestandWochenanfang
                    formatColumn(wSheet, row, 1, False)
                    wSheet.Cells(row, columnKopfdaten) = gIG.BestandIntervallanfang
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1

                    wSheet.Cells(row, 1) = My.Resources.ZugangFeinplan
                    formatColumn(wSheet, row, 1, False)
                    wSheet.Cells(row, columnKopfdaten) = gIG.ZugangFeinplan
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1

                    wSheet.Cells(row, 1) = My.Resources.Mindestbestand
                    formatColumn(wSheet, row, 1, False)
                    wSheet.Cells(row, columnKopfdaten) = gIG.Mindestbestand
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1

                    wSheet.Cells(row, 1) = My.Resources.GrundproduktionsmengeEmpfohlen
                    wSheet.Range(wSheet.Cells(row, 1), wSheet.Cells(row, 1)).Font.Bold = True
                    formatColumn(wSheet, row, 1, False)
                    wSheet.Cells(row, columnKopfdaten) = gIG.GrundproduktionsmengeEmpfohlen
                    wSheet.Range(wSheet.Cells(row, columnKopfdaten), wSheet.Cells(row, columnKopfdaten)).Font.Bold = True
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1

                    wSheet.Cells(row, 1) = My.Resources.DifferenzZugangFeinplanGrundproduktionsmengeEmpfohlen
                    formatColumn(wSheet, row, 1, False)
                    wSheet.Cells(row, columnKopfdaten) = gIG.DifferenzZugangFeinplanGrundproduktionsmengeEmpfohlen
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1

                    wSheet.Cells(row, 1) = My.Resources.Produktionskapazitaet
                    wSheet.Range(wSheet.Cells(row, 1), wSheet.Cells(row, 1)).Interior.Color = FarblDarstellungKalenderwocheSumme
                    formatColumn(wSheet, row, 1, False)
                    wSheet.Cells(row, columnKopfdaten) = gIG.Produktionskapazitaet
                    wSheet.Range(wSheet.Cells(row, columnKopfdaten), wSheet.Cells(row, columnKopfdaten)).Interior.Color = FarblDarstellungKalenderwocheSumme
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1

                    'Kopfdaten - Summe Produktionskapazitaet (verteilt auf zugeordnete Produktionstage)
                    '------------------------------------------------------------------------------------
                    'die Kopfdaten der Produktionskapazitaet als Summe stehen für den ersten oben vollzogenen Durchlauf in der ersten Reihe
                    'alle zuzeordneten Produktionszellen (konto 711) werden zusammengeführt in der ersten Reihe und alle weiteren Reihen bleiben leer
                    If Not landeKopfdaten Then
                        rowSumme = row
                        For Each gA As GrobplanIntervallGrundproduktionAp In GrobplanIntervallGrundproduktionCollection.Arbeitsplatze
                            wSheet.Cells(rowSumme, 1) = String.Format("{0} {1}", gA.Arbeitsplatz, gA.ArbeitsplatzMatchcode)
                            formatColumn(wSheet, rowSumme, 1, False)
                            For gIgCounter As Integer = 2 To GrobplanIntervallGrundproduktionCollection.Count + 1
                                wSheet.Cells(rowSumme, gIgCounter) = 0
                                formatColumn(wSheet, rowSumme, gIgCounter, True)
                            Next
                            rowSumme += 1
                        Next
                        landeKopfdaten = True
                    End If

                    'Summe ablegen
                    For fillr As Integer = row To rowSumme
                        For Each gA As GrobplanIntervallGrundproduktionAp In gIG.GrobplanIntervallGrundproduktionApIndustrieCollection
                            If Not ConversionHelper.ToString(wSheet.Range(wSheet.Cells(fillr, 1), wSheet.Cells(fillr, 1)).Value) = String.Format("{0} {1}", gA.Arbeitsplatz, gA.ArbeitsplatzMatchcode) Then Continue For

                            wSheet.Range(wSheet.Cells(fillr, columnKopfdaten), wSheet.Cells(fillr, columnKopfdaten)).Value = gA.Produktionskapazitaet
                            formatColumn(wSheet, fillr, columnKopfdaten, True)
                        Next
                    Next
                    ' The available quantity always goes into the row right after the capacity
                    ' block, which is the same row for every interval.
                    row = rowSumme
                    wSheet.Cells(row, 1) = My.Resources.ProduktionskapazitaetVerfuegbarMenge
                    wSheet.Range(wSheet.Cells(row, 1), wSheet.Cells(row, 1)).Interior.Color = FarblDarstellungKalenderwocheSumme
                    formatColumn(wSheet, row, 1, False)

                    wSheet.Cells(row, columnKopfdaten) = gIG.ProduktionskapazitaetVerfuegbarMenge
                    wSheet.Range(wSheet.Cells(row, columnKopfdaten), wSheet.Cells(row, 1)).Interior.Color = FarblDarstellungKalenderwocheSumme
                    formatColumn(wSheet, row, columnKopfdaten, True)
                    row += 1
                    ' Moves to the next interval's column; the rows restart at 1 in the next pass.
                    columnKopfdaten += 1
                Next
                formatHeadline(wSheet, 1)
            Catch
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Leaves the file name unset and the export mode at its default value.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal man As Mandant, ByVal fileName As String, ByVal exportModus As GrobplanEnum.abaExcelExportModus)
            MyBase.New(man)
            ' A null or empty file name is rejected at once, before anything touches Excel.
            If String.IsNullOrEmpty(fileName) Then Throw New ArgumentNullException("Dateiname")
            Me._fileName = fileName
            Me._excelExportModus = exportModus
        End Sub

        ''' <summary>
        ''' Stores the rough plan data and derives the column count as 4 fixed columns plus 3 per
        ''' interval of the first article of the first workplace; for example 5 intervals give 4 +
        ''' 15 = 19. The collection therefore needs at least one workplace with one article.
        ''' </summary>
        Public Sub SetCollection(ByVal grobplanApCollection As GrobplanApCollection)
            If grobplanApCollection Is Nothing Then Throw New ArgumentNullException("Grobplan-Arbeitsplätze")
            Me._grobplanApCollection = grobplanApCollection
            Me._anzahlSpalten = 4 + (Me.GrobplanApCollection.Item(0).GrobplanApArtikelCollection.Item(0).GrobplanApArtikelIntervallCollection.Count * 3)
        End Sub

        ''' <summary>
        ''' Stores the basic production data and sets the column count to the label column plus one
        ''' per interval; for example 6 intervals give 7 columns.
        ''' </summary>
        Public Sub SetCollection(ByVal grobplanIntervallGrundproduktionCollection As GrobplanIntervallGrundproduktionCollection)
            If grobplanIntervallGrundproduktionCollection Is Nothing Then Throw New ArgumentNullException("Grobplan-Grundproduktion")
            Me._grobplanIntervallGrundproduktionCollection = grobplanIntervallGrundproduktionCollection
            Me._anzahlSpalten = 1 + Me.GrobplanIntervallGrundproduktionCollection.Count
        End Sub

#End Region

    End Class
End Namespace
