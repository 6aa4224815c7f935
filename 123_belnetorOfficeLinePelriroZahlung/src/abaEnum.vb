''' <summary>
''' Holds license application ids and the client property id for associated-account lookup.
''' </summary>
Public Class abaEnum

    Public Enum SECURITY_APPS
        SECURITY_APP_UNKNOWN = 0
        SECURITY_APP_Zahlungsavis = 91
    End Enum

    Public Enum abaZahlungsavisManProp
        VerbandskontoVerwendung = 250209101
    End Enum
End Class
