''' <summary>
''' Smallest manager contract, holding only SilentMode, which each other manager interface here
''' declares itself instead of inheriting.
''' </summary>
Public Interface IPalettenManagerBase

    ' -------------------------------------------------------------------------------------------------
    ' Silentmode
    ' -------------------------------------------------------------------------------------------------
#Region "SILENTMODE"
    Property SilentMode() As Boolean
#End Region

End Interface
