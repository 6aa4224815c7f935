Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Klasse für die Lizenzprüfung
''' </summary>
''' <remarks></remarks>
Public Class Security

#Region "Vorlegen von globalen Konstanten"
    ''' <summary>
    ''' Präfix des Schlüssels im ParameterBag
    ''' </summary>
    ''' <remarks></remarks>
    Private Const _sec_semaphore_Prefix As String = "oAddIn"
    ''' <summary>
    ''' Tage bis zum Ablauf des Lizenz
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEC_DEMO_DAYS As Integer = 10
    ''' <summary>
    ''' Version-Revision der Applikation
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEC_VERSION_REVISION As Integer = 8
    ''' <summary>
    ''' Ob der Client installiert ist
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEC_CLIENT As Boolean = False
    ''' <summary>
    ''' Die Versionart - Test oder Release
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEC_VERSION_ART As Boolean = False
    ''' <summary>
    ''' Version-Major der Applikation
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEC_VERSION_MAJOR As Short = 9
    ''' <summary>
    ''' Version-Minor der Applikation
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEC_VERSION_MINOR As Short = 0
    ''' <summary>
    ''' Text aus den Einschränkungen in den <see cref="GetLicense"></see>-Methode
    ''' </summary>
    ''' <remarks></remarks>
    Private Const SEC_LIMIT_TEXT As String = ""
    ''' <summary>
    ''' Die eindeutige Security-Id in der Software-Schlüsseldatei, Kunde bezogen
    ''' </summary>
    ''' <remarks></remarks>   
    Public Const SECURITY_APP_NAME_UI_ARTIKEL As String = "Universal-Artikelimport"
    ''' <summary>
    ''' Die eindeutige Security-Id in der Software-Schlüsseldatei, Kunde bezogen
    ''' </summary>
    ''' <remarks></remarks>   
    Public Const SECURITY_APP_NAME_UI_BELEGE As String = "Universal-Belegimport"
    ''' <summary>
    ''' Die eindeutige Security-Id in der Software-Schlüsseldatei, Kunde bezogen
    ''' </summary>
    ''' <remarks></remarks>   
    Public Const SECURITY_APP_NAME_UI_PALETTEN As String = "Universal-Palettenimport"
    ''' <summary>
    ''' Die eindeutige Security-Id in der Software-Schlüsseldatei, Kunde bezogen
    ''' </summary>
    ''' <remarks></remarks>   
    Public Const SECURITY_APP_NAME_UI_ADRESSEN As String = "Universalimport-Adressen"
    ''' <summary>
    ''' Die eindeutige Security-Id in der Software-Schlüsseldatei, Kunde bezogen
    ''' </summary>
    ''' <remarks></remarks>   
    Public Const SECURITY_APP_NAME_UI_PELRIRO As String = "Universalimport-Pelriro"
    ''' <summary>
    ''' Die eindeutige Security-Id in der Software-Schlüsseldatei, Kunde bezogen
    ''' </summary>
    ''' <remarks></remarks>   
    Public Const SECURITY_APP_NAME_UI_ABSATZ As String = "Universalimport-Absatzplanung"

#End Region

#Region "nach ApplicationStateInfo konvertieren"

    ''' <summary>
    ''' Funktioniert als Error-Bridge
    ''' </summary>
    ''' <param name="licerrors">LicErrorCollection</param>
    ''' <param name="errors">ApplicationStateInfo</param>
    ''' <remarks></remarks>
    Private Shared Sub ConvertLicError2ApplicationStateInfo(ByVal licerrors As valvaTra.LicErrorCollection, ByVal errors As ApplicationStateInfo)
        If errors Is Nothing Then
            errors = New ApplicationStateInfo()
        End If

        ' Nothing to copy, so errors is left unchanged.
        If licerrors Is Nothing Then
            Return
        End If

        ' oItem is indexed from 0 to nCount - 1. Every entry is added with Error severity and
        ' keeps its number, description and source.
        For i As Integer = 0 To licerrors.nCount - 1
            Dim item As valvaTra.LicErrorItem = licerrors.oItem(i)
            errors.Add(New ApplicationStateInfoItem(item.lNumber, item.sDescription, item.sSource, ApplicationStateSeverity.Error))
        Next
    End Sub

#End Region

