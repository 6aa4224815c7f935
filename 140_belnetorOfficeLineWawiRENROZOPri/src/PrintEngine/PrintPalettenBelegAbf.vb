' Prepares the pallet and load-carrier data of a document for printing through a
' PrintEngineBelegAbf. Prepare over a pallet collection walks each pallet and, recursively, its
' positions, turns every level into commands from SqlPrint and stores them in separate lists, then
' executes the lists in a fixed order and finally writes one summary row of joined pallet numbers
' and shipping units. The carrier overload merges the automatic carriers into the supplier ones,
' writes one row per supplier and own carrier with a sign taken from the document type, and
' subtracts the automatic counts again afterwards. Both public Prepare methods do nothing unless
' the engine prints by report engine.
Imports System.Text
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Integration.Print
Imports belnetor.OfficeLine.Wawi.RENROZO.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Print.DataAccess
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports BasicFunctions = belnetor.OfficeLine.Wawi.RENROZO.Paletten.BasicFunctions

Namespace PrintEngine
	Public Class PrintPalettenBelegAbf
		''' <summary>
		''' One command list per target routine; the lists are only appended to during Prepare and
		''' then executed in declaration order, which puts headers before positions and positions
		''' before their charges, serials and colli.
		''' </summary>
		Private _cmdPalKopf As New List(Of IGenericCommand)
		Private _cmdPalKopfFormatiert As New List(Of IGenericCommand)
		Private _cmdLT As New List(Of IGenericCommand)
        Private _cmdPalPos As New List(Of IGenericCommand)
        Private _cmdPalPosCh As New List(Of IGenericCommand)
        Private _cmdPalPosSerNr As New List(Of IGenericCommand)
        Private _cmdPalPosColli As New List(Of IGenericCommand)
        Private _cmdPalPosColliCh As New List(Of IGenericCommand)
        ''' <summary>
        ''' Created once in the constructor; every command built here comes from this engine and
        ''' carries its PrintId.
        ''' </summary>
        Private ReadOnly _printEngine As PrintEngineBelegAbf


        Public ReadOnly Property PrintEngine As PrintEngineBelegAbf
            Get
                Return Me._printEngine
            End Get
        End Property

        ''' <summary>
        ''' The two constructors differ only in whether the engine is built for a single document
        ''' position or for a whole document.
        ''' </summary>
        Public Sub New(ByVal man As Mandant, ByVal infodruckId As Integer, ByVal infodruckDatum As Date, ByVal printId As Integer, ByVal prepareInfoDruck As Boolean, ByVal usedSubDataSources As List(Of String), ByVal belegPosition As BelegPosition)
            Me._printEngine = New PrintEngineBelegAbf(man, infodruckId, infodruckDatum, printId, prepareInfoDruck, usedSubDataSources, belegPosition)
        End Sub


        Public Sub New(ByVal man As Mandant, ByVal infodruckId As Integer, ByVal infodruckDatum As Date, ByVal printId As Integer, ByVal prepareInfoDruck As Boolean, ByVal usedSubDataSources As List(Of String), ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg)
            Me._printEngine = New PrintEngineBelegAbf(man, infodruckId, infodruckDatum, printId, prepareInfoDruck, usedSubDataSources, beleg)
        End Sub

        Public Sub Prepare(ByVal paletten As PalettenCollection)
            ' Without the report engine nothing is collected or written, for pallets as well as
            ' for carriers.
            If Me._printEngine.PrintByReportEngine() = False Then
                Exit Sub
            End If

            Dim sbVsr As New StringBuilder
            Dim sbVsrVereinheit As New StringBuilder
            Dim sbPalId As New StringBuilder
            Dim sbPalIdVereinheit As New StringBuilder

            ' The formatted data source is registered only when there is at least one pallet,
            ' matching the summary row written further down.
            If paletten.Count > 0 Then
                Me._printEngine.AddUseDatasources("AbaPrintPalettenFormatiert")
            End If

            For j As Integer = 0 To paletten.Count - 1
                Dim pal As Palette = paletten(j)
                ' 1 Palette Kopf
                Me._cmdPalKopf.Add(SqlPrint.PalettePrintSaveCommand(pal, Me._printEngine))

                ' The four builders get the same pallet in parallel: raw shipping unit and pallet
                ' id, plus the variants formatted by BasicFunctions for the mandant.
                sbVsr.Append(pal.Versandeinheit)
                sbPalId.Append(pal.PalId)
                sbVsrVereinheit.Append(BasicFunctions.FormatVersandeinheit(Me._printEngine.Mandant, pal.Versandeinheit))
                sbPalIdVereinheit.Append(BasicFunctions.FormatPalettennummer(Me._printEngine.Mandant, pal.PalId))

                For Each palPos As PalettePosition In pal.Positionen
                    Me.Prepare(palPos)
                Next
                ' Line break after every third pallet, ", " between the others. Four pallets A to
                ' D give "A, B, C", a line break, then "D"; with exactly three a trailing line
                ' break remains.
                If (j + 1) Mod 3 = 0 Then
                    ' nach jeder dritten Palette: Zeilenumbruch am Ende
                    sbVsr.Append(System.Environment.NewLine)
                    sbPalId.Append(System.Environment.NewLine)
                    sbVsrVereinheit.Append(System.Environment.NewLine)
                    sbPalIdVereinheit.Append(System.Environment.NewLine)
                Else
                    ' nach dem letzten Element: Kein Komma hinzufügen
                    If sbVsr.Length > 0 And Not (j = paletten.Count - 1) Then
                        sbVsr.Append(", ")
                        sbPalId.Append(", ")
                        sbVsrVereinheit.Append(", ")
                        sbPalIdVereinheit.Append(", ")
                    End If
                End If
            Next

            ' Senden des Batches
            Try
                ' This order is what the routines get: all headers, then all positions, then
                ' charges, serials, colli and colli charges.
                Me._printEngine.ExecuteCommandList(_cmdPalKopf)
                Me._printEngine.ExecuteCommandList(_cmdPalKopfFormatiert)
                Me._printEngine.ExecuteCommandList(_cmdPalPos)
                Me._printEngine.ExecuteCommandList(_cmdPalPosCh)
                Me._printEngine.ExecuteCommandList(_cmdPalPosSerNr)
                Me._printEngine.ExecuteCommandList(_cmdPalPosColli)
                Me._printEngine.ExecuteCommandList(_cmdPalPosColliCh)

                ' The summary is executed directly rather than queued, and only if at least one
                ' shipping unit text was collected.
                If sbVsr.Length > 0 Then
                    SqlPrint.PalettenFormatiertPrintSaveCommand(sbVsr.ToString, sbVsrVereinheit.ToString, sbPalId.ToString, sbPalIdVereinheit.ToString, Me._printEngine).ExecuteNonQuery()
                End If
            Catch ex As Exception
                ' The failure is logged and rethrown unchanged, so the caller still sees it;
                ' commands already executed are not undone here.
                TraceLog.LogException(ex)
                Throw
            End Try
        End Sub

        Public Sub Prepare(ByVal ladungstraeger As ILadungstraegerContainer)
            If Me._printEngine.PrintByReportEngine() = False Then
                Exit Sub
            End If

            ' Three collections of the same carriers, one per causer: automatic, supplier and own.
            Dim lagerLTAuto As LadungstraegerCollectionBase = ladungstraeger.GetLadungstraegerCol(Me._printEngine.Mandant, PalettenEnum.AbfLadungstraegerVerursacher.Auto)
            Dim lagerLTLief As LadungstraegerCollectionBase = ladungstraeger.GetLadungstraegerCol(Me._printEngine.Mandant, PalettenEnum.AbfLadungstraegerVerursacher.Lieferant)
            Dim lagerLTEig As LadungstraegerCollectionBase = ladungstraeger.GetLadungstraegerCol(Me._printEngine.Mandant, PalettenEnum.AbfLadungstraegerVerursacher.Eigen)
            ' The sign is computed once and used for every carrier row of this print.
            Dim lagerWirkung As Short = Me.WirkungLadungstraeger()

            ' Folds the automatic carriers into the supplier collection so they are printed as
            ' supplier rows; entries with Anzahl 0 are dropped.
            Me.MergeLadungstraeger(lagerLTAuto, lagerLTLief, False)
            For i As Integer = 0 To lagerLTLief.Count - 1
                Dim lt As ILadungstraeger = lagerLTLief(i)
                lt.Verursacher = PalettenEnum.AbfLadungstraegerVerursacher.Lieferant
                Me._cmdLT.Add(SqlPrint.LadungstraegerPrintSaveCommand(lt, lagerWirkung, Me._printEngine))
            Next
            For i As Integer = 0 To lagerLTEig.Count - 1
                Dim lt As ILadungstraeger = lagerLTEig(i)
                lt.Verursacher = PalettenEnum.AbfLadungstraegerVerursacher.Eigen
                Me._cmdLT.Add(SqlPrint.LadungstraegerPrintSaveCommand(lt, lagerWirkung, Me._printEngine))
            Next
            ' Takes the automatic counts out of the supplier collection again and empties the
            ' automatic one once the commands have been built.
            Me.MergeLadungstraeger(lagerLTAuto, lagerLTLief, True)

            ' The carrier data source and main data set are added only when there is at least one
            ' row; the (possibly empty) list is executed either way.
            If _cmdLT.Count > 0 Then
                Me._printEngine.AddUseDatasources("AbaPrintLadungstraeger")
                Me._printEngine.AddMainDataSet()
            End If
            Me._printEngine.ExecuteCommandList(_cmdLT)
        End Sub

        ''' <summary>
        ''' Depth-first: sub-positions are queued before their parent, so in _cmdPalPos children
        ''' always precede the header position that contains them.
        ''' </summary>
        Private Sub Prepare(ByVal palPos As PalettePosition)
            For Each subPosition As PalettePosition In palPos.SubPositionen
                Me.Prepare(subPosition)
            Next

            ' 2 Palette Position
            _cmdPalPos.Add(SqlPrint.PalettePositionPrintSaveCommand(palPos, Me._printEngine))

            ' 4 Chargen                                     
            For Each charge As Integration.Charge In palPos.Chargen
                _cmdPalPosCh.Add(SqlPrint.PalettePositionChargePrintSaveCommand(palPos, charge, Me._printEngine))
            Next

            ' 5 SerienNummern
            For Each serienNummer As SeriennummernEintrag In palPos.Seriennummern
                _cmdPalPosSerNr.Add(SqlPrint.PalettePositionSerienNrPrintSaveCommand(palPos, serienNummer, Me._printEngine))
            Next

            ' 6 Colli
            For Each collo As Integration.Colli In palPos.Collis
                _cmdPalPosColli.Add(SqlPrint.PalettePositionColliPrintSaveCommand(palPos, collo, Me._printEngine))
                ' 7 Colli-Chargen
                For Each charge As Integration.Charge In collo.Chargen
                    _cmdPalPosColliCh.Add(SqlPrint.PalettePositionColliChargePrintSaveCommand(palPos, collo, charge, Me._printEngine))
                Next
            Next
        End Sub

        ''' <summary>
        ''' With reverse False, automatic carriers are relabelled as supplier and merged in; with
        ''' reverse True, their Anzahl and Gewicht are subtracted from every supplier entry with the
        ''' same Kennzeichen.
        ''' </summary>
        Private Sub MergeLadungstraeger(ByVal ladungstraegerAuto As LadungstraegerCollectionBase, ByVal ladungstraegerLief As LadungstraegerCollectionBase, ByVal reverse As Boolean)
            If Not reverse Then
                ' Walks backward only to mark each automatic carrier as supplier; nothing is
                ' removed in this loop.
                For c As Integer = ladungstraegerAuto.Count - 1 To 0 Step -1
                    Dim lt As ILadungstraeger = ladungstraegerAuto(c)
                    lt.Verursacher = PalettenEnum.AbfLadungstraegerVerursacher.Lieferant
                Next
                ladungstraegerLief.Merge(ladungstraegerAuto)
                ' Removal runs from the end so RemoveAt does not shift entries that have not been
                ' checked yet.
                For c As Integer = ladungstraegerLief.Count - 1 To 0 Step -1
                    Dim lt As ILadungstraeger = ladungstraegerLief(c)
                    If lt.Anzahl = 0 Then
                        ladungstraegerLief.RemoveAt(c)
                    End If
                Next
            Else
                For Each ltAuto As ILadungstraeger In ladungstraegerAuto
                    For Each ltLief As ILadungstraeger In ladungstraegerLief
                        If ltAuto.Kennzeichen <> ltLief.Kennzeichen Then
                            Continue For
                        End If
                        ' Every supplier entry with a matching Kennzeichen is reduced, so
                        ' duplicates of one Kennzeichen each lose the full automatic amount.
                        ltLief.Anzahl -= ltAuto.Anzahl
                        ltLief.Gewicht -= ltAuto.Gewicht
                    Next
                Next
                For c As Integer = ladungstraegerLief.Count - 1 To 0 Step -1
                    Dim lt As ILadungstraeger = ladungstraegerLief(c)
                    If lt.Anzahl = 0 Then
                        ladungstraegerLief.RemoveAt(c)
                    End If
                Next
                ' After subtraction the automatic collection is emptied, whatever its entries
                ' held.
                ladungstraegerAuto.Clear()
            End If
        End Sub

        ''' <summary>
        ''' Picks the sign in priority order: returns use the negated return effect; else a non-zero
        ''' delivered effect is negated for Erfassungsart 4000 and kept for 4100. Example: delivered
        ''' effect 1 gives -1 under 4000 and 1 under 4100. CShort throws OverflowException outside
        ''' the Short range.
        ''' </summary>
        Private Function WirkungLadungstraeger() As Short
            Dim result As Short

            If Me._printEngine.Beleg.Belegart.GleichgewichtsStatistikRetour Then
                result = CShort(-1 * Me._printEngine.Beleg.Belegart.GleichgewichtsStatistikRetourWirkung)
            ElseIf Me._printEngine.Beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung <> 0 And Me._printEngine.Beleg.Erfassungsart = 4000 Then
                result = CShort(-1 * Me._printEngine.Beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung)
            ElseIf Me._printEngine.Beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung <> 0 And Me._printEngine.Beleg.Erfassungsart = 4100 Then
                result = CShort(1 * Me._printEngine.Beleg.Belegart.GleichgewichtsStatistikGeliefertWirkung)
            End If
            ' Covers both no matching branch and a branch that produced 0: the document type's
            ' stock posting effect is used instead.
            If result = 0 Then
                result = Me._printEngine.Beleg.Belegart.LagerbuchungWirkung
            End If

            Return result
        End Function
    End Class
End Namespace
