' Licence check of the EDIFACT tools per message type (as the Security modules of 123 and 131), over the licence
' library belnetor.OfficeLine.Wawi.abaTools; the object of a checked app is kept in Mandant.ParameterBag("oAddIn<id>").
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.abaTools

''' <summary>
''' The ParameterBag key is "oAddIn" plus the enum's number, for example "oAddIn5" for app value 5,
''' so each app keeps its own add-in object.
''' </summary>
Module Security
    Private Const _sec_semaphore_Prefix As String = "oAddIn"
    ''' <summary>
    ''' These constants are passed unchanged to abaLicense.bInit as demo days, version 9.0 revision
    ''' 2, the client flag and light support.
    ''' </summary>
    Private Const _sec_DEMO_DAYS As Short = 10
    Private Const _sec_VERSION_REVISION As Short = 2
    Private Const _sec_CLIENT As Boolean = False
    Private Const _sec_SUPPORTS_LIGHT As Boolean = True
    Private Const _sec_MAJOR As Short = 9
    Private Const _sec_MINOR As Short = 0

    Public Function bLicValid(ByRef man As Mandant, ByVal lSecurityApp As abaEnum.SECURITY_APPS, ByRef addIn As Object,
                              ByVal silentValidation As Boolean, ByRef errors As ApplicationStateInfo) As Boolean
        Dim licErrors As New LicErrorCollection
        ' The company is set first, so ManID and the other Engine users see this company even if
        ' the check fails.
        Engine.Mandant = man
        ' A cached object is reused only when the caller passes Nothing.
        If addIn Is Nothing AndAlso man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(lSecurityApp)) Then
            addIn = man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp))
        End If
        If errors Is Nothing Then errors = New ApplicationStateInfo()

        Dim oLicense As New abaLicense
        ' With silentValidation, a failed bInit shows no box and does not return, and bValidate
        ' still runs.
        If Not oLicense.bInit(man, CShort(lSecurityApp), lSecurityApp.ToString(), _sec_MAJOR, _sec_MINOR, _sec_VERSION_REVISION,
                              _sec_DEMO_DAYS, _sec_CLIENT, _sec_SUPPORTS_LIGHT, String.Empty, licErrors) AndAlso Not silentValidation Then
            MsgBox(licErrors.sDescription, MsgBoxStyle.Critical)
            ConvertLicError2ApplicationStateInfo(licErrors, errors)
            Return False
        End If
        bLicValid = oLicense.bValidate(addIn, silentValidation, licErrors)
        ' The object is stored only when no entry exists or the entry holds Nothing, so the first
        ' stored object stays for later calls.
        If Not man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(lSecurityApp)) OrElse man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)) Is Nothing Then
            man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)) = addIn
        End If
        ConvertLicError2ApplicationStateInfo(licErrors, errors)
        ' Demo takes precedence over validity. When the check is neither demo nor valid, the
        ' earlier FirmaName is kept.
        If oLicense.bDemo Then
            Engine._FirmaName = "DEMO"
        ElseIf bLicValid Then
            Engine._FirmaName = oLicense.oAdresse.sFirmaName
        End If
    End Function

    Public Sub ResetSecurity(ByRef man As Mandant, ByRef lSecurityApp As abaEnum.SECURITY_APPS)
        ' Only the object is disposed, and only if it is IDisposable; its entry stays in the
        ' ParameterBag.
        If man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(lSecurityApp)) Then
            Dim obj As IDisposable = TryCast(man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)), IDisposable)
            If obj IsNot Nothing Then obj.Dispose()
        End If
    End Sub

    Private Sub ConvertLicError2ApplicationStateInfo(ByVal licerrors As LicErrorCollection, ByVal errors As ApplicationStateInfo)
        ' All licence errors are merged into one item with the collection's combined description,
        ' and only when there is at least one error.
        If licerrors.nCount > 0 Then errors.Add(New ApplicationStateInfoItem(abaLicense.ErrLizenzpruefung, licerrors.sDescription(), "EDIFACT", 1))
    End Sub
End Module
