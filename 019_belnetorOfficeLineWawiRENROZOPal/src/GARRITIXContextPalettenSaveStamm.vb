Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>Context of the pallet master-data save (PalettenDataProvider, list PalettenStammdatenSave): the pallets to save.</summary>
Public Class GARRITIXContextPalettenSaveStamm
    Inherits GarritixContextEngine

    Private ReadOnly _errors As ApplicationStateInfo

    Public Sub New(paletten As PalettenCollection, errors As ApplicationStateInfo)
        Me.Paletten = paletten
        _errors = errors
    End Sub

    Public Property Paletten As PalettenCollection

    ''' <summary>The caller's error container where it passes one, else the context's own.</summary>
    Public Shadows ReadOnly Property Errors As ApplicationStateInfo
        Get
            Return If(_errors, MyBase.Errors)
        End Get
    End Property
End Class
