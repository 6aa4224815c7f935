''' <summary>
''' Holds shared IDs and names. NLS_ constants are resource IDs for user texts, Err constants and
''' ErrorValues are error numbers, TBL_ constants name database tables, and SEC_FORM constants name
''' forms. TAN_ and SERIENNUMMER_ constants hold values for serial numbers. LoadResString turns an
''' NLS_ ID into a resource lookup.
''' </summary>
Module basNLSConst


''' <summary>
''' NLS_ values are keys for LoadResString, and each needs a matching str-prefixed resource; for
''' example, 999 reads str999.
''' </summary>
Public Const NLS_LicenseFullversionRequiered As Short = 999

Public Const NLS_AppTitle As Short = 1000

Public Const NLS_ErrFunctionCall As Short = 1001
Public Const NLS_ErrFunctionNotInstalled As Short = 1002
Public Const NLS_Lizenzpruefung_Failed As Short = 1003
Public Const NLS_ErrCreateObject As Short = 1005

''' <summary>
''' The text IDs 1102 and 1103 match the error numbers 5102 and 5103 below in their last three
''' digits.
''' </summary>
Public Const NLS_ErrSeriennummerSetInaktiv_Bestand As Short = 1102
Public Const NLS_ErrPaletteSetInaktiv_Bestand As Short = 1103

Public Const NLS_ErrCreateSeriennummer As Short = 1009

Public Const NLS_ManuellerSeriennummernWechsel As Short = 1011
Public Const NLS_ErrSeriennummernnummerRegel As Short = 1012
Public Const NLS_ErrCancelByUser As Short = 1017

Public Const NLS_ErrInit As Short = 1025

'----------------------------------------------------------------
'SeriennummernVerwaltung
'----------------------------------------------------------------

Public Const NLS_Seriennummernnummer As Short = 1104
Public Const NLS_SeriennummernnummerEingeben As Short = 1105
Public Const NLS_SeriennummernnummerEingebenArtikel As Short = 1106

Public Const NLS_UngueltigeEingabe As Short = 1107
Public Const NLS_WertNichtZulaessig As Short = 1108

Public Const NLS_SeriennummernSperrgrundSetzen As Short = 1109
Public Const NLS_PalettenSperrgrundSetzen As Short = 1110
Public Const NLS_SeriennummerFreigeben As Short = 1111
Public Const NLS_PaletteFreigeben As Short = 1112
Public Const NLS_SeriennummernSonderfreigabeSetzen As Short = 1113
Public Const NLS_PalettenSonderfreigabeSetzen As Short = 1114
Public Const NLS_Keine_Berechtigung1 As Short = 1116
Public Const NLS_Keine_Berechtigung2 As Short = 1117
Public Const NLS_SeriennummernSperrgrundFreigeben As Short = 1118
Public Const NLS_PalettenSperrgrundFreigeben As Short = 1119
Public Const NLS_SeriennummernSonderfreigabeLoeschen As Short = 1120
Public Const NLS_PalettenSonderfreigabeLoeschen As Short = 1121

''' <summary>
''' These are error numbers in the 5000 range, kept apart from the text IDs above.
''' </summary>
Public Const Err_Lizenzpruefung As Short = 5003
Public Const ErrFunctionCall As Short = 5001
Public Const ErrCreateSeriennummer As Short = 5100
Public Const ErrVarianteProduktion As Short = 5101
Public Const ErrSeriennummerSetInaktiv_Bestand As Short = 5102
Public Const ErrPaletteSetInaktiv_Bestand As Short = 5103
Public Const ErrSetSeriennummer As Short = 5105

Public Const ErrBerechtigung As Short = 5105
Public Const ErrNotValid As Short = 5106

''' <summary>
''' Continues the 5000 range at 5201 and 5202 for load and delete errors.
''' </summary>
Public Enum ErrorValues As Integer
  ErrLoad = 5201
  ErrDelete = 5202
End Enum

''' <summary>
''' These are table names as used in SQL. The same literals for abaSeriennummern,
''' abaSeriennummernSperrgruende and abaSeriennummernSonderfreigaben also appear directly in the
''' data provider, so renaming a table means changing both places.
''' </summary>
Public Const TBL_SERIENNR As String = "abaSeriennummern"
Public Const TBL_SERIENNR_SPERRGR As String = "abaSeriennummernSperrgruende"
Public Const TBL_SERIENNR_SONDERFR As String = "abaSeriennummernSonderfreigaben"
Public Const TBL_PALETTEN As String = "abaPaletten"
Public Const TBL_PALETTEN_POS As String = "abaPalettenPos"
Public Const TBL_PALETTEN_POS_SERIENR As String = "abaPalettenPosSerienNr"
Public Const TBL_PAL_SPERRGR As String = "abaPalettenSperrgruende"
Public Const TBL_PAL_SONDERFR As String = "abaPalettenSonderfreigaben"


''' <summary>
''' Suffix _2 marks the serial-number variant and _1 the pallet variant of each form name.
''' </summary>
Public Const SEC_FORM_SPERRGRUENDE_SERIENNUMMERN As String = "abaFrmMainSperrgruende_2"
Public Const SEC_FORM_SPERRGRUENDE_PALETTEN As String = "abaFrmMainSperrgruende_1"

Public Const SEC_FORM_SONDERFREIGABEN_SERIENNUMMERN As String = "abaFrmMainSonderfreigaben_2"
Public Const SEC_FORM_SONDERFREIGABEN_PALETTEN As String = "abaFrmMainSonderfreigaben_1"

Public Const SERIENNUMMER_START_TAN As Integer = 100000
Public Const TAN_PRAEFIX_SERIENNUMMER As String = "SerienNr_"
Public Const TAN_SUFFIX_SERIENNUMMER As String = "*"
Public Const SERIENNUMMER_NUMERISCH_GEMEINSAM As Integer = 2

''' <summary>
''' This is the same text as the MachineID fallback in
''' BasicFunctions.InsertWareneinsatzSeriennummer, which writes the literal instead of this
''' constant.
''' </summary>
Public Const NEUE_SERIENNUMMER_USER_FREIGEGEBENVON As String = "<System>"

''' <summary>
''' Builds the resource key as str plus the decimal ID, so 1107 looks up str1107.
''' ResourceManager.GetString returns Nothing when no such resource exists, and the ByRef id is not
''' changed.
''' </summary>
Public Function LoadResString(ByRef id As Short) As String
  Return My.Resources.ResourceManager.GetString("str" & CStr(CInt(id)))
End Function

End Module
