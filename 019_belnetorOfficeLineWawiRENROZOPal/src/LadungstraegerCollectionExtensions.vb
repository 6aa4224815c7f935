Imports System.Runtime.CompilerServices
Imports belnetor.OfficeLine.Integration.Paletten
Imports Renlarex.OfficeLine.Engine

''' <summary>The layer separators of a label configuration (EtikettenConfigDataProvider): a master load carrier of type Lage
''' with the configured count, factor and calculation, merged into the collection by Kennzeichen.</summary>
Public Module LadungstraegerCollectionExtensions

    <Extension()>
    Public Sub AddLagentrenner(ByVal lagentrenner As LadungstraegerCollectionBase, ByVal man As Mandant, ByVal kennzeichen As String, ByVal anzahl As Integer, ByVal anzahlFaktor As Integer, ByVal berechnungsart As PalettenEnum.LadungstraegerBerechnungsart)
        Dim lt As New Ladungstraeger(man, PalettenEnum.Ladungstraegertyp.Lage, Nothing)
        LadungstraegerBaseDataProvider.LoadLadungstraeger(man, lt, kennzeichen, PalettenEnum.Ladungstraegertyp.Lage)
        lt.Anzahl = anzahl
        lt.AnzahlFaktor = anzahlFaktor
        lt.Berechnungsart = berechnungsart
        lagentrenner.Merge(lt)
    End Sub

End Module
