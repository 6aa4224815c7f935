' Thin static wrappers around the Security class: LicenseEdit fetches the license for a mandant
' and security application and calls Edit on it, while ValidateLicense hands every argument to
' Lizenzpruefung and returns its result unchanged.
Imports System
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class LicenseProvider

       Public Shared Sub LicenseEdit(man As Mandant, securityId As MdeEnum.SECURITY_APPS, errors As ApplicationStateInfo)
           Dim abaLicense As abaLicense = Security.GetLicense(man, securityId, errors)
           abaLicense.Edit()
       End Sub

       Public Shared Function ValidateLicense(man As Mandant, ByVal securityApp As MdeEnum.SECURITY_APPS, ByRef addIn As Object, ByVal silentValidation As Boolean, ByRef errors As ApplicationStateInfo) As Boolean
           Return Security.Lizenzpruefung(man, securityApp, addIn, silentValidation, errors)
       End Function

End Class
