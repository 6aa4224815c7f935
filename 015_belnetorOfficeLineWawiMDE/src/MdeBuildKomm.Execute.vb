' The engine run of MdeBuildKomm (IMdeBuildEngine.Prepare/Execute, as MdeBuildEngineFactory starts it): the document is
' prepared, then the picking document is set up, gets one picking position per MDE position and is saved in its own
' transaction.
Partial Public Class MdeBuildKomm

    ''' <summary>
    ''' As the other engines (MdeBuildLager, MdeBuildAbf, MdeBuildPps): the prepared document, with the captured source
    ''' pallet positions that KomAddPosition hands to the split.
    ''' </summary>
    Public Overrides Sub Prepare()
        MdeBelegVorbereiten()
    End Sub

    Public Overrides Sub Execute()
        If Not InitBeleg(Nothing) Then Return
        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionen
            If Not KomAddPosition(mdePos) Then Return
        Next
        KomSaveBeleg(AutoVerarbeiten, True)
    End Sub

End Class
