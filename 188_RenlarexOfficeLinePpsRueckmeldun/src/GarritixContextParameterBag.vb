' Wraps a ParameterBag in an engine context object and rejects Nothing at construction, so Bag
' never returns Nothing.
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Data

Public Class GarritixContextParameterBag
    Inherits GarritixContextEngine

    Private _bag As ParameterBag

    Sub New(ByVal bag As ParameterBag)
        MyBase.new()
        ' The check runs after the base constructor, so the base is built even when this
        ' constructor throws.
        If bag Is Nothing Then
            Throw New ArgumentNullException("bag")
        End If
        _bag = bag
    End Sub

    Public ReadOnly Property Bag As ParameterBag
        Get
            Return _bag
        End Get
    End Property

End Class
