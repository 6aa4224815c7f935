' The positions of one pallet (defined by no folder; 019 names it): 129's PalettePositionenCollectionBase with the
' pallet they belong to.
Imports belnetor.OfficeLine.Integration.Paletten
Public Class PalettePositionenCollection
    Inherits PalettePositionenCollectionBase

    Private ReadOnly _parent As Palette

    Public Sub New(ByVal parent As Palette)
        _parent = parent
    End Sub

    ''' <summary>The sub positions of a position belong to the position's pallet.</summary>
    Public Sub New(ByVal parentPosition As PalettePosition)
        _parent = parentPosition.ParentPalette
    End Sub

    Public ReadOnly Property Parent As Palette
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>The highest StID of the positions (0 when there is none).</summary>
    Public ReadOnly Property MaxStID As Integer
        Get
            Dim max As Integer = 0
            For Each p As IPalettePosition In Me
                If p.StID > max Then max = p.StID
            Next
            Return max
        End Get
    End Property

    ''' <summary>The position with this key (its CollectionKey, "Versandeinheit:Belegjahr:StID"); Nothing when there is none.</summary>
    Default Public Overloads ReadOnly Property Item(ByVal key As String) As IPalettePosition
        Get
            Return Find(Function(p) p.CollectionKey = key)
        End Get
    End Property

    ''' <summary>True when a position with this key is in the collection.</summary>
    Public Overloads Function Contains(ByVal key As String) As Boolean
        Return Item(key) IsNot Nothing
    End Function

    ''' <summary>True when both hold equal positions (PalettePosition.Equals) in the same order; Palette.Equals compares
    ''' a pallet with its copy by this.</summary>
    Public Overloads Function Equals(ByVal other As PalettePositionenCollection) As Boolean
        If other Is Nothing OrElse other.Count <> Count Then Return False
        For i As Integer = 0 To Count - 1
            If Not CType(Me(i), PalettePosition).Equals(CType(other(i), PalettePosition)) Then Return False
        Next
        Return True
    End Function

End Class
