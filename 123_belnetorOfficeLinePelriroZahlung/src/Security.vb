' Checks and manages the license of the add-in for one client (Mandant). bLicValid stores the
' client, builds the license through goGetLicense, validates it and copies license errors into an
' ApplicationStateInfo. The add-in object is cached in the client's ParameterBag under a key made
' from the prefix and the numeric app id, so a later call without an add-in object reuses it.
' ResetSecurity disposes that cached object. _FirmaName holds "DEMO" or the licensed company name
' after a check.
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports belnetor.OfficeLine.Wawi.abaTools
Module Security
    Public Mandant As Mandant

    Public _FirmaName As String = String.Empty

#Region "Konstanten"
    Private Const _sec_semaphore_Prefix As String = "oAddIn"
    Private Const _sec_DEMO_DAYS As Short = 10
    Private Const _sec_VERSION_REVISION As Short = 2
    Private Const _sec_CLIENT As Boolean = False
    Private Const _sec_SUPPORTS_LIGHT As Boolean = True
    Private Const _sec_MAJOR As Short = 9 ' addIn Version from Siginio
    Private Const _sec_MINOR As Short = 0
    Private Const SECURITY_APP_NAME_Zahlungsavis As String = "Buchungsassistent für Zahlungsavise"
#End Region

    ''' <summary>
    ''' Gives the display name passed to bInit; any other app id yields an empty string.
    ''' </summary>
    Private Function SecurityAppName(ByRef lSecurityApp As abaEnum.SECURITY_APPS) As String
        Select Case lSecurityApp
            Case abaEnum.SECURITY_APPS.SECURITY_APP_Zahlungsavis
                SecurityAppName = SECURITY_APP_NAME_Zahlungsavis
                Exit Function
        End Select
        Return ""
    End Function
    Public Function bLicValid(ByRef man As Mandant,
                              ByVal lSecurityApp As abaEnum.SECURITY_APPS,
                              ByRef addIn As Object,
                              ByVal silentValidation As Boolean,
                              ByRef errors As ApplicationStateInfo) As Boolean
        Dim oLicense As abaLicense
        Dim licErrors As New LicErrorCollection

        Mandant = man
        If man.ParameterBag Is Nothing Then man.ParameterBag = New ParameterBag()

        ' The cache is read only when the caller passes no add-in object. For Zahlungsavis, CStr
        ' on the enum gives the key "oAddIn91".
        If addIn Is Nothing Then
            'sign of FirstChance
            If man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(lSecurityApp)) Then
                addIn = (man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)))
            End If
        End If

        oLicense = goGetLicense(man, lSecurityApp, addIn, silentValidation, licErrors)

        ' errors is ByRef, so a caller that passed Nothing gets this new instance back.
        If errors Is Nothing Then errors = New ApplicationStateInfo()

        ' goGetLicense returns Nothing only when bInit fails and validation is not silent. A
        ' message box has already been shown in that case.
        If oLicense Is Nothing Then
            Call ConvertLicError2ApplicationStateInfo(licErrors, errors)
            Return False
        End If

        bLicValid = oLicense.bValidate(addIn, silentValidation, licErrors)

        'Put back values to protect Semaphore Object from CleanUp
        If Not man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(lSecurityApp)) Then
            man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)) = (addIn)
        End If

        If man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)) Is Nothing Then
            man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)) = (addIn)
        End If

        ' Init and validation errors, both gathered in licErrors, are appended together here.
        Call ConvertLicError2ApplicationStateInfo(licErrors, errors)

        ' A demo license sets "DEMO" whether or not validation passed. Otherwise the name changes
        ' only on success, so a failed check keeps the earlier value.
        If oLicense.bDemo Then
            _FirmaName = "DEMO"
        Else
            If bLicValid Then _FirmaName = oLicense.oAdresse.sFirmaName
        End If

    End Function


    ''' <summary>
    ''' Initialises a new license with the module's version, demo-day, client and light settings. On
    ''' a non-silent init failure it shows the error description and returns Nothing. Otherwise it
    ''' returns the license object.
    ''' </summary>
    Public Function goGetLicense(ByRef man As Mandant,
                                 ByRef lSecurityApp As abaEnum.SECURITY_APPS,
                                 ByRef addIn As Object,
                                 ByRef silentValidation As Boolean,
                                 ByRef errors As LicErrorCollection) As abaLicense
        Dim oLic As New abaLicense
        Dim licErrors As New LicErrorCollection

        If errors Is Nothing Then errors = New LicErrorCollection

        Try
            If Not oLic.bInit(man,
                             CInt(lSecurityApp),
                             SecurityAppName(lSecurityApp),
                             _sec_MAJOR,
                             _sec_MINOR,
                             _sec_VERSION_REVISION,
                             _sec_DEMO_DAYS,
                             _sec_CLIENT,
                             _sec_SUPPORTS_LIGHT,
                             String.Empty, licErrors) Then

                If Not silentValidation Then
                    MsgBox(licErrors.sDescription, MsgBoxStyle.Critical)
                    Return Nothing
                End If
            End If

        Catch ex As Exception

        End Try

        Return oLic

    End Function

    ''' <summary>
    ''' The lookup is non-silent, so an init failure shows a message box before the license's edit
    ''' dialog is opened.
    ''' </summary>
    Public Sub LicenseEdit(ByRef man As Mandant,
                           ByRef lSecurityApp As abaEnum.SECURITY_APPS,
                           ByRef errors As ApplicationStateInfo)
        Dim licErrors As New LicErrorCollection
        Dim oLic As abaLicense
        oLic = goGetLicense(man, lSecurityApp, Nothing, False, licErrors)
        oLic.Edit()
    End Sub
    ''' <summary>
    ''' Uses the same key as bLicValid. It does nothing when there is no ParameterBag or no entry,
    ''' and the disposed object stays in the bag.
    ''' </summary>
    Public Sub ResetSecurity(ByRef man As Mandant,
                             ByRef lSecurityApp As abaEnum.SECURITY_APPS)
        If man.ParameterBag Is Nothing Then Return
        If man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(lSecurityApp)) Then
            Dim obj As IDisposable
            obj = CType(man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(lSecurityApp)), IDisposable)
            obj.Dispose()
        End If
    End Sub

#Region "ParameterBag"


    ''' <summary>
    ''' Each license error becomes an item with its number, description, source and a fixed 1. The
    ''' items are added to the passed instance.
    ''' </summary>
    Private Sub ConvertLicError2ApplicationStateInfo(ByRef licerrors As LicErrorCollection, ByVal errors As ApplicationStateInfo)

        If errors Is Nothing Then errors = New ApplicationStateInfo()
        If licerrors Is Nothing Then Return

        For i As Integer = 0 To licerrors.nCount - 1
            Dim oLicError As LicErrorItem = licerrors.oItem(i)
            errors.Add(New ApplicationStateInfoItem(oLicError.lNumber, oLicError.sDescription, oLicError.sSource, 1))
        Next

    End Sub

#End Region


End Module
