' IKomBelegManager's picking documents as 129 declares them (interface types), for KomBelegManager's own
' CurrentKomBeleg and KomBelege.
Imports belnetor.OfficeLine.Integration.Paletten

Partial Public Class KomBelegManager

    Private ReadOnly Property IKomBelegManager_CurrentKomBeleg As IKomBeleg Implements IKomBelegManager.CurrentKomBeleg
        Get
            Return CurrentKomBeleg
        End Get
    End Property

    Private ReadOnly Property IKomBelegManager_KomBelege As KomBelegeCollectionBase Implements IKomBelegManager.KomBelege
        Get
            Return KomBelege
        End Get
    End Property

End Class
