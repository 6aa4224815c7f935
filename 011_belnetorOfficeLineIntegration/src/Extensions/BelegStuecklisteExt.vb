' Rolls up and checks parts-list quantities of a Beleg position. ParentMenge converts an entry's
' base quantity into the number of parent units it covers. CalculateNodes walks the tree
' recursively: each Handel-type entry gets its MengeBasis from its children, and at every level
' all entries must agree on the parent quantity, otherwise an OfficeLineException names the
' mismatching article numbers. AddMenge books storage quantities only onto non-Handel entries, so
' Handel entries receive their quantity from CalculateNodes.
Imports System
Imports System.Linq
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi.Basic
Imports System.Runtime.CompilerServices
Imports Renlarex.OfficeLine.Wawi.LagerEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Namespace Extensions

    Public Module BelegStuecklisteExt

        ''' <summary>
        ''' Compares every entry's ParentMenge with the first entry's. The message lists all
        ''' mismatching Artikelnummer values and the Positionsnummer of the first entry's Parent. An
        ''' empty collection passes.
        ''' </summary>
        Private Sub validate(ByVal stuecklliste As BelegStuecklisteCollection)

            If stuecklliste.Count = 0 Then Return

            Dim root As BelegStueckliste = stuecklliste(0)
            Dim invalid = stuecklliste.Where(Function(x) x.ParentMenge <> ParentMenge(root))

            If invalid.Count > 0 Then
                Dim erg As String = String.Format(My.Resources.errMengeFuerStuecklistenartikelX0Ungueltig, String.Join(", ", invalid.Select(Function(x) x.Artikelnummer).ToArray()))
                erg = String.Format(My.Resources.errPosMeldung, root.Parent.Positionsnummer, erg)
                Throw New OfficeLineException(erg)
            End If

        End Sub

        <Extension()> _
        Public Function ParentMenge(ByVal aStuecklliste As BelegStueckliste) As Decimal

            ' For example, MengeBasis 6 with MengeFaktor 3 gives 2 parent units; a factor of zero
            ' or less returns MengeBasis unchanged.
            If aStuecklliste.MengeFaktor > 0 Then
                Return aStuecklliste.MengeBasis / aStuecklliste.MengeFaktor
            Else
                Return aStuecklliste.MengeBasis
            End If

        End Function

        <Extension()> _
        Public Function CalculateNodes(ByVal aStuecklliste As BelegStuecklisteCollection) As Decimal

            ' An empty list yields 0, which also becomes the MengeBasis of a Handel entry without
            ' children.
            If aStuecklliste.Count = 0 Then Return 0

            ' Recursion runs before the level check, so nested Handel entries have their
            ' MengeBasis set before they are compared. For example, children with MengeBasis 4 and
            ' factor 2 and with MengeBasis 6 and factor 3 both give 2, so the Handel entry gets
            ' MengeBasis 2.
            For Each Stueckliste As BelegStueckliste In aStuecklliste.Where(Function(x) x.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel)
                Stueckliste.MengeBasis = Stueckliste.Stuecklisten.CalculateNodes
                validate(Stueckliste.Stuecklisten)
            Next

            validate(aStuecklliste)
            ' After validation all entries agree, so the first entry's ParentMenge stands for the
            ' whole level.
            Return aStuecklliste(0).ParentMenge

        End Function

        <Extension()>
        Public Sub AddMenge(ByVal aStck As BelegStueckliste, ByVal lagerPos As Renlarex.OfficeLine.Wawi.LagerEngine.LagerPosition)

            If aStck.Stuecklistentyp = Renlarex.OfficeLine.Wawi.Tools.Stuecklistentyp.Handel Then
                Throw New System.ArgumentException("Stuecklistentyp = Tools.Stuecklistentyp.Handel not Supported")
            End If

            If aStck.Lagerplatz Is Nothing Then
                aStck.Lagerplatz = New LagerPositionCollection()
            End If

            LagerPosition.Merge(aStck.Lagerplatz, lagerPos)

            aStck.MengeBasis += lagerPos.MengeBasis

        End Sub

    End Module

End Namespace
