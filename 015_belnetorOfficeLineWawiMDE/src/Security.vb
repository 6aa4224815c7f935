' Looks up and checks licenses for the mobile data capture add-in and its related pallet, batch
' and label modules, for each client (Mandant) and each device. GetLicense turns a security-app
' enum value into its display name and sets up and reads an abaLicense, or gets one by reflection
' from the RVB provider for pallet and batch apps. Lizenzpruefung builds on GetLicense: it
' validates the license with a semaphore object kept in the client's ParameterBag under one key
' per app, then runs a replication check for light-version licenses. ValidateMdeDevice keeps
' encrypted device IDs in numbered registry values under a version-dependent key and fills a free
' slot for a new device, up to the license limit.
Option Strict On
Option Explicit On
Option Infer Off
Imports belnetor.OfficeLine.Wawi.abaTools
Imports belnetor.OfficeLine.Integration
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared
Imports Renlarex.Settings.OfficeLine.ConfigurationService
Imports Renlarex.Core.Tools
Imports System.Reflection

Friend Class Security

    Private Const MODULNAME As String = "basSecurity"

    ''' <summary>
    ''' Key prefix for the cached semaphore in the client's ParameterBag; the app's integer value is
    ''' appended, so an app with value 5 uses the key "oAddIn5".
    ''' </summary>
    Private Const _sec_semaphore_Prefix As String = "oAddIn"
    ''' <summary>
    ''' Passed to bInit as the demo period, and also used in ValidateMdeDevice as the multiplier in
    ''' the version term of the registry path, e.g. 10 * Major 2 + Minor 1 = 21.
    ''' </summary>
    Private Const SEC_DEMO_DAYS As Integer = 10             'Anz. Tage DemoModus
    ''' <summary>
    ''' Major and Minor come from the running assembly, but this fixed revision is what bInit
    ''' receives.
    ''' </summary>
    Private Const SEC_VERSION_REVISION As Integer = 3       'AddInVersionRevision
    Private Const SEC_CLIENT As Boolean = True              'Umbruch bei bClient beachten!!!
    Private Const SEC_VERSION_ART As Boolean = True         'VollVersion oder LightVersion
    ''' <summary>
    ''' Limit text given to bInit for device-counted apps; GetLicense clears it for
    ''' Autoverarbeitung.
    ''' </summary>
    Private Const SEC_LIMIT_TEXT As String = "Anzahl der mobilen Geräte"

