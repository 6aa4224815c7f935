' Copies payment conditions so that a second Beleg gets its own objects. The collection overload
' builds a new collection and fills it with one clone per entry in source order. The single-entry
' overload creates a new BelegZkd and copies onto it the amount, due date, collection type,
' discount and net terms, and credit card details.
Imports System.Runtime.CompilerServices
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Wawi
Imports Renlarex.OfficeLine.Wawi.BelegEngine
Imports Renlarex.OfficeLine.Wawi.Tools

Namespace Extensions

    Public Module BelegZkd

        <Extension()>
        Public Function Clone(ByVal aZkdCol As BelegZkdCollection) As BelegZkdCollection
            Dim retZkdCol As BelegZkdCollection = New BelegZkdCollection()

            For Each lZkd As BelegEngine.BelegZkd In aZkdCol
                retZkdCol.Add(BelegZkd.Clone(lZkd))
            Next
            Return retZkdCol
        End Function

        <Extension()>
        Public Function Clone(ByVal aZkd As BelegEngine.BelegZkd) As BelegEngine.BelegZkd
            ' Uses the parameterless constructor, so unlike the scaled-discount clone the copy is
            ' not constructed with any Beleg.
            Dim retZkd As BelegEngine.BelegZkd = New BelegEngine.BelegZkd()
            retZkd.Betrag = aZkd.Betrag
            retZkd.EKAzv = aZkd.EKAzv
            retZkd.Faelligkeit = aZkd.Faelligkeit
            retZkd.Inkassoart = aZkd.Inkassoart
            retZkd.IstStandard = aZkd.IstStandard
            retZkd.KreditkartenGenehmigung = aZkd.KreditkartenGenehmigung
            retZkd.KreditkartenGesellschaft = aZkd.KreditkartenGesellschaft
            retZkd.KreditkartenGueltigkeit = aZkd.KreditkartenGueltigkeit
            retZkd.KreditkartenInhaber = aZkd.KreditkartenInhaber
            retZkd.KreditkartenNummer = aZkd.KreditkartenNummer
            retZkd.Nettobedingung = aZkd.Nettobedingung
            retZkd.Skontobedingung1 = aZkd.Skontobedingung1
            retZkd.Skontobedingung2 = aZkd.Skontobedingung2
            retZkd.SkontoProzent1 = aZkd.SkontoProzent1
            retZkd.SkontoProzent2 = aZkd.SkontoProzent2
            retZkd.Zkd = aZkd.Zkd
            Return retZkd
        End Function

    End Module

End Namespace
