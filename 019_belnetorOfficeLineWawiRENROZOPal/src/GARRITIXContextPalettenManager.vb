Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>Context of the pallet manager's traceability lists (before/after generating and saving the documents).</summary>
Public Class GARRITIXContextPalettenManager
    Inherits GarritixContextEngine

    Private ReadOnly _errors As ApplicationStateInfo

    Public Sub New(palettenManager As PalettenManager, errors As ApplicationStateInfo)
        Me.PalettenManager = palettenManager
        _errors = errors
    End Sub

    Public Property PalettenManager As PalettenManager

    ''' <summary>The caller's error container where it passes one, else the context's own.</summary>
    Public Shadows ReadOnly Property Errors As ApplicationStateInfo
        Get
            Return If(_errors, MyBase.Errors)
        End Get
    End Property
End Class
