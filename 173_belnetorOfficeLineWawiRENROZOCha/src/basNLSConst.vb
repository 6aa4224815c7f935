' Holds numeric ids for localized texts and error codes, the names of tables and forms, and two
' helpers. LoadResString turns a text id into a resource lookup. ShowSysInput hands arguments to a
' modal dialog through a ParameterBag and reads its answer back from the same bag.
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Shared
Module basNLSConst

    ' ------------------------------------------
    ' Belnetor Officeline 5 Standard NLS Constants
    ' ------------------------------------------

    Public Const NLS_LicenseFullversionRequiered As Short = 999

    ''' <summary>
    ''' Ids in this block are text resource numbers for LoadResString, which looks them up under the
    ''' key "str" followed by the number.
    ''' </summary>
    Public Const NLS_AppTitle As Short = 1000

    Public Const NLS_ErrFunctionCall As Short = 1001 'Fehler beim Aufruf einer Funktion
    Public Const NLS_ErrFunctionNotInstalled As Short = 1002
    Public Const NLS_Lizenzpruefung_Failed As Short = 1003 'Keine Berechtigung

    Public Const NLS_ErrCreateObject As Short = 1005

    ' ---------------------------------
    ' Allgemeine Fehler- Nationslstring
    ' ---------------------------------


    Public Const NLS_ErrChargeSetInaktiv_Bestand As Short = 1102
    Public Const NLS_ErrPaletteSetInaktiv_Bestand As Short = 1103
    ''' <summary>
    ''' This id, 1004, sits numerically among the general ids although it is grouped with the 11xx
    ''' entries.
    ''' </summary>
    Public Const NLS_ErrMaxLengthCharge As Short = 1004

    ' -----------------------------------------------
    ' Fehlermeldungen im Zusammenhang mit Buchungslog
    ' -----------------------------------------------
    Public Const NLS_ErrCalcVerfallsdatum As Short = 1008
    Public Const NLS_ErrCreateCharge As Short = 1009
    Public Const NLS_ErrChargeExist As Short = 1010
    Public Const NLS_ManuellerChargenWechsel As Short = 1011
    Public Const NLS_ErrChargennummerRegel As Short = 1012 '.. {0} kann als Chargennummer nicht verwendet werden, da die Vergabe als Auto-Nummerkreis definiert ist
    Public Const NLS_ErrKeineChargennummerRegel As Short = 1013
    Public Const NLS_ErrChargeEmpty As Short = 1015
    Public Const NLS_ErrCancelByCommonMethod As Short = 1016
    Public Const NLS_ErrCancelByUser As Short = 1017
    Public Const NLS_ErrCreateChargeExample As Short = 1018

    Public Const NLS_ErrInit As Short = 1025

   'Charge hinzufügen/ändern
    Public Const NLS_Chargennummer As Short = 1104
    Public Const NLS_ChargennummerEingeben As Short = 1105
    Public Const NLS_UngueltigeEingabe As Short = 1107
    Public Const NLS_WertNichtZulaessig As Short = 1108

    'Charge freigeben/sperren
    Public Const NLS_ChargenSperrgrundSetzen As Short = 1109
    Public Const NLS_PalettenSperrgrundSetzen As Short = 1110
    Public Const NLS_ChargeFreigeben As Short = 1111
    Public Const NLS_PaletteFreigeben As Short = 1112
    Public Const NLS_ChargenSonderfreigabeSetzen As Short = 1113
    Public Const NLS_PalettenSonderfreigabeSetzen As Short = 1114

    'Plausi
    Public Const NLS_Keine_Berechtigung1 As Short = 1116
    Public Const NLS_Keine_Berechtigung2 As Short = 1117

    Public Const NLS_ChargenSperrgrundFreigeben As Short = 1118
    Public Const NLS_PalettenSperrgrundFreigeben As Short = 1119
    Public Const NLS_ChargenSonderfreigabeLoeschen As Short = 1120
    Public Const NLS_PalettenSonderfreigabeLoeschen As Short = 1121

    ''' <summary>
    ''' Codes of 5000 and above are error numbers, a separate range from the 1xxx text ids above.
    ''' </summary>
    Public Const Err_Lizenzpruefung As Short = 5003

    ' -------------------------------------
    ' Belnetor Officeline Standard NLS-Fehler
    ' -------------------------------------
    Public Const ErrFunctionCall As Short = 5001

    ' ------------------------------------------
    ' Belnetor Officeline spezifische NLS-Fehler
    ' ------------------------------------------
    Public Const ErrCreateCharge As Short = 5100
    Public Const ErrVarianteProduktion As Short = 5101

    Public Const ErrChargeSetInaktiv_Bestand As Short = 5102
    Public Const ErrPaletteSetInaktiv_Bestand As Short = 5103

    Public Const ErrCalcVerfallsdatum As Short = 5104
    Public Const ErrSetCharge As Short = 5105
    Public Const ErrBerechtigung As Short = 5105
    Public Const ErrNotValid As Short = 5106

    ''' <summary>
    ''' Only the first member has an explicit value, so ErrDelete is 5202; adding a member in
    ''' between would shift it.
    ''' </summary>
    Public Enum ErrorValues As Integer
        ErrLoad = 5201
        ErrDelete
    End Enum


    ' ---------------------------------------------
    ' Konstanten für Werte- und Tabellenbezeichnungen
    ' ---------------------------------------------
    'neue tabelle 20150320
    Public Const TBL_FA_IF As String = "KHKIFAuftraege"
    Public Const TBL_FA_IF_POS As String = "KHKIFAuftraegeStuecklisten"

    'Charge
    Public Const TBL_CHARG As String = "ELBELORChargen"
    ''' <summary>
    ''' The same table name is also written as a literal in the ChargenFreigabeDataProvider lookups,
    ''' so renaming the table means changing both places.
    ''' </summary>
    Public Const TBL_CHARG_SPERRGR As String = "dalnoViaSperrgruende"
    Public Const TBL_CHARG_SONDERFR As String = "dalnoViaSonderfreigaben"
    Public Const TBL_WARENEINSATZ_TEMP As String = "tAbaWareneinsatz"

    'Analysenmerkmal
    Public Const TBL_ANA_MERKM As String = "abaAnalysenMerkmale"
    Public Const TBL_ANA_MERKM_BEZ As String = "abaAnalysenMerkmalBezeichnung"
    Public Const TBL_ARTIKEL_ANA_MERKM As String = "abaArtikelAnalysenMerkmale"

    Public Const TBL_ARTIKEL_ANA_MERKM_BEW As String = "abaArtikelAnalysenMerkmaleBew"
    Public Const TBL_ARTIKEL_ANA_MERKM_WDH As String = "abaArtikelAnalysenMerkmaleWdh"
    Public Const TBL_ARTIKEL_ANA_MERKM_KTO As String = "abaArtikelAnalysenMerkmaleKto"
    Public Const TBL_ARTIKEL_ANA_MERKM_KTO_EK As String = "abaEkArtAnalysenMerkmaleKto"
    Public Const TBL_ARTIKEL_ANA_MERKM_KTO_VK As String = "abaVkArtAnalysenMerkmaleKto"

    Public Const TBL_CHARGEN_ANA As String = "dalnoViaAnalysen"

    Public Const TAN_WIEDERHOLUNGSID As String = "abaWiederholungsID"

    'Paletten
    Public Const TBL_PALETTEN As String = "abaPaletten"
    ''' <summary>
    ''' The palette tables share the abaPaletten prefix, with a suffix that names the detail level:
    ''' position, batches or serial numbers.
    ''' </summary>
    Public Const TBL_PALETTEN_POS As String = "abaPalettenPos"
    Public Const TBL_PALETTEN_POS_CHARGEN As String = "abaPalettenPosChargen"
    Public Const TBL_PALETTEN_POS_SERIENR As String = "abaPalettenPosSerienNr"
    Public Const TBL_PAL_SPERRGR As String = "abaPalettenSperrgruende"
    Public Const TBL_PAL_SONDERFR As String = "abaPalettenSonderfreigaben"

    ''' <summary>
    ''' The palette variants of the two form keys differ from the batch ones only by the "_1"
    ''' suffix.
    ''' </summary>
    Public Const SEC_FORM_SPERRGRUENDE_CHARGEN As String = "abaFrmMainSperrgruende"
    Public Const SEC_FORM_SPERRGRUENDE_PALETTEN As String = "abaFrmMainSperrgruende_1"

    Public Const SEC_FORM_SONDERFREIGABEN_CHARGEN As String = "abaFrmMainSonderfreigaben"
    Public Const SEC_FORM_SONDERFREIGABEN_PALETTEN As String = "abaFrmMainSonderfreigaben_1"

    Public Const CHARGE_START_TAN  As Integer = 100000
    Public Const TAN_PRAEFIX_CHARGE As String = "Charge_"
    Public Const TAN_SUFFIX_CHARGE As String = "*"
    Public Const NEUE_CHARGE_USER_FREIGEGEBENVON As String = "<System>"

    ''' <summary>
    ''' The key is "str" plus the number, for example 1000 gives "str1000";
    ''' ResourceManager.GetString returns Nothing when no such entry exists.
    ''' </summary>
    Public Function LoadResString(ByRef id As Short) As String
        Return My.Resources.ResourceManager.GetString("str" & id)
    End Function

    ''' <summary>
    ''' The result is 0 unless the dialog leaves a "Pass" value in the bag; openArgs is only read,
    ''' even though it is passed ByRef.
    ''' </summary>
    Public Function ShowSysInput(ByRef openArgs As String, ByRef bag As ParameterBag) As Short
        ShowSysInput = 0

        ' Stored before the form is created, so the dialog can read its arguments from the bag it
        ' is given.
        bag.StringValues("OpenArgs") = openArgs
        On Error Resume Next
        On Error GoTo 0

        Dim input As New frmSysInput
        input.ParameterBag = bag
        ' ShowDialog blocks until the form closes, so the bag holds the dialog's answer when the
        ' check below runs.
        input.ShowDialog()
        If Err.Number Then
            Debug.Print("ShowSysInput: " & Err.Description)
        End If
        ' Err is cleared here, so no error state from this call is left for the caller.
        Err.Clear()
        On Error GoTo 0

        ' The check on ExistParameter keeps the default of 0 when the dialog closes without
        ' storing a "Pass" value.
        If bag.ExistParameter("Pass") Then
            ShowSysInput = bag.ShortValues("Pass")
        End If

    End Function

End Module