#Region "Lizenz holen und Lizenzprüfung durchführen"

    ''' <summary>
    ''' Namen zur Application-Id aus der Software-Schlüsseldatei zubekommen
    ''' </summary>
    ''' <param name="securityApp">SECURITY_APPS enum</param>
    ''' <returns>Security-Id Name aus der Software-Schlüsseldatei</returns>
    ''' <remarks></remarks>

    Public Shared Function GetSecurityAppName(ByVal securityApp As UIEnum.SECURITY_APPS) As String
        ' Maps each enum value to its security name in the key file. A value not listed here
        ' returns an empty string.
        Select Case securityApp
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ARTIKEL
                Return SECURITY_APP_NAME_UI_ARTIKEL
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_BELEGE
                Return SECURITY_APP_NAME_UI_BELEGE
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PALETTEN
                Return SECURITY_APP_NAME_UI_PALETTEN
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ADRESSEN
                Return SECURITY_APP_NAME_UI_ADRESSEN
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PELRIRO
                Return SECURITY_APP_NAME_UI_PELRIRO
            Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_ABSATZ
                Return SECURITY_APP_NAME_UI_ABSATZ
        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' Lizenz holen. <b>Wenn Lizenz nicht gültig, ist = Nothing.</b>
    ''' </summary>
    ''' <param name="securityApp">SECURITY_APPS enum</param>
    ''' <param name="errors">Sammelcontainer</param>
    ''' <returns>Liefert immer eine Lizenz oder Nothing</returns>
    ''' <remarks>
    ''' Je einer AddIn eine Lizenz.
    ''' </remarks>
    Public Shared Function GetLicense(ByVal man As Mandant, ByVal securityApp As UIEnum.SECURITY_APPS, ByVal errors As ApplicationStateInfo) As valvaTra.abaLicense

        ' Default-Rückgabe
        Dim objLicense As valvaTra.abaLicense = Nothing
        ' Collects the messages from bInit and bRead. They are copied into errors in a single step
        ' once both have run.
        Dim tmpErrors As New valvaTra.LicErrorCollection()

        Try

            If errors Is Nothing Then
                errors = New ApplicationStateInfo()
            End If

            Dim licMessage As String

            ' Security-Id aussuchen, die für die Lizenzprüfung wichtig ist
            Select Case securityApp
                ' This list must cover the same values as GetSecurityAppName. A value missing here
                ' is rejected even if it has a name.
                Case UIEnum.SECURITY_APPS.SECURITY_APP_UI_PELRIRO, UIEnum.SECURITY_APPS.SECURITY_APP_UI_ARTIKEL, UIEnum.SECURITY_APPS.SECURITY_APP_UI_ABSATZ, UIEnum.SECURITY_APPS.SECURITY_APP_UI_BELEGE, UIEnum.SECURITY_APPS.SECURITY_APP_UI_PALETTEN, UIEnum.SECURITY_APPS.SECURITY_APP_UI_ADRESSEN
                    objLicense = New valvaTra.abaLicense()
                    licMessage = Security.GetSecurityAppName(securityApp)
                    ' bInit receives both the numeric enum value and its name. A False result
                    ' discards the object, and the reasons remain in tmpErrors for the copy below.
                    If Not objLicense.bInit(man, CInt(securityApp), licMessage, SEC_VERSION_MAJOR, SEC_VERSION_MINOR, SEC_VERSION_REVISION, SEC_DEMO_DAYS, SEC_CLIENT, SEC_VERSION_ART, SEC_LIMIT_TEXT, tmpErrors) Then
                        objLicense = Nothing
                    End If
                Case Else
                    objLicense = Nothing
                    licMessage = String.Format("Software-ID {0} wird nicht unterstützt.", CInt(securityApp))
                    errors.AppendError(25020, licMessage)
                    ' This throw is caught below and logged into errors. So GetLicense does not
                    ' throw for an unsupported id; it returns Nothing after error 25020.
                    Throw New OfficeLineException(licMessage)
            End Select

            ' bRead runs only on a licence that bInit accepted.
            If Not objLicense Is Nothing Then objLicense.bRead(tmpErrors)
            ConvertLicError2ApplicationStateInfo(tmpErrors, errors)

        Catch ex As Exception
            ' Exceptions are logged into errors and not rethrown. The result is whatever
            ' objLicense held at that point, and tmpErrors is not copied on this path.
            ToolsErrors.LogError(ex, errors)
        End Try

        Return objLicense
    End Function

    ''' <summary>
    ''' Lizenzprüfung
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="securityApp">Für welche SecurityApp die Lizenzprüfung soll durchgeführt werden</param>
    ''' <param name="oAddIn">Im ParameterBag gepufferter AddIn-Wert, um das Mehrmalige aufrufen von der
    ''' Lizenzprüfung allerdings nur für eine SecurityApp zu unterschlagen. Es wird in jeden Einsprungpunkt
    ''' überprüft, ob der AddIn Wert vorhanden ist. die Gültigkeit des Wertes wird in der Lizenzprüfung geprüft,
    ''' d.h. der Wert <b>oAddIn</b> ist nicht zufällig, sondern gewollt nach außen sichtbar. Der Lizenzschlüssel
    ''' wildcardet die AddIn-Namen, somit kann ein beliebige DLL als Prüfwert verwendet werden.</param>
    ''' <param name="errors">Fehlercontainer</param>
    ''' <returns>Ergebnis der Überprüfung; Wenn Lizenz gültig oder mindestens Testversion = True , sonst False</returns>
    ''' <remarks>
    ''' Das Wert in oAddIn wird so definiert: "oAddIn" &amp; SECURITY_APPS . 
    ''' </remarks>
    ''' 
    Public Shared Function Lizenzpruefung(ByVal man As Mandant, ByVal securityApp As UIEnum.SECURITY_APPS, ByRef oAddIn As Object, ByVal silentValidation As Boolean, ByVal errors As ApplicationStateInfo) As Boolean
        ' Stays False unless bValidate runs and returns True, including when no licence is found.
        Dim licvalid As Boolean = False
        Dim tmpErrors As New valvaTra.LicErrorCollection()

        If errors Is Nothing Then
            errors = New ApplicationStateInfo()
        End If

        Dim secAppName As String = Security.GetSecurityAppName(securityApp)

        ' man must not be Nothing. The bag is created here the first time a check runs for this
        ' Mandant.
        If man.ParameterBag Is Nothing Then
            man.ParameterBag = New Renlarex.OfficeLine.Shared.ParameterBag()
        End If

        ' AddIn-Überprüfung
        ' if AddIn ist immer noch null, lad es aus den ParameterBag oben anderes muss es aktualisiert werdern
        If oAddIn Is Nothing Then
            ' The key is the prefix plus the numeric enum value: a value of 3 gives "oAddIn3".
            ' Because oAddIn is ByRef, a cached value flows back to the caller.
            If man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(securityApp)) Then
                oAddIn = man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(securityApp))
            End If
        End If

        ' The first call for a securityApp stores oAddIn, even when it is Nothing.
        If man.ParameterBag.ExistParameter(_sec_semaphore_Prefix & CStr(securityApp)) = False Then
            man.ParameterBag.ObjectValues.Add(_sec_semaphore_Prefix & CStr(securityApp), oAddIn)
        End If

        ' A stored value is replaced only while it is Nothing, so the first non-Nothing value
        ' stays cached. A different value passed later is still used for this call's validation
        ' but is not stored.
        If man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(securityApp)) Is Nothing Then
            man.ParameterBag.ObjectValues.Item(_sec_semaphore_Prefix & CStr(securityApp)) = oAddIn
        End If

        Dim securityApplication As valvaTra.abaLicense
        ' GetLicense may already have added its own errors before the 2001 entry below.
        securityApplication = Security.GetLicense(man, securityApp, errors)

        If Not securityApplication Is Nothing Then
            ' silentValidation is passed on unchanged, so its effect depends on bValidate.
            licvalid = securityApplication.bValidate(oAddIn, silentValidation, tmpErrors)
        Else
            Dim licErrMessage As String = String.Format(My.Resources.Resources.errCheckLicenseFailed, secAppName)
            errors.AppendError(2001, licErrMessage)
        End If

        ' The validation messages are appended after any added by GetLicense or by the 2001 entry.
        ConvertLicError2ApplicationStateInfo(tmpErrors, errors)

        Return licvalid
    End Function

#End Region

End Class
