' The enumerations 141 reaches as abaEnum: those of 131's RENROZO.Basic.abaEnum and 011's Integration.abaEnum are
' inherited (this class in the folder's namespace also settles which abaEnum its files mean); the serial number
' function permissions follow 173's batch function permissions.
Public Class abaEnum
    Inherits belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnum

    ''' <summary>
    ''' These names are Private, so callers reach them only through
    ''' GetSeriennummernFunctionsSecurityPermissionName and an enum value.
    ''' </summary>
    Private Const SECURITY_FUNKTIONEN_SERIENNUMMER_SPERREN As String = "dalnoViaverwaltung.Funktionen.Seriennummer.Sperren"
    Private Const SECURITY_FUNKTIONEN_SERIENNUMMER_FREIGEBEN As String = "dalnoViaverwaltung.Funktionen.Seriennummer.Freigeben"
    Private Const SECURITY_FUNKTIONEN_SERIENNUMMER_SONDERFREIGABE As String = "dalnoViaverwaltung.Funktionen.Seriennummer.Sonderfreig"
    Private Const SECURITY_FUNKTIONEN_SERIENNUMMER_INAKTIVSETZEN As String = "dalnoViaverwaltung.Funktionen.Seriennummer.InaktivSetz"

    ''' <summary>
    ''' Both enums number the same four functions 1 to 4 in the same order (Sperren, Freigeben,
    ''' Sonderfreigabe, InaktivSetzen); 0 is no member, so an unassigned variable of either type
    ''' throws in the name functions below.
    ''' </summary>
    Public Enum SeriennummernFunctionsSecurityPermissionsEnum
        SeriennummernFunctionsSecurityPermissionSeriennummerSperren = 1
        SeriennummernFunctionsSecurityPermissionSeriennummerFreigeben = 2
        SeriennummernFunctionsSecurityPermissionSeriennummerSonderfreigabe = 3
        SeriennummernFunctionsSecurityPermissionSeriennummerInaktivSetzen = 4
    End Enum

    Public Enum SeriennummernFunctionsSecurityOptionsEnum
        SeriennummernFunctionsSecurityOptionSeriennummerSperren = 1
        SeriennummernFunctionsSecurityOptionSeriennummerFreigeben = 2
        SeriennummernFunctionsSecurityOptionSeriennummerSonderfreigabe = 3
        SeriennummernFunctionsSecurityOptionSeriennummerInaktivSetzen = 4
    End Enum

    ''' <summary>
    ''' Maps each defined member to its permission constant. Any other value, such as 0 or a cast
    ''' integer 5, reaches Case Else; 5 throws NotSupportedException with the message "Berechtigung
    ''' für SecurityPermissionID 5 nicht unterstützt.".
    ''' </summary>
    Public Shared Function GetSeriennummernFunctionsSecurityPermissionName(ByVal securityPermissionID As SeriennummernFunctionsSecurityPermissionsEnum) As String
        Select Case securityPermissionID
            Case SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerSperren
                Return SECURITY_FUNKTIONEN_SERIENNUMMER_SPERREN
            Case SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerFreigeben
                Return SECURITY_FUNKTIONEN_SERIENNUMMER_FREIGEBEN
            Case SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerSonderfreigabe
                Return SECURITY_FUNKTIONEN_SERIENNUMMER_SONDERFREIGABE
            Case SeriennummernFunctionsSecurityPermissionsEnum.SeriennummernFunctionsSecurityPermissionSeriennummerInaktivSetzen
                Return SECURITY_FUNKTIONEN_SERIENNUMMER_INAKTIVSETZEN
            Case Else
                Throw New NotSupportedException(String.Format("Berechtigung für {0} {1} nicht unterstützt.", "SecurityPermissionID", securityPermissionID))
        End Select
    End Function

    ''' <summary>
    ''' Returns the short option name matching the member's suffix, for example 3 gives
    ''' "Sonderfreigabe". Undefined values throw in the same way as above, with "SecurityOptionID"
    ''' in the message.
    ''' </summary>
    Public Shared Function GetSeriennummernFunctionsSecurityOptionName(ByVal securityOptionID As SeriennummernFunctionsSecurityOptionsEnum) As String
        Select Case securityOptionID
            Case SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerSperren
                Return "Sperren"
            Case SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerFreigeben
                Return "Freigeben"
            Case SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerSonderfreigabe
                Return "Sonderfreigabe"
            Case SeriennummernFunctionsSecurityOptionsEnum.SeriennummernFunctionsSecurityOptionSeriennummerInaktivSetzen
                Return "InaktivSetzen"
            Case Else
                Throw New NotSupportedException(String.Format("Berechtigung für {0} {1} nicht unterstützt.", "SecurityOptionID", securityOptionID))
        End Select
    End Function

End Class
