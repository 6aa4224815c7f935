' The engine run of MdeBuildKomm (IMdeBuildEngine.Prepare/Execute, as MdeBuildEngineFactory starts it): the document is
' prepared, then the picking document is set up, gets one picking position per MDE article position and is saved in its
' own transaction.
Partial Public Class MdeBuildKomm

    ''' <summary>
    ''' As the other engines (MdeBuildLager, MdeBuildAbf, MdeBuildPps): the prepared document, with the captured source
    ''' pallet positions that KomAddPosition hands to the split.
    ''' </summary>
    Public Overrides Sub Prepare()
        MdeBelegVorbereiten()
    End Sub

    ''' <summary>
    ''' Only article lines are picked, as in MdeBuildLager/MdeBuildPps. With picking runs (end markers), Prepare
    ''' (prepareZwischenKommissionierung) has already put every article line on its run's picking document: those are saved.
    ''' </summary>
    Public Overrides Sub Execute()
        Dim vorbereitet As Boolean = PalettenManager.KommBelegManager.KomBelege.Count > 0
        If Not vorbereitet AndAlso Not InitBeleg(Nothing) Then Return
        For Each mdePos As MdeBelegPosition In MdeBeleg.MdePositionen
            If vorbereitet OrElse mdePos.lPosType <> MdeEnum.aoMdePositionsTypen.MdePositionsTypArtikel Then Continue For
            If Not KomAddPosition(mdePos) Then Return
        Next
        KomSaveBeleg(AutoVerarbeiten, True)
    End Sub

End Class
