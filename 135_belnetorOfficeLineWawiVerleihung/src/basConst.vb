''' <summary>
''' Holds program-wide constants: numeric identifiers under the NLS_ prefix, error numbers,
''' application names and version parts, and four FRM_SPERRGRUND codes. As a Module, its Public
''' Const members can be used by bare name from anywhere in the project.
''' </summary>
Module basConst
    ''' <summary>
    ''' Declared as Integer because 41010 exceeds the Short maximum of 32767.
    ''' </summary>
    Public Const errAbfVerleihNoBewegungsArt As Integer = 41010

    Public Const NLS_AppName As Short = 101
    Public Const NLS_Lizenzpruefung_Failed As Short = 104
    Public Const NLS_ErrFunctionCall As Short = 105
    Public Const Err_Lizenzpruefung As Short = 5004

    Public Const NLS_Letztes_Bewegungsprotokoll As Short = 1001
    Public Const NLS_AbfVerleihNoBewegungsArt As Short = 1002
    Public Const NLS_AbfArtikelNichtVorhanden As Short = 1003
    Public Const NLS_NoEmpfaenger As Short = 1004
    Public Const NLS_NegativerBestand As Short = 1005
    Public Const NLS_NoVerleihung As Short = 1006
    Public Const NLS_AbfVerleihNoBewegungsArt2 As Short = 1007
    Public Const NLS_Inventurlock As Short = 1008
    Public Const NLS_Inventur_Eroeffnung As Short = 1009
    Public Const NLS_InventurEroeffnet As Short = 1010
    Public Const NLS_InventurEroeffnet2 As Short = 1011
    Public Const NLS_SperrGrund_NotFound As Short = 1012
    Public Const NLS_SperrGrund_Inventur As Short = 1013
    Public Const NLS_SperrGrund_SperrVerleih As Short = 1014
    Public Const NLS_SperrGrund_Inventur_Eroeff As Short = 1015
    Public Const NLS_NoWirkung As Short = 1016
    Public Const NLS_JobVerarbeitet As Short = 1017
    Public Const NLS_AnzSerienNr As Short = 1020
    Public Const NLS_FalscheSerienNr As Short = 1021
    Public Const NLS_SerienNrExists As Short = 1022
    Public Const NLS_VerleihProcess As Short = 1023
    Public Const NLS_AnzChargen As Short = 1024
    Public Const NLS_FalscheChargen As Short = 1025
    Public Const NLS_ErrLicense As Short = 1026

    '//Application
    Public Const APP_NAME_VERLEIHUNG As String = "Verleihung"
    Public Const APP_NAME_LADUNGSTRAEGER As String = "Ladungsträgerkonten"
    Public Const APP_DEMOZEIT As Short = 10
    Public Const APP_CLIENT As Boolean = True
    ''' <summary>
    ''' Together with the next two constants this gives the version parts 3, 3 and 1.
    ''' </summary>
    Public Const APP_VERSION_MAJOR As Short = 3
    Public Const APP_VERSION_MINOR As Short = 3
    Public Const APP_VERSION_REVISION As Short = 1

    Public Const NLS_ErrVerleihJob As Short = 1027
    Public Const NLS_ErrVerleihBuchung As Short = 1028
    Public Const NLS_VerleihpositionenSchreiben As Short = 1029
    Public Const NLS_ErrLizenz As Short = 1030
    Public Const NLS_Empfaenger As Short = 1031
    Public Const NLS_Verleihbuchung As Short = 1032
    Public Const NLS_Inventur As Short = 1033

    '/* Error-Konstanten */
    Public Const ErrVerleihJob As Integer = 250200803
    Public Const ErrVerleihBuchung As Integer = 250200804
    Public Const ErrLizenz As Integer = 250200805

    ''' <summary>
    ''' Each code here plus 1011 equals the matching NLS_SperrGrund value above. For example,
    ''' FRM_SPERRGRUND_INVENTUR is 2, and 2 + 1011 = 1013, which is NLS_SperrGrund_Inventur.
    ''' </summary>
    Public Const FRM_SPERRGRUND_NOTFOUND As Short = 1
    Public Const FRM_SPERRGRUND_INVENTUR As Short = 2
    Public Const FRM_SPERRGRUND_SPERRVerleih As Short = 3
    Public Const FRM_SPERRGRUND_INVENTUR_EROEFF As Short = 4
End Module
