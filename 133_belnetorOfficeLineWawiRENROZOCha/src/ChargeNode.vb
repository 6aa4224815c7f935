' Models a batch (article, Auspraegung id, charge) as a tree node with child batches in
' NestedChargen and a back link in Parent. Bag, Errors, FaBelIdsFM and NestedChargen are created
' lazily on first access, so callers never get Nothing from them. ParentExists walks the Parent
' chain to find an ancestor with the same three keys. TotalNodes and High measure the subtree
' below a node.
Imports System.Collections.Generic
Imports System.Linq
Imports Renlarex.OfficeLine.Shared

Public Class ChargeNode
    Public Artikel As String
    Public Matchcode As String
    Public Charge As String
    Public AuspraegungId As Integer


    Private _bag As ParameterBag
    Public ReadOnly Property Bag As ParameterBag
        Get
            If _bag Is Nothing Then _bag = New ParameterBag
            Return _bag
        End Get
    End Property

    Private _errors As ApplicationStateInfo
    Public ReadOnly Property Errors As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

    Private _faBelIdsFM As List(Of Integer)
    Public ReadOnly Property FaBelIdsFM As List(Of Integer)
        Get
            If _faBelIdsFM Is Nothing Then _faBelIdsFM = New List(Of Integer)
            Return _faBelIdsFM
        End Get
    End Property


    Private _nestedChargen As ChargeNodeCollection
    Public ReadOnly Property NestedChargen As ChargeNodeCollection
        Get
            If _nestedChargen Is Nothing Then _nestedChargen = New ChargeNodeCollection
            Return _nestedChargen
        End Get
    End Property

    Public Parent As ChargeNode


    ''' <summary>
    ''' Checks only the ancestors of the given node, not the node itself, by recursing up the Parent
    ''' chain. For a chain A to B to C, asking about C with A's keys matches after two steps, while
    ''' asking about A returns False at once.
    ''' </summary>
    Public Function ParentExists(ByVal node As ChargeNode, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal charge As String) As Boolean
        If node.Parent Is Nothing Then
            'wenn es keinen Parent mehr gibt, dann wurde der Parent nicht gefunden
            Return False
        End If
        ' A match needs all three of Artikel, AuspraegungId and Charge to be equal; And evaluates
        ' all three comparisons.
        If node.Parent.Artikel = artikel And node.Parent.AuspraegungId = auspraegungId And node.Parent.Charge = charge Then
            'parent that matches exists
            Return True
        End If
        Return ParentExists(node.Parent, artikel, auspraegungId, charge)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("{0}:{1}:{2}", Me.Artikel, Me.AuspraegungId, Me.Charge)
    End Function

    'rekursiv bis zum ende oder fehler
    Public Function TotalNodes() As Short
        ' Counts this node plus all descendants; a root with two leaf children gives 1 + 1 + 1 =
        ' 3.
        Dim result As Integer = 0
        For Each item In NestedChargen
            result += item.TotalNodes
        Next
        ' CShort throws OverflowException once the count exceeds 32767.
        Return CShort(result + 1)
    End Function

    Public Function High() As Short
        ' Depth of the subtree counted in nodes: a leaf gives 1, a root whose deepest child is a
        ' leaf gives 2.
        If NestedChargen.Count = 0 Then Return 1
        Return CShort(NestedChargen.Max(Function(x) x.High) + 1)
    End Function

End Class