#Region " WAWI MDE SecurityApps "
#End Region
    'Funktionen, die sämtliche Device-Typen einschließen - sonst SecurityAppName in einzelne Device-Funktionen auslagern
    Public Const SECURITY_APP_NAME_MDE_AUTOVERARBEITUNG As String = "mobile Datenerfassung Autoverarbeitung"
    ''' <summary>
    ''' These names are passed to bInit as the application name and put into error messages;
    ''' GetSecurityAppName maps the enum values onto them.
    ''' </summary>
    Public Const SECURITY_APP_NAME_MDE_VK As String = "mobile Datenerfassung VK"
    Public Const SECURITY_APP_NAME_MDE_EK As String = "mobile Datenerfassung EK"
    Public Const SECURITY_APP_NAME_MDE_LAGER As String = "mobile Datenerfassung Lager"
    Public Const SECURITY_APP_NAME_MDE_INVENTUR As String = "mobile Datenerfassung Inventur"
    Public Const SECURITY_APP_NAME_MDE_KOMMISSIONIERUNG As String = "mobile Datenerfassung Kommissionierung"
    Public Const SECURITY_APP_NAME_MDE_PPS As String = "mobile Datenerfassung Produktion"
    Public Const SECURITY_APP_NAME_MDE_PPS_ZEITERFASSUNG As String = "mobile Datenerfassung PPS-Zeiterfassung"
    Public Const SECURITY_APP_NAME_PALETTEN As String = "Palettenverwaltung"
    Public Const SECURITY_APP_NAME_CHARGEN As String = "Chargenverwaltung"
    Public Const SECURITY_APP_NAME_PALETTEN_ETIKETTIERUNG As String = "Palettenetikettierung"
    Public Const SECURITY_APP_NAME_VERLEIHUNG As String = "Verleihung"
    Public Const SECURITY_APP_NAME_LADUNGSTRAEGER As String = "Ladungsträgerkonten"
    Public Const SECURITY_APP_NAME_SERIENNUMMER As String = "Seriennummernverwaltung"

    '---------------------------------------------------------------------------
    ' Fügt prüfabhängige Fehlermeldungen hinzu
    '---------------------------------------------------------------------------
    Private Shared Sub AddLicError2ApplicationStateInfo(ByVal licErrors As LicErrorCollection, ByVal errors As ApplicationStateInfo)
        'Fehlerübergabe
        If errors Is Nothing Then Return
        ' A missing source or target makes this a no-op, so callers can pass a collection that was
        ' never filled.
        If licErrors Is Nothing Then Return

        Dim oAEntry As LicErrorItem
        ' Runs from 0 to nCount - 1, so an empty collection adds nothing; every entry is added
        ' with Error severity, whatever it meant in the license collection.
        For i As Integer = 0 To licErrors.nCount - 1
            oAEntry = licErrors.oItem(i)
            'Fehlernummer ist zugleich Resource ID
            errors.Add(oAEntry.lNumber, oAEntry.sDescription, oAEntry.sSource, ApplicationStateSeverity.Error)
        Next

    End Sub

    ''' <summary>
    ''' These two codes bound the 26-letter alphabet that msMakePath uses as its digits.
    ''' </summary>
    Const BEGIN_CHAR_CODE As Integer = 65  'A     '66 -> B
    Const END_CHAR_CODE As Integer = 90    'Z

    ''' <summary>
    ''' Prefix placed before the letter code built by msMakePath.
    ''' </summary>
    Private Const BELNETOR_SECTION As String = "Info_"

    Private Const REG_SUB As String = "MDEDevices"

    ''' <summary>
    ''' Builds the registry subkey name for a product and version by writing nAddInNumber * 100 +
    ''' nAddInVersionNumber in letters A-Z after the prefix; values 0 to 25 give one letter.
    ''' </summary>
    Private Shared Function msMakePath(ByVal nAddInNumber As Integer, ByVal nAddInVersionNumber As Integer) As String
        Dim lAddInPara, lPart, lRest As Integer
        Dim sTemp As String = String.Empty
        lRest = END_CHAR_CODE - BEGIN_CHAR_CODE + 1  '(90-64)
        lAddInPara = nAddInNumber * 100 + nAddInVersionNumber
        'bis zum Wert 25 besteht der Schlüssel aus einem Buchstaben
        Do
            ' Example: app 5 and version term 21 give 521; 521 Mod 26 = 1 gives "B", the quotient
            ' 20 is below 26, so Chr(19 + 65) = "T" goes in front, and the loop ends with
            ' "Info_TB".
            lPart = lAddInPara Mod lRest
            lAddInPara = lAddInPara \ lRest
            sTemp = CStr(Chr(lPart + BEGIN_CHAR_CODE)) & sTemp
            If lAddInPara < lRest And lAddInPara > 0 Then
                sTemp = CStr(Chr((lAddInPara - 1) + BEGIN_CHAR_CODE)) & sTemp
            End If
        Loop While lAddInPara > lRest
        sTemp = BELNETOR_SECTION & sTemp
        msMakePath = sTemp
    End Function

    ''' <summary>
    ''' Enum values not listed here, such as SECURITY_APP_MDE_MDE, return String.Empty, and callers
    ''' pass that on as the app name.
    ''' </summary>
    Public Shared Function GetSecurityAppName(lSecurityApp As MdeEnum.SECURITY_APPS) As String

        Select Case lSecurityApp
            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_AUTOVERARBEITUNG
                Return SECURITY_APP_NAME_MDE_AUTOVERARBEITUNG

            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK


                Return SECURITY_APP_NAME_MDE_VK

            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_EK


                Return SECURITY_APP_NAME_MDE_EK

            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_INV


                Return SECURITY_APP_NAME_MDE_INVENTUR

            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_LAGER

                Return SECURITY_APP_NAME_MDE_LAGER


            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_KOMMISSIONIERUNG
                Return SECURITY_APP_NAME_MDE_KOMMISSIONIERUNG

            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS

                Return SECURITY_APP_NAME_MDE_PPS

            Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS_ZEITERFASSUNG

                Return SECURITY_APP_NAME_MDE_PPS_ZEITERFASSUNG

            Case MdeEnum.SECURITY_APPS.SECURITY_APP_CHARGEN
                Return SECURITY_APP_NAME_CHARGEN
            Case MdeEnum.SECURITY_APPS.SECURITY_APP_PALETTEN
                Return SECURITY_APP_NAME_PALETTEN
            Case MdeEnum.SECURITY_APPS.SECURITY_APP_PALETTEN_ETIKETTIERUNG
                Return SECURITY_APP_NAME_PALETTEN_ETIKETTIERUNG
            Case MdeEnum.SECURITY_APPS.SECURITY_APP_LADUNGSTRAEGER
                Return SECURITY_APP_NAME_LADUNGSTRAEGER
            Case MdeEnum.SECURITY_APPS.SECURITY_APP_SERIENNUMMERN
                Return SECURITY_APP_NAME_SERIENNUMMER

            Case Else
                Return String.Empty
        End Select


    End Function

    ''' <summary>
    ''' Returns Nothing when bInit fails, when the app value is not handled, when a pallet or batch
    ''' app is asked for without RVB, or when an exception comes before ret is set. License errors
    ''' are copied into errors.
    ''' </summary>
    Public Shared Function GetLicense(ByVal man As Mandant, lSecurityApp As MdeEnum.SECURITY_APPS, ByVal errors As ApplicationStateInfo) As abaLicense

        Dim ret As abaLicense = Nothing
        Dim licErrors As New LicErrorCollection
        Try

            ' The new instance exists only inside this method, so a caller that passed Nothing
            ' never sees the errors collected here.
            If errors Is Nothing Then errors = New ApplicationStateInfo

            Dim sAppName As String
            Dim vAddInVersionNumber As Version
            vAddInVersionNumber = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version

            Select Case lSecurityApp
                Case MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_AUTOVERARBEITUNG, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_EK, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_LAGER, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_VK, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_INV, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_MDE, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_KOMMISSIONIERUNG, MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_PPS_ZEITERFASSUNG

                    ret = New abaLicense
                    'bDemo - nur bei mobilen Datenerfassungsgeräten
                    Dim bDemo As Boolean = True
                    Dim sLimitText As String = SEC_LIMIT_TEXT
                    If lSecurityApp = MdeEnum.SECURITY_APPS.SECURITY_APP_MDE_AUTOVERARBEITUNG Then
                        bDemo = False
                        sLimitText = ""
                    End If
                    sAppName = GetSecurityAppName(lSecurityApp)
                    'Lizenzprüfung (für die Mobilen Datenerfassungs-Geräte)
                    If Not ret.bInit(man, CInt(lSecurityApp), sAppName, vAddInVersionNumber.Major, vAddInVersionNumber.Minor, SEC_VERSION_REVISION, SEC_DEMO_DAYS, bDemo, SEC_CLIENT, sLimitText, licErrors) Then
                        ret = Nothing
                    End If
                Case MdeEnum.SECURITY_APPS.SECURITY_APP_PALETTEN, MdeEnum.SECURITY_APPS.SECURITY_APP_CHARGEN, MdeEnum.SECURITY_APPS.SECURITY_APP_PALETTEN_ETIKETTIERUNG
                    ' These licenses come from the RVB LicenseProvider, reached by type name
                    ' through ObjectFactory; that call gets errors directly, not licErrors.
                    ' Without RVB, ret stays Nothing.
                    If MdeBasicFunctions.HatRVB Then
                        Dim bDemo As Boolean = False
                        '*** Lizenzprüfung für PALETTEN (das Portal zu RVB) ***
                        ret = DirectCast(ObjectFactory.ExecuteStaticMethod("belnetor.OfficeLine.Wawi.RVB.Basic, belnetor.OfficeLine.Wawi.RVB.Basic.LicenseProvider", "GetLicense", New Object() {man, lSecurityApp, Nothing, True, errors}), abaLicense)
                    End If
                Case Else
                    ret = Nothing
            End Select

            ' bRead runs on the license from either branch; its errors go into licErrors along
            ' with those from bInit.
            If Not (ret Is Nothing) Then
                ret.bRead(licErrors)
            End If

            AddLicError2ApplicationStateInfo(licErrors, errors)

        Catch ex As Exception

            ' The exception is logged into errors and not rethrown; whatever ret held at that
            ' moment is returned, so a license that passed bInit but failed in bRead comes back
            ' non-Nothing.
            Tools.LogError(ex, errors)

        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Lizenzprüfung
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="securityAppID">SecurityApp</param>
    ''' <param name="addInSemaphore">AddInSemaphore</param>
    ''' <param name="silentValidation">leise</param>
    ''' <param name="errors">Errors</param>
    ''' <returns>True: OK, sonst nicht OK</returns>
    Public Shared Function Lizenzpruefung(ByVal man As Mandant, securityAppID As MdeEnum.SECURITY_APPS, ByRef addInSemaphore As Object, silentValidation As Boolean, ByVal errors As ApplicationStateInfo) As Boolean

        ' bError gates each later stage, so the first failure skips the remaining checks while the
        ' collected license errors are still copied out.
        Dim ret As abaLicense, lic As LicErrorCollection = New LicErrorCollection, sProduct As String = String.Empty, bError As Boolean = False
        Dim errorsBasic As ApplicationStateInfo = Nothing

        Try

            If errors Is Nothing Then errors = New ApplicationStateInfo

            sProduct = GetSecurityAppName(securityAppID)

            ' Creating the bag on demand gives the semaphore cache below somewhere to live for
            ' this client.
            If man.ParameterBag Is Nothing Then man.ParameterBag = New ParameterBag
            ' A semaphore passed in by the caller takes precedence; only a Nothing argument is
            ' replaced by the cached one. Because the parameter is ByRef, the caller gets the
            ' cached object back.
            If addInSemaphore Is Nothing AndAlso man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CInt(securityAppID)) Then
                addInSemaphore = DirectCast(man.ParameterBag.ObjectValues(_sec_semaphore_Prefix & CInt(securityAppID)), Object)
            End If

            ret = GetLicense(man, securityAppID, errors)

            ' A missing license becomes error 5201 with the product name, and every further check
            ' is skipped.
            If ret Is Nothing Then
                bError = True
                errors.AppendError(5201, String.Format(My.Resources.errCheckLicenseFailed, sProduct))
            End If

            If Not bError Then
                ' lic is filled by bValidate, and its description becomes the detail text of the
                ' 5201 message.
                If Not (ret.bValidate(addInSemaphore, silentValidation, lic)) Then
                    bError = True
                    Dim sError As String = String.Empty
                    If Not (lic Is Nothing) Then sError = lic.sDescription
                    errors.AppendError(5201, String.Format(My.Resources.errCheckLicenseFailedX1, sProduct, sError))
                End If
                ' The semaphore is stored back even after a failed validation, so later calls for
                ' this client and app get the same object.
                If Not (addInSemaphore Is Nothing) Then
                    man.ParameterBag.ObjectValues(_sec_semaphore_Prefix & CInt(securityAppID)) = addInSemaphore
                End If
            End If

            'Nur bei Vollversion ist Replikation erlaubt
            If Not bError Then
                ' The replication check writes into its own collection, and only a summary of it
                ' enters errors as one 5201 message. It calls GetLicense again, which sets up and
                ' reads the license a second time.
                errorsBasic = New ApplicationStateInfo
                If Not ValidateMdeReplicationInLightversion(man, securityAppID, silentValidation, errorsBasic) Then
                    bError = True
                    errors.AppendError(5201, String.Format(My.Resources.errCheckLicenseFailedX1, sProduct, errorsBasic.GetDescriptionSummary))
                End If
                errorsBasic = Nothing
            End If
            ' Errors from bValidate are copied only after all stages, so they come after the 5201
            ' messages above.
            AddLicError2ApplicationStateInfo(lic, errors)

            Return Not bError

        Catch ex As Exception
            ' Unlike GetLicense, exceptions here reach the caller unchanged.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Validiert die Merge Replication in der Lightversion eines Mandanten.
    ''' </summary>
    ''' <param name="man">Der Mandant.</param>
    ''' <param name="securityApp">Die Security-App.</param>
    ''' <param name="silentValidation">Auswahl, ob nur lesend zugegriffen werden soll.</param>
    Private Shared Function ValidateMdeReplicationInLightversion(man As Mandant, securityApp As MdeEnum.SECURITY_APPS, silentValidation As Boolean, errors As ApplicationStateInfo) As Boolean
        Dim result As Boolean = False
        Try
            If errors Is Nothing Then errors = New ApplicationStateInfo
            Dim appName As String = GetSecurityAppName(securityApp)
            'Lizenzen abrufen
            Dim l As abaLicense = GetLicense(man, securityApp, errors)
            'Wenn die Lizenz Demo ist, keine Validierung machen.
            If l.bDemo Then
                l = Nothing
                Return True
            End If
            'Wenn die Lizenz Vollversion ist ,keine Validierung machen.
            If l.bIstVollversion Then Return True

            ' Runs SQL Server's sp_helpmergepublication for the main device's database; its found
            ' output tells whether that database has a merge publication.
            Dim cmd As Renlarex.OfficeLine.Data.IGenericCommand = DirectCast(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).GenericConnection.CreateStoredProcCommand("helpmergepublication")
            With cmd
                .CommandText = "dbo.sp_helpmergepublication"
                .AppendInParameter("publisher_db", GetType(String), 128, DirectCast(man.MainDevice, Renlarex.OfficeLine.Data.GenericDevice).SourceConfiguration.DatabaseName)
                .AppendOutParameter("found", GetType(Integer))
                .ExecuteNonQuery()
            End With
            'Aus irgendeinem Grund kommt der Wert DbNull zurück
            If Equals(cmd.GetParameterValue("found"), DBNull.Value) Then Return True
            'Prüfen, ob der Rückgabewert eine Exception auslöst. Ist zwar nicht zu erwarten, aber dazu da, falls die Prozedur einmal geändert wird.
            Dim result2 As Integer = ConversionHelper.ToInt32(cmd.GetParameterValue("found"))
            'Dersfall tritt ein, wenn der Mandant nicht repliziert wird bzw. dessen Replikation nicht repliziert wird.
            If result2 = 0 Then Return True
            'Wir legen fest, dass die Mandanten, die repliziert werden nicht mehr laufen.
            result = True
            'Es wurde erkannt, dass der Mandant in der Publisher-Datenbank mergerepliziert wird.Dementsprechend wird die Lizenzprüfung nicht bestanden.
            If result Then
                ' Any nonzero found, e.g. 1, fails the check with the light-version merge
                ' replication error.
                errors.AppendError(5201, My.Resources.errLightversionDontSupportsMergeReplication)
                Return False
            Else
                Return True
            End If
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True at once for the local computer or the multi-user server. Otherwise a demo
    ''' license passes, and a non-demo one passes only if the device is already registered in a
    ''' registry slot or a free slot within the license limit can be given to it.
    ''' </summary>
    Public Shared Function ValidateMdeDevice(ByVal man As Mandant, securityApp As MdeEnum.SECURITY_APPS,
                                             machineID As String, ByVal silentValidation As Boolean,
                                             ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo) _
                                              As Boolean

        ' Supplies the password part of the encryption key and the registry path and folder that
        ' are read and written below.
        Dim MDEdata As New abaData32.data
        Try
            'Eigene Machine in der WAWIEntwicklung? 
            Dim machine As String = man.MultiUserServiceMain.Parameters.ServerName
            ' Removes a leading UNC "\\" so that "\\server" compares as "server" with the bare
            ' machine ID.
            If Left(machine, 2) = "\\" Then
                machine = Mid(machine, 3)
            End If
            ' String.Equals compares ordinally and case-sensitively. Or evaluates both sides; a
            ' match on either name skips all license and registry work.
            If String.Equals(machineID, SystemInfoApi.ComputerName) _
                Or String.Equals(machineID, machine) Then
                'Eigener Rechner- Lizenz ok
                Return True
            End If

            'Lizenzprüfung

            Dim vVersion As Version = System.Reflection.Assembly.GetExecutingAssembly.GetName.Version

            If errors Is Nothing Then errors = New ApplicationStateInfo

            'Lizenzen abrufen
            Dim vLprod As Short = CShort(securityApp)
            Dim sAppName As String = GetSecurityAppName(securityApp)
            Dim l As abaLicense = GetLicense(man, securityApp, errors)
            'Wenn die Lizenz Demo ist, keine Validierung machen.
            If l.bDemo = True Then
                l = Nothing
                Return True
            End If
            'LizenzLimit ermitteln
            Dim vLimit As Integer = l.nLimit

            'Allgemeine Regstry-Dateien

            Dim vPk As String = String.Format("{0}{1}{2}{3}", MDEdata.gsPassword, vLprod, vVersion.Major, vVersion.Minor)
            Dim vTemp As Integer = SEC_DEMO_DAYS * vVersion.Major + vVersion.Minor
            Dim strReg As String = (MDEdata.gsRegistryPath & "\" & MDEdata.gsRegistryOrdner)
            Dim vAdresse As String = msMakePath(CInt(vLprod), CInt(vTemp))

            ' -------------- Suchen nach allen Einträgen -----------------
            ' FindKey wird nicht unterstützt
            Dim sSubK() As String = ConfigurationAccess.RemoteRegistry.EnumValue(vAdresse, strReg)
            Dim vSubKCount As Integer
            If Not (sSubK Is Nothing) Then
                vSubKCount = sSubK.Length
            End If

            'vorhandene Lizenzen durchsuchen
            'ob Eintrag existiert
            'keine Registierung in Wawi Light - Umgebung


            Dim vSuccess As Boolean = False
            Dim bEintragVorhanden As Boolean = False

            Dim sValue As String = String.Empty

            'liesst alle Maschinen aus und vergleicht sie
            Dim nCount As Integer = 0
            Dim bLimitExceeded As Boolean = False
            ' Scans the value names "1" through the limit, counts the filled ones and stops at the
            ' first slot whose decrypted value equals machineID; empty slots are skipped, so gaps
            ' are allowed.
            For i As Integer = 1 To vLimit
                sValue = String.Empty
                sValue = ConfigurationAccess.RemoteRegistry.QueryValueString(vAdresse, CStr(i), String.Empty, strReg)

                If String.IsNullOrEmpty(sValue) Then Continue For

                nCount += 1
                If nCount > vLimit Then
                    bLimitExceeded = True
                    Exit For
                End If

                If String.Equals(machineID, Crypto.Decrypt(sValue, vPk)) Then
                    bEintragVorhanden = True
                    vSuccess = True
                    Exit For
                End If
            Next

            'Android-Device anmelden wenn Anmeldung noch nicht erfolgt war

            If Not bEintragVorhanden And Not bLimitExceeded _
                And nCount < vLimit Then
                Dim nIndex As Integer = 0

                ' Takes the lowest-numbered empty slot; with a limit of 3 and slots "1" and "3"
                ' filled, the device is written to "2".
                While nIndex < vLimit
                    nIndex += 1
                    Dim sect As String = nIndex.ToString

                    'Find next slot
                    sValue = String.Empty
                    sValue = ConfigurationAccess.RemoteRegistry.QueryValueString(vAdresse, sect, String.Empty, strReg)
                    If Not String.IsNullOrEmpty(sValue) Then
                        Continue While
                    End If
                    ' The machine ID is stored encrypted under the version-specific key, so the
                    ' scan above can only match it for this app and version.
                    ConfigurationAccess.RemoteRegistry.SetValue(vAdresse, sect, _
                                        Crypto.Encrypt(machineID, vPk), strReg)
                    vSuccess = True
                    Exit While
                End While
            End If

            If Not vSuccess And Not silentValidation Then
            End If

            ' A refused device adds 5201 with the app name; the local machine, the server and demo
            ' licenses never reach this line.
            If Not vSuccess Then errors.AppendError(5201, String.Format(My.Resources.errCheckDeviceLicenseFailed, sAppName))

            'Lizenzobjekt freigeben
            l = Nothing

            Return vSuccess

        Catch ex As Exception

            Throw
        End Try
    End Function
End Class
