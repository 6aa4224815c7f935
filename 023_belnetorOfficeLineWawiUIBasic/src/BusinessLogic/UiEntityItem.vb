' An entity the import screens (124, 171) fill from import rows, with the key of its rows and the errors met on them.
' The folders used it but no folder defined it.
Imports Renlarex.OfficeLine.Data.Entities
Imports Renlarex.OfficeLine.Shared

Namespace BusinessLogic

    Public Class UiEntityItem
        Inherits EntityItem

        Public Sub New(ByVal entityItem As EntityItem, ByVal uiKey As Object)
            Me.EntityItem = entityItem
            Me.UiKey = Renlarex.Core.Tools.ConversionHelper.ToString(uiKey)
        End Sub

        Public ReadOnly Property EntityItem As EntityItem
        Public ReadOnly Property UiKey As String
        Public ReadOnly Property Errors As New ApplicationStateInfo

    End Class

End Namespace
