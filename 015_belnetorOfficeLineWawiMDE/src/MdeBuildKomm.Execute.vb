' The engine run of MdeBuildKomm (IMdeBuildEngine.Execute, as MdeBuildEngineFactory starts it): the picking document is
' set up, gets one picking position per MDE position and is saved in its own transaction.
Partial Public Class MdeBuildKomm

    Public Overrides Sub Execute()
        If Not InitBeleg(Nothing) Then Return
        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionen
            If Not KomAddPosition(mdePos) Then Return
        Next
        KomSaveBeleg(AutoVerarbeiten, True)
    End Sub

End Class
