' Thin public entry points onto Security. LicenseEdit fetches the license for one security app and
' opens its editor, while ValidateLicense runs the full check, including the add-in value cached
' in the client's ParameterBag.
Imports Renlarex.OfficeLine.Engine
Imports System.Windows.Forms
Imports Renlarex.Core.Tools
Imports Renlarex.OfficeLine.Shared
Public Class LicenseProvider

#Region "Lizenzbehandlung und Premium-Verphackungen"


    ''' <summary>
    ''' Eigenschaften einer Lizenz bearbeiten
    ''' </summary>
    ''' <param name="securityId">SecurityApp</param>
    ''' <param name="errors">ApplicationStateInfo</param>
    ''' <remarks></remarks>
    Public Shared Sub LicenseEdit(ByVal man As Mandant, ByVal securityId As UIEnum.SECURITY_APPS, ByVal errors As ApplicationStateInfo)

        ' GetLicense returns Nothing when initialisation fails or the app is not supported, with
        ' the reasons added to errors, so nothing is edited in that case.
        Dim objSyraTor As valvaTra.abaLicense = Security.GetLicense(man, securityId, errors)

        ' A Nothing errors argument is replaced only inside Security, because it is passed by
        ' value, so the caller does not receive those messages.
        If Not objSyraTor Is Nothing Then
            objSyraTor.Edit()
        End If

    End Sub

    ''' <summary>
    ''' Lizenz überprüfen
    ''' </summary>
    ''' <param name="man">Mandant</param>
    ''' <param name="securityApp">SecurityApp</param>
    ''' <param name="errors">ApplicationStateInfo</param>
    ''' <remarks></remarks>
    Public Shared Function ValidateLicense(ByVal man As Mandant, ByVal securityApp As UIEnum.SECURITY_APPS,
                                           ByRef addIn As Object, ByVal silentValidation As Boolean, ByRef errors As ApplicationStateInfo) As Boolean
        ' Lizenzen überprüfen
        Return Security.Lizenzpruefung(man, securityApp, addIn, silentValidation, errors)
    End Function

#End Region

End Class
