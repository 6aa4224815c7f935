' The load carriers (and layer separators) of a pallet or document (defined by no folder; 019 names it).
Imports belnetor.OfficeLine.Integration.Paletten
Public Class LadungstraegerCollection
    Inherits LadungstraegerCollectionBase

    Public Overloads Sub Merge(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal carriers As LadungstraegerCollectionBase)
        Merge(carriers)
    End Sub

    ''' <summary>Replaces the carriers by copies of those of source.</summary>
    Public Sub CopyValues(ByVal source As LadungstraegerCollectionBase)
        Clear()
        Merge(source)
    End Sub

    ''' <summary>Copies of the carriers for parentPalette, as a LadungstraegerCollection.</summary>
    Public Shadows Function Clone(ByVal parentPalette As IPalette) As LadungstraegerCollection
        Return DirectCast(MyBase.Clone(parentPalette), LadungstraegerCollection)
    End Function

    ''' <summary>True when both hold equal carriers (Ladungstraeger.Equals) in the same order; Palette.Equals compares
    ''' the layer separators of a pallet and its copy by this.</summary>
    Public Overloads Function Equals(ByVal other As LadungstraegerCollection) As Boolean
        If other Is Nothing OrElse other.Count <> Count Then Return False
        For i As Integer = 0 To Count - 1
            If Not Me(i).Equals(other(i)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Adds the carrier line lt (020 reads the lines of a document back from its data container).</summary>
    Public Sub AddLadungstraeger(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lt As Ladungstraeger)
        Merge(lt)
    End Sub

    ''' <summary>Adds the layer separator line lt.</summary>
    Public Sub AddLagentrenner(ByVal man As Renlarex.OfficeLine.Engine.Mandant, ByVal lt As Ladungstraeger)
        Merge(lt)
    End Sub

End Class
