''' <summary>
''' Four import modes, numbered 0 to 3 in declaration order because no values are assigned.
''' </summary>
Public Class UiAdressenEnum

    Public Enum UiAdressImportModes
        UiAdressImportModeAdressen
        UiAdressImportModeKunden
        UiAdressImportModeLieferanten
        UiAdressImportModeBankverbindungen
    End Enum

End Class
