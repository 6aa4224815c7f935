' The licence check of the rental module (belnetor.OfficeLine.Wawi.Verleihung.LicenseProvider, called by
' Verleihbuchungen and by 131's LicenseProvider), which no folder of the first commit holds. It asks the licence
' library (190, abaLicense) as 131's Security module does; what the library refuses stays refused.
Imports belnetor.OfficeLine.Wawi.abaTools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Public Class LicenseProvider

    Public Shared Function GetLicense(ByVal man As Mandant, ByVal app As Integer, ByRef addIn As Object, ByVal silentValidation As Boolean, ByVal licErrors As LicErrorCollection) As abaLicense
        Dim lic As New abaLicense
        Dim appName As String = If(app = 66, APP_NAME_LADUNGSTRAEGER, APP_NAME_VERLEIHUNG)
        If Not lic.bInit(man, CShort(app), appName, APP_VERSION_MAJOR, APP_VERSION_MINOR, APP_VERSION_REVISION,
                         APP_DEMOZEIT, APP_CLIENT, False, String.Empty, licErrors) Then
            If Not silentValidation Then MsgBox(licErrors.sDescription, vbCritical)
            Return lic
        End If
        lic.bRead(licErrors)
        Return lic
    End Function

    Public Shared Function bLicValid(ByVal man As Mandant, ByVal app As Integer, ByRef addIn As Object, ByVal silentValidation As Boolean, ByRef errors As ApplicationStateInfo) As Boolean
        Dim licErrors As New LicErrorCollection
        Dim lic As abaLicense = GetLicense(man, app, addIn, silentValidation, licErrors)
        Dim valid As Boolean = lic.bValidate(addIn, silentValidation, licErrors)
        If errors Is Nothing Then errors = New ApplicationStateInfo
        If licErrors.nCount > 0 Then
            errors.Add(New ApplicationStateInfoItem(abaLicense.ErrLizenzpruefung, licErrors.sDescription(), APP_NAME_VERLEIHUNG, ApplicationStateSeverity.Error))
        End If
        Return valid
    End Function

    ''' <summary>Shows the licence of the module (131's LicenseProvider.LicenzeEdit routes rental and load carriers here).</summary>
    Public Shared Sub LicenzeEdit(ByVal man As Mandant, ByVal app As Integer, ByVal errors As ApplicationStateInfo)
        GetLicense(man, app, Nothing, False, New LicErrorCollection).Edit()
    End Sub

End Class
