' Determines which position on a pallet, identified by shipping unit number and document year, a
' stock line is booked against, and fills the pallet stock positions for that line. GetPalettePos
' first narrows the pallet's positions by article and variant. Where several positions match, it
' narrows them further by the line's batches and serial numbers. It then reads stock rows for the
' pallet in up to three passes and hands each accepted row to FillPaletteLagerposition until the
' imported quantity covers the line. The ByRef arguments lagerPosImportiert and
' palettenLagerpositionen go to every fill call, and the resulting position is reloaded from
' PalettenManager by its StID.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Wawi.Tools

Partial Public Class MdeBelegHelper

#Region "Paletten"
#Region "Properties"
#End Region
    ''' <summary>
    ''' Gibt eine Palettenposition passend zur übergebenen Warenposition zurück
    ''' </summary>
    ''' <param name="versandeinheit0"></param>
    ''' <param name="belegjahr0"></param>
    ''' <param name="lagerPos"></param>
    ''' <param name="artikelnummer"></param>
    ''' <param name="auspraegungId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetPalettePos(ByVal versandeinheit0 As Long, ByVal belegjahr0 As Short, _
                                   ByVal lagerPos As LagerPositionWithArtikel, _
                                   ByVal artikelnummer As String, ByVal auspraegungId As Integer, _
                                   ByVal bestandsWirkung As Short, _
                                   ByRef lagerPosImportiert As LagerPositionWithArtikel, _
                                   ByRef palettenLagerpositionen As PalettenLagerpositionen) As IPalettePosition
        Try
            Dim pal As IPalette = Nothing

            Try
                ' Any failure while loading the pallet is swallowed and treated like a missing
                ' pallet, so the method returns Nothing instead of throwing.
                pal = Me.PalettenManager.GetPalette(versandeinheit0.ToString(), belegjahr0)
            Catch ex As Exception
            End Try

            If pal Is Nothing Then
                Return Nothing
            End If

            ' paletteExists means a single target position is known, and addMehrere means several
            ' candidates remain for the stock query to choose from. stid and referenzstid hold the
            ' keys of the chosen position.
            Dim paletteExists As Boolean = False
            Dim palettePos As IPalettePosition = Nothing
            Dim addMehrere As Boolean = False
            Dim stid As Integer = 0
            Dim referenzstid As Integer = 0

            ' The cases are tried in order. A pallet with no positions matches none of them, so
            ' both flags stay False and the method returns Nothing further down.
            Select Case True
                ' AndAlso ensures First is only read when exactly one position exists.
                Case pal.Positionen.Count = 1 AndAlso pal.Positionen.First.Artikelnummer = artikelnummer AndAlso pal.Positionen.First.AuspraegungID = auspraegungId
                    paletteExists = True
                    palettePos = pal.Positionen.First
                    stid = palettePos.StID
                    referenzstid = palettePos.ReferenzStID
                Case pal.Positionen.Count >= 1 AndAlso pal.Positionen.Where(Function(pp) pp.Artikelnummer = artikelnummer AndAlso pp.AuspraegungID = auspraegungId).ToList.Count = 1
                    paletteExists = True
                    palettePos = pal.Positionen.Where(Function(pp) pp.Artikelnummer = artikelnummer AndAlso pp.AuspraegungID = auspraegungId).First
                    stid = palettePos.StID
                    referenzstid = palettePos.ReferenzStID
                ' Positions exist, but none carries the requested article and variant.
                Case pal.Positionen.Count >= 1 AndAlso pal.Positionen.Where(Function(pp) pp.Artikelnummer = artikelnummer AndAlso pp.AuspraegungID = auspraegungId).ToList.Count = 0
                    Return Nothing
                ' Several positions match, so the line's batches and serial numbers narrow them.
                ' Example: positions A and B both hold the article, only B has batch K1, and the
                ' line carries K1 and no serial numbers, so chargenPos = [B] and B is fixed.
                Case pal.Positionen.Count > 1 AndAlso pal.Positionen.Where(Function(pp) pp.Artikelnummer = artikelnummer AndAlso pp.AuspraegungID = auspraegungId).ToList.Count > 1
                    addMehrere = True
                    Dim pos As IList(Of IPalettePosition) = pal.Positionen.Where(Function(pp) pp.Artikelnummer = artikelnummer AndAlso pp.AuspraegungID = auspraegungId).ToList
                    Dim chargenPos As IList(Of IPalettePosition) = New List(Of IPalettePosition)
                    'Enthält die Chargen zum Aggregieren
                    If lagerPos.ChargenCollection.Any Then
                        For Each ch As ChargenEintrag In lagerPos.ChargenCollection
                            For Each ppos As IPalettePosition In pos
                                ' The reference check keeps a position from being added twice when
                                ' it holds several of the line's batches; the serial number loop
                                ' below does the same.
                                If ppos.Chargen.Where(Function(c) c.Charge = ch.Charge).Any = True AndAlso chargenPos.Where(Function(i) ppos Is i).Any = False Then chargenPos.Add(ppos)
                            Next
                        Next
                    End If
                    Dim snPos As IList(Of IPalettePosition) = New List(Of IPalettePosition)
                    'Enthält die Seriennummern zum Aggregieren
                    If lagerPos.SeriennummernEintraege.Any Then
                        For Each se As SeriennummernEintrag In lagerPos.SeriennummernEintraege
                            For Each ppos As IPalettePosition In pos
                                If ppos.Seriennummern.Where(Function(s) s.Seriennummer = se.Seriennummer).Any = True AndAlso snPos.Where(Function(i) ppos Is i).Any = False Then snPos.Add(ppos)
                            Next
                        Next
                    End If
                    ' Collects positions that appear in both chargenPos and snPos, compared by
                    ' reference, so they hold one of the line's batches and one of its serial
                    ' numbers.
                    Dim chSnPos As IList(Of IPalettePosition) = New List(Of IPalettePosition)
                    'Enthält die Chargen-Seriennummern zum Aggregieren
                    If lagerPos.ChargenCollection.Any AndAlso lagerPos.SeriennummernEintraege.Any Then
                        If chargenPos.Any AndAlso snPos.Any Then
                            For Each snppos In snPos
                                If chargenPos.Where(Function(cp) cp Is snppos).Any AndAlso chSnPos.Where(Function(cp) cp Is snppos).Any = False Then
                                    chSnPos.Add(snppos)
                                End If
                            Next
                        End If
                    End If
                    ' The list that decides depends on what the line carries. Only a single
                    ' remaining candidate fixes the position. Otherwise paletteExists stays False
                    ' and the stock query below picks rows itself.
                    Select Case True
                        Case lagerPos.ChargenCollection.Any AndAlso lagerPos.SeriennummernEintraege.Any
                            If chSnPos.Count = 1 Then
                                paletteExists = True
                                palettePos = chSnPos.First
                                stid = palettePos.StID
                                referenzstid = palettePos.ReferenzStID
                            End If
                        Case lagerPos.ChargenCollection.Any AndAlso lagerPos.SeriennummernEintraege.Any = False
                            If chargenPos.Count = 1 Then
                                paletteExists = True
                                palettePos = chargenPos.First
                                stid = palettePos.StID
                                referenzstid = palettePos.ReferenzStID
                            End If
                        Case lagerPos.ChargenCollection.Any = False AndAlso lagerPos.SeriennummernEintraege.Any
                            If snPos.Count = 1 Then
                                paletteExists = True
                                palettePos = snPos.First
                                stid = palettePos.StID
                                referenzstid = palettePos.ReferenzStID
                            End If
                        Case lagerPos.ChargenCollection.Any = False AndAlso lagerPos.SeriennummernEintraege.Any = False
                            If pos.Count = 1 Then
                                paletteExists = True
                                palettePos = pos.First
                                stid = palettePos.StID
                                referenzstid = palettePos.ReferenzStID
                            End If
                    End Select
            End Select

            If paletteExists = True OrElse addMehrere Then

                Dim dpk As IList(Of String) = New List(Of String)
                Dim dsn As IList(Of String) = New List(Of String)
                ' These batch and serial lists filter the first query passes.
                If lagerPos.ChargenCollection.Any Then dpk = (From ch In lagerPos.ChargenCollection Select ch.Charge).ToList
                If lagerPos.SeriennummernEintraege.Any Then dsn = (From ch In lagerPos.SeriennummernEintraege Select ch.Seriennummer).ToList
                Dim ttarget As Boolean = False
                Dim dpkToQuery As IList(Of String) = dpk
                Dim dsnToQuery As IList(Of String) = dsn
                Dim ttStep As Integer = 1
                ' When a position is fixed, only stock rows with its StID and ReferenzStID are
                ' accepted. firstStid starts at that StID, so it is unchanged after the loop.
                Dim positionFixed As Boolean = paletteExists
                Dim firstStid As Integer = stid

                Do
                    ' With bestandsWirkung >= 0 the step jumps to 2 before the first query, so the
                    ' passes are 2 and 3. With a negative value the passes are 1, 2 and 3. Only
                    ' step 1 passes True as the last query argument.
                    If ttStep = 1 AndAlso bestandsWirkung >= 0 Then
                        'Bestandswirkung  >= 0 .. Zuerst nach Pos mit vorhandenem Bestand suchen
                        ttStep = ttStep + 1
                    Else
                        'Bestandswirkung < - > keine weitere Iteration!
                    End If

                    ' In step 3 the query receives empty batch and serial lists instead of the
                    ' line's.
                    If ttStep = 3 Then
                        'Bestandswirkung >= 0 .. und keine Pos mit Bestand gefunden (durchlauf 1 oder 2)... nun nach leeren Pos suchen
                        dpkToQuery = New List(Of String)
                        dsnToQuery = New List(Of String)
                    End If

                    ' The reader is disposed by Using before the next pass starts or the loop
                    ' exits.
                    Using xrd2 As IGenericReader = MdeBelegHelperDataProvider.GetPalettePosBestandSelectCommand(Me._man, versandeinheit0, belegjahr0,
                                                                                         artikelnummer, auspraegungId,
                                                                                         dpkToQuery,
                                                                                         dsnToQuery,
                                                                                         Decimal.Zero,
                                                                                         ttStep = 1).ExecuteReader
                        While xrd2.Read
                            Dim stid_test = xrd2.GetInt32("StID")
                            Dim referenzstid_test = xrd2.GetInt32("ReferenzStID")

                            If positionFixed Then
                                If stid = stid_test AndAlso referenzstid = referenzstid_test Then
                                    'okay
                                Else
                                    Continue While
                                End If
                            End If

                            ' Each row works on a fresh clone minus what is already imported, so
                            ' the fill sees only the quantity still open.
                            Dim lagerposClone As LagerPositionWithArtikel = lagerPos.Clone()
                            lagerposClone = lagerposClone.Substruct(lagerPosImportiert, False, False)

                            ' The fill receives the reader positioned on the current row together
                            ' with the ByRef accumulators.
                            If Me.FillPaletteLagerposition(versandeinheit0, belegjahr0, stid, referenzstid, lagerposClone, bestandsWirkung, xrd2, lagerPosImportiert, palettenLagerpositionen) Then
                                If paletteExists = False Then
                                    paletteExists = True
                                    ' The first row that fills successfully supplies the StID that
                                    ' is returned when no position was fixed beforehand.
                                    firstStid = stid_test
                                End If
                            End If

                            ' Both loops stop once the imported base quantity reaches the line's.
                            ' Example: for a line of 10, if the fills bring
                            ' lagerPosImportiert.MengeBasis to 6 and then to 10, the check 10 >=
                            ' 10 ends the search.
                            If lagerPosImportiert.MengeBasis >= lagerPos.MengeBasis Then
                                ttarget = True
                                Exit While
                            End If
                        End While

                    End Using

                    ' If the quantity is not yet covered, the next pass runs. After step 3 the
                    ' loop ends even if the quantity is still short.
                    If ttarget Then Exit Do
                    ttStep = ttStep + 1
                Loop While ttStep <= 3
                stid = firstStid
            End If

            ' Reached when no position was fixed and no stock row was filled.
            If paletteExists = False Then Return Nothing

            ' The position is reloaded from PalettenManager by StID rather than returning
            ' palettePos. A shipping unit or year that is not positive yields Nothing.
            If versandeinheit0 > 0 AndAlso belegjahr0 > 0 Then
                Dim ppos As IPalettePosition = Nothing
                Try
                    ppos = Me.PalettenManager.GetPalettePos(versandeinheit0.ToString(), belegjahr0, stid)
                    Return ppos
                Catch ex As Exception
                    Throw
                End Try
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Throw without an argument rethrows and keeps the original stack trace.
            Throw
        End Try
    End Function
#End Region

End Class
