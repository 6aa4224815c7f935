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

End Class
