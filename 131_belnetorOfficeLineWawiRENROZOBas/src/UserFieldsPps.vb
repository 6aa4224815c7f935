''' <summary>
''' Holds one user-field name constant, also defined with the same value in UserFieldsChargen.
''' </summary>
Public Class UserFieldsPps

    Public Const USERFIELD_PPS_UEBERNAHME_CHARGE_IN_FERTIGARTIKEL As String = "USER_UebernahmeChargeInFertigartikel"

End Class
