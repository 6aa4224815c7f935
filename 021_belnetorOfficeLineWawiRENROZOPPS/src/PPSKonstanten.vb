''' <summary>
''' Collects, as constants, the names of user fields on production-order documents: sequence, lock
''' status, source document id, previous quantity, buffered start and end dates, and location.
''' </summary>
Public Class PpsKonstanten
    Public Structure BenutzerfelderFertigungsauftrag
        Public Const UserReihenfolge As String = "USER_Reihenfolge"
        Public Const UserSperrstatus As String = "USER_Sperrstatus"
        Public Const UserFieldFaBelegFaBelIDSource As String = "USER_SourceBelID"
        Public Const UserFieldFaBelegFaMengeAlt As String = "USER_FertigungsmengeAlt"
        Public Const UserFieldFaBelegSollEndInklPuffer As String = "USER_SollendterminInklPuffer"
        Public Const UserFieldFaBelegSollStartInklPuffer As String = "USER_SollstartterminInklPuffer"
        Public Const UserFieldFaBelegStandort As String = "USER_Standort"


    End Structure


End Class
