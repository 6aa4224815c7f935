' Declares the COM-visible SECURITY_APPS enum with explicit values; COM clients pass them as
' lSecurityApp to LicenzeEdit, so renumbering breaks compiled clients.
Imports system.Runtime.InteropServices
Imports Renlarex.OfficeLine.Interop

Namespace draroRel
<GuidAttribute("73E9FBE0-5FE3-48D7-AC0B-478BBA0EB588"), ComVisibleAttribute(True)> _
Public Enum SECURITY_APPS
    SECURITY_APP_UNKNOWN = 0
    SECURITY_APP_PALETTEN = 37
    SECURITY_APP_CHARGEN = 38
    SECURITY_APP_PALETTEN_ETIKETTIERUNG = 39
    SECURITY_APP_LADUNGSTRAEGER = 66
    SECURITY_APP_SERIENNUMMERN = 92
    SECURITY_APP_FREMDFERTIGUNG_ERWEITERT = 24
End Enum

End Namespace
