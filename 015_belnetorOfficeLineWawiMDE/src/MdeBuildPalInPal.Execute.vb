' The engine run of MdeBuildPalInPal (IMdeBuildEngine.Execute, as MdeBuildEngineFactory starts it): set up, then the
' pallets are saved in their own transaction.
Partial Public Class MdeBuildPalInPal

    Public Overrides Sub Execute()
        If bInitBeleg(Nothing) Then SavePaletten(True, AutoVerarbeiten)
    End Sub

End Class
