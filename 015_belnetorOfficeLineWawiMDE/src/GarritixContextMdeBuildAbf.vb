Imports Renlarex.OfficeLine.Shared

''' <summary>
''' The context of the lists belnetorMdeBuildAbfAfterInitBeleg and belnetorMdeBuildAbfAfterAddPosition (MdeBuildAbfBelege):
''' the builder, and for a position the MDE position and the document position made from it. A handler (121) sets
''' Cancel to stop the builder.
''' </summary>
Public Class GarritixContextMdeBuildAbf
    Inherits Renlarex.OfficeLine.Engine.GarritixContextEngine

    Private _errors As ApplicationStateInfo

    Public Sub New(ByVal mdeBuildAbfBelege As MdeBuildAbfBelege, ByVal errors As ApplicationStateInfo)
        Me.New(mdeBuildAbfBelege, Nothing, Nothing, errors)
    End Sub

    Public Sub New(ByVal mdeBuildAbfBelege As MdeBuildAbfBelege, ByVal mdePos As MdeBelegPosition, ByVal pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition, ByVal errors As ApplicationStateInfo)
        Me.MdeBuildAbfBelege = mdeBuildAbfBelege
        Me.MdePos = mdePos
        Me.Pos = pos
        _errors = errors
    End Sub

    Public ReadOnly Property MdeBuildAbfBelege As MdeBuildAbfBelege
    Public ReadOnly Property MdePos As MdeBelegPosition
    Public ReadOnly Property Pos As Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition

    Public Shadows ReadOnly Property Errors() As ApplicationStateInfo
        Get
            If _errors Is Nothing Then _errors = New ApplicationStateInfo
            Return _errors
        End Get
    End Property

End Class
