' Checks and edits per-application licenses through abaLicense and caches one add-in object per
' application in the Mandant's ParameterBag. goGetLicense builds a license from fixed version and
' demo-day constants plus the display name from SecurityAppName, then reads it. bLicValid fetches
' that license, validates it with the passed or cached add-in and stores the add-in for later
' calls. License errors from each step are copied into an ApplicationStateInfo by
' ConvertLicError2ApplicationStateInfo, and ResetSecurity disposes the cached add-in of one
' application.
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Imports belnetor.OfficeLine.Wawi.abaTools
Imports belnetor.OfficeLine.Wawi.abaTools.abaAuthenticator
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

Module Security

    ''' <summary>
    ''' Prefix of the ParameterBag key; each cache key is this prefix followed by the SECURITY_APPS
    ''' value, so every application has its own slot per Mandant.
    ''' </summary>
    Private Const _sec_semaphore_Prefix As String = "oAddIn"
    Private Const SEC_DEMO_DAYS As Short = 10
    Private Const SEC_VERSION_MAJOR As Short = 9
    Private Const SEC_VERSION_MINOR As Short = 0
    Private Const SEC_VERSION_REVISION As Short = 2
    Private Const SEC_CLIENT As Boolean = False
    Private Const SEC_VERSION_ART As Boolean = True
    Private Const SEC_LIMIT_TEXT As String = ""

    Public Const SECURITY_APP_NAME_PALETTEN As String = "Palettenverwaltung"
    Public Const SECURITY_APP_NAME_CHARGEN As String = "Chargenverwaltung"
    Public Const SECURITY_APP_NAME_PALETTEN_ETIKETTIERUNG As String = "Palettenetikettierung"
    Public Const SECURITY_APP_NAME_VERLEIHUNG As String = "Verleihung"
    Public Const SECURITY_APP_NAME_LADUNGSTRAEGER As String = "Ladungsträgerkonten"
    Public Const SECURITY_APP_NAME_SERIENNUMMER As String = "Seriennummernverwaltung"
    Public Const SECURITY_APP_NAME_PPS_ERWEITERUNGEN As String = "Produktion Erweiterungen"
    Private Const SECURITY_APP_NAME_KASSE As String = "Kasse"


    ''' <summary>
    ''' Enum values without a case here fall through to an empty name.
    ''' </summary>
    Public Function SecurityAppName(ByVal lSecurityApp As abaEnum.SECURITY_APPS) As String
        Select Case lSecurityApp
            Case abaEnum.SECURITY_APPS.SECURITY_APP_CHARGEN : Return SECURITY_APP_NAME_CHARGEN
            Case abaEnum.SECURITY_APPS.SECURITY_APP_PALETTEN : Return SECURITY_APP_NAME_PALETTEN
            Case abaEnum.SECURITY_APPS.SECURITY_APP_PALETTEN_ETIKETTIERUNG : Return SECURITY_APP_NAME_PALETTEN_ETIKETTIERUNG
            Case abaEnum.SECURITY_APPS.SECURITY_APP_LADUNGSTRAEGER : Return SECURITY_APP_NAME_LADUNGSTRAEGER
            Case abaEnum.SECURITY_APPS.SECURITY_APP_SERIENNUMMERN : Return SECURITY_APP_NAME_SERIENNUMMER
            Case abaEnum.SECURITY_APPS.SECURITY_APP_PPS_ERWEITERUNGEN : Return SECURITY_APP_NAME_PPS_ERWEITERUNGEN
        End Select

        Return ""
    End Function

    Public Function bLicValid(ByVal man As Mandant, _
                            ByVal lSecurityApp As abaEnum.SECURITY_APPS, _
                            ByRef addIn As Object, _
                            ByVal silentValidation As Boolean, _
                            ByVal errors As ApplicationStateInfo) _
                        As Boolean

        Dim lic As abaLicense
        Dim LicErrors As New LicErrorCollection

        ' Created on demand so the lookups and writes below have a bag to use.
        If man.ParameterBag Is Nothing Then
            man.ParameterBag = New ParameterBag
        End If

        ' A caller-supplied add-in takes priority; only when none is passed is the object cached
        ' by an earlier call reused.
        If addIn Is Nothing Then
            If man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & lSecurityApp) Then
                addIn = man.ParameterBag.ObjectValues(_sec_semaphore_Prefix & lSecurityApp)
            End If
        End If

        lic = goGetLicense(man, lSecurityApp, addIn, silentValidation, errors)

        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        ' goGetLicense returns Nothing only when its init fails in a non-silent run, after it has
        ' shown the message box.
        If lic Is Nothing Then
            Return False
        End If
        bLicValid = lic.bValidate(addIn, silentValidation, LicErrors)

        ' The add-in is cached when the key is absent or holds Nothing; an existing non-Nothing
        ' entry is left untouched.
        If Not man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & lSecurityApp) Then
            man.ParameterBag.ObjectValues(_sec_semaphore_Prefix & lSecurityApp) = addIn
        End If
        If man.ParameterBag.ObjectValues(_sec_semaphore_Prefix & lSecurityApp) Is Nothing Then
            man.ParameterBag.ObjectValues(_sec_semaphore_Prefix & lSecurityApp) = addIn
        End If
        ConvertLicError2ApplicationStateInfo(LicErrors, errors)
    End Function

    Public Function goGetLicense(ByVal man As Mandant, _
                                ByVal lSecurityApp As abaEnum.SECURITY_APPS, _
                                ByRef addIn As Object, _
                                ByVal silentValidation As Boolean, _
                                ByVal errors As ApplicationStateInfo) As abaLicense

        Dim lic As New abaLicense
        Dim CurVers As Version
        Dim LicErrors As New LicErrorCollection

        Dim packageProduction As Boolean = False

        If errors Is Nothing Then
            errors = New ApplicationStateInfo
        End If

        ' Only SECURITY_APP_PALETTEN_ETIKETTIERUNG sets this flag, which is passed to bInit.
        If lSecurityApp = abaEnum.SECURITY_APPS.SECURITY_APP_PALETTEN_ETIKETTIERUNG Then packageProduction = True

        CurVers = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version

        If Not lic.bInit(man, _
                        lSecurityApp, _
                        SecurityAppName(lSecurityApp), _
                        SEC_VERSION_MAJOR, SEC_VERSION_MINOR, SEC_VERSION_REVISION, _
                        SEC_DEMO_DAYS, _
                        packageProduction, _
                        SEC_VERSION_ART, _
                        String.Empty, _
                        LicErrors) Then

            ' In a silent run a failed init does not stop the method: the license is still read
            ' and returned, with its errors passed on.
            If Not silentValidation Then
                MsgBox(LicErrors.sDescription, vbCritical)
                Return Nothing
            End If
        End If

        If lic IsNot Nothing Then
            lic.bRead(LicErrors)
        End If

        ConvertLicError2ApplicationStateInfo(LicErrors, errors)

        Return lic

    End Function

    Public Function goGetLicense(ByRef man As Mandant, ByRef lSecurityApp As abaEnum.SECURITY_APPS, ByRef addIn As Object) As abaLicense
        ' Silent variant with no error collection, so init failures never show a message box.
        Return goGetLicense(man, lSecurityApp, addIn, True, Nothing)
    End Function

    Public Sub LicenseEdit(ByRef man As Mandant, ByRef lSecurityApp As abaEnum.SECURITY_APPS, ByRef errors As ApplicationStateInfo)

        Dim oLic As abaLicense
        Dim addIn As Object = Nothing

        ' Non-silent and without a cached add-in, so init errors are shown to the user in a
        ' message box.
        oLic = goGetLicense(man, lSecurityApp, addIn, False, errors)
        oLic.Edit()

    End Sub

    Public Sub ResetSecurity(ByRef man As Mandant, ByRef lSecurityApp As abaEnum.SECURITY_APPS)

        If man.ParameterBag Is Nothing Then
            Return
        End If

        ' Only Dispose is called; the bag entry stays, so a later bLicValid finds the key present
        ' and does not replace a non-Nothing entry.
        If man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & lSecurityApp) Then
            Dim obj As IDisposable
            obj = man.ParameterBag.ObjectValues(_sec_semaphore_Prefix & lSecurityApp)
            obj.Dispose()
        End If

    End Sub

    Private Sub ConvertLicError2ApplicationStateInfo(ByRef licerrors As LicErrorCollection, ByVal errors As ApplicationStateInfo)
        Dim err As LicErrorItem
        Dim i As Integer

        If (errors Is Nothing) Then
            errors = New ApplicationStateInfo
        End If

        If licerrors Is Nothing Then
            Return
        End If

        ' Every license error is copied with its number, description and source and marked with
        ' Error severity.
        For i = 0 To licerrors.nCount - 1

            err = licerrors.oItem(i)

            errors.Add(New ApplicationStateInfoItem(err.lNumber, _
                                                  err.sDescription, _
                                                  err.sSource, _
                                                  ApplicationStateSeverity.[Error]))

        Next i
    End Sub

End Module
