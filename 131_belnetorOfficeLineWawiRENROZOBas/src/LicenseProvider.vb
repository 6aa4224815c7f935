' Routes license editing, validation and retrieval by security app id. SECURITY_APP_VERLEIHUNG and
' SECURITY_APP_LADUNGSTRAEGER go to Verleihung.LicenseProvider, and every other id goes to
' Security. GetLicense also turns the error type used by the Verleihung path into the caller's
' ApplicationStateInfo.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.OfficeLine.Data

Public Class LicenseProvider

  ''' <summary>
  ''' Passes man and errors unchanged to whichever handler the app id selects.
  ''' </summary>
  Public Shared Sub LicenzeEdit(ByVal man As Mandant, ByVal securityId As abaEnum.SECURITY_APPS, ByVal errors As ApplicationStateInfo)
    Select Case securityId
      Case abaEnum.SECURITY_APPS.SECURITY_APP_VERLEIHUNG, abaEnum.SECURITY_APPS.SECURITY_APP_LADUNGSTRAEGER
        Verleihung.LicenseProvider.LicenzeEdit(man, securityId, errors)
      Case Else
        Security.LicenseEdit(man, securityId, errors)
    End Select
  End Sub
  ''' <summary>
  ''' addIn and errors are passed ByRef, so whatever the chosen handler assigns to them reaches the
  ''' caller.
  ''' </summary>
  Public Shared Function bLicValid(ByVal man As Mandant, ByVal lSecurityApp As abaEnum.SECURITY_APPS, ByRef addIn As Object, ByVal silentValidation As Boolean, ByRef errors As ApplicationStateInfo) As Boolean
    Select Case lSecurityApp
      Case abaEnum.SECURITY_APPS.SECURITY_APP_VERLEIHUNG, abaEnum.SECURITY_APPS.SECURITY_APP_LADUNGSTRAEGER
        Return Verleihung.LicenseProvider.bLicValid(man, lSecurityApp, addIn, silentValidation, errors)
      Case Else
        Return Security.bLicValid(man, lSecurityApp, addIn, silentValidation, errors)
    End Select
  End Function

  ''' <summary>
  ''' On the Verleihung path, errors are first collected in a LicErrorCollection and then copied
  ''' across; on the other path, errors goes straight to Security.goGetLicense.
  ''' </summary>
  Public Shared Function GetLicense(ByVal man As Mandant, ByVal lSecurityApp As abaEnum.SECURITY_APPS, ByRef addIn As Object, ByVal silentValidation As Boolean, ByRef errors As ApplicationStateInfo) As abaLicense
    Select Case lSecurityApp
      Case abaEnum.SECURITY_APPS.SECURITY_APP_VERLEIHUNG, abaEnum.SECURITY_APPS.SECURITY_APP_LADUNGSTRAEGER
        Dim grp As abaLicense
        Dim abaErrors As New LicErrorCollection
        grp = Verleihung.LicenseProvider.GetLicense(man, lSecurityApp, addIn, silentValidation, abaErrors)

        ' abaErrors was created just above, so the errors check decides. If the caller passed
        ' Nothing, the collected errors are dropped, while the license is still returned.
        If Not abaErrors Is Nothing AndAlso Not errors Is Nothing Then
          For Each err As LicErrorItem In abaErrors
            ' Every copied item is given Error severity, whatever it was in the source collection.
            errors.Add(New ApplicationStateInfoItem(err.lNumber, err.sDescription, err.sSource, ApplicationStateSeverity.Error))
          Next
        End If

        Return grp
      Case Else
        Return Security.goGetLicense(man, lSecurityApp, addIn, silentValidation, errors)
    End Select
  End Function


  Public Shared Function GetSecurityAppName(ByVal lSecurityApp As abaEnum.SECURITY_APPS) As String
    Return Security.SecurityAppName(lSecurityApp)
  End Function

End Class

Public Class RueckverfolgbarkeitGarritixHelper

  ''' <summary>
  ''' Returns the enum member's name; a numeric value with no defined member comes back as its
  ''' digits, for example "42".
  ''' </summary>
  Public Shared Function GetDefinitionListname(ByVal garritixListId As abaEnum.abaGarritixListId) As String

    Return garritixListId.ToString
  End Function

End Class
