' The event data of ApplicatorJob.PaletteCreated and EtikettenJob.PaletteCreated: the key (shipping unit, year) of the
' pallet just created. 094's class of this name (another version) carries the pallet itself.
Public Class PaletteCreatedEventArgs
    Inherits EventArgs

    Public Sub New(ByVal versandeinheit As String, ByVal belegjahr As Short)
        Me.Versandeinheit = versandeinheit
        Me.Belegjahr = belegjahr
    End Sub

    Public ReadOnly Property Versandeinheit As String
    Public ReadOnly Property Belegjahr As Short
End Class
