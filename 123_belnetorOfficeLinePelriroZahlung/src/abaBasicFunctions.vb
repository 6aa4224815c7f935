' Exposes the module's license check and license editing as instance methods of a public class.
' Arguments are forwarded unchanged.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Public Class abaBasicFunctions
    Public Function Lizenzpruefung(ByVal man As Mandant,
                                    ByVal lSecurityApp As abaEnum.SECURITY_APPS,
                              ByRef addIn As Object,
                                    ByVal silentValidation As Boolean,
                                    ByVal errors As ApplicationStateInfo) As Boolean
        ' addIn is passed by reference, so an add-in object taken from the client's cache reaches
        ' the caller.
        Return Security.bLicValid(man, lSecurityApp, addIn, silentValidation, errors)
    End Function
    Public Sub LizenzEdit(ByVal man As Mandant,
                          ByVal lSecurityApp As abaEnum.SECURITY_APPS,
                          ByVal errors As ApplicationStateInfo)
        Call Security.LicenseEdit(man, lSecurityApp, errors)
    End Sub
End Class
