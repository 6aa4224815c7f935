' Gathers the add-on's fixed values in one class of nested structures: string keys into the
' GARRITIX property bags of documents and positions, message ids, error numbers, format masks, NVE
' layout numbers and table names. Only two members do any work. LoadResString turns a numeric id
' into a resource lookup, and DebugDLL reads the shared configuration service. The nested
' structures only group constants, so callers name keys through the full path, as
' LadungstraegerContainer.Add2Beleg does with
' Constants.GarritixProperties.BelegGarritixProperties.LadungstraegerContainer.
Imports Renlarex.Settings.OfficeLine

''' <summary>
''' Shared GARRITIX keys, resource ids, error numbers, formats and table names of the pallet add-on.
''' </summary>
Public Class Constants

#Region " GARRITIX-Keys "

    ''' <summary>
    ''' Keys into the GARRITIX property bags of documents and positions.
    ''' </summary>
    Public Structure GarritixProperties

        ''' <summary>
        ''' GARRITIX-Keys bezogen auf Beleg.GarritixProperties
        ''' </summary>
        Public Structure AllgemeineGarritixProperties

            ''' <summary>
            ''' The text of this key differs from every document and position key below, so it
            ''' cannot overwrite one of their entries if they share a bag.
            ''' </summary>
            Public Const PalettenManager As String = "belnetorPalettenManager"

        End Structure

        ''' <summary>
        ''' GARRITIX-Keys bezogen auf Beleg.GarritixProperties
        ''' </summary>
        Public Structure BelegGarritixProperties

            ''' <summary>
            ''' Same text as BelegPositionGarritixProperties.Paletten, but used on a different bag,
            ''' so the two do not collide.
            ''' </summary>
            Public Const Paletten As String = "belnetorPaletten"
            ''' <summary>
            ''' Key under which LadungstraegerContainer.Add2Beleg stores the container object in the
            ''' document's GARRITIX bag; unlike the other keys here it starts with aba rather than
            ''' belnetor.
            ''' </summary>
            Public Const LadungstraegerContainer As String = "abaLadungstraegerCon"

        End Structure

        ''' <summary>
        ''' GARRITIX-Keys bezogen auf BelegPos.GarritixProperties
        ''' </summary>
        Public Structure BelegPositionGarritixProperties

            ''' <summary>
            ''' Paletten, PalettenOld and PalettenDataBaseState have different texts, so one
            ''' position bag can hold all three values side by side.
            ''' </summary>
            Public Const PalettePosReferencen As String = "belnetorPalettePositionReferencen"
            Public Const Paletten As String = "belnetorPaletten"
            Public Const PalettenOld As String = "belnetorPalettenOld"
            Public Const PalettenDataBaseState As String = "belnetorPalettenDataBaseState"

        End Structure

    End Structure

#End Region '/ GARRITIX-Keys

#Region " Nls "

    ''' <summary>
    ''' Message resource ids, looked up through LoadResString as "str" plus the number, so
    ''' NLS_AppTitle resolves to the resource named str1000; the Short values widen to Integer when
    ''' passed.
    ''' </summary>
    Public Const NLS_Lizenzpruefung_Failed As Short = 201

    Public Const NLS_AppTitle As Short = 1000
    Public Const NLS_ErrFunctionCall As Short = 1001
    Public Const NLS_ErrCreateObject As Short = 1005
    Public Const NLS_ErrPrepLagerbuchung As Short = 1006

    ''' <summary>
    ''' Ids in this region are not kept in ascending order (1011 sits before 1007), so a new id must
    ''' be checked against the whole list, not only its neighbours.
    ''' </summary>
    Public Const NLS_palErrValueInvalid As Short = 1011
    Public Const NLS_ErrSavePal As Short = 1007
    Public Const NLS_ErrPalNr As Short = 1008
    Public Const NLS_ErrPrintPal As Short = 1009
    Public Const NLS_ErrGeschaeftsjahr As Short = 1013
    Public Const NLS_ErrCallMethod As Short = 1018

    Public Const NLS_ErrSavePaletten As Short = 1002
    Public Const NLS_ErrPrintPaletten As Short = 1010

    Public Const NLS_PalettenSchreiben As Short = 1014
    Public Const NLS_PalettenLesen As Short = 1015
    Public Const NLS_PalettenLoeschen As Short = 1016

    Public Const NLS_ErrNoDbField As Short = 1201
    Public Const NLS_ErrGetPropertyDetails As Short = 1202
    Public Const NLS_ErrNoAbfBereich As Short = 1203
    Public Const NLS_palErrTableNotExist As Short = 1204

    Public Const NLS_NegativerBestand As Short = 1105

    Public Const NLS_AnzSerienNr As Short = 1020
    Public Const NLS_SerienNrNichtVorhanden As Short = 1021
    Public Const NLS_SerienNrNichtEindeutig As Short = 1022
    Public Const NLS_SerienNrExists As Short = 1023

    Public Const NLS_AnzChargen As Short = 1024
    Public Const NLS_ChargeNichtVorhanden As Short = 1025
    Public Const NLS_ErrReadLagerbuchung As Short = 1026

    ''' <summary>
    ''' Many validation ids here have an error number exactly 4000 higher in the Err region, e.g.
    ''' NLS_palErrMengeNotValid 1032 pairs with palErrMengeNotValid 5032, and 1210 to 1212 pair with
    ''' 5210 to 5212.
    ''' </summary>
    Public Const NLS_AnzPaletten As Short = 1027
    Public Const NLS_ErrPruefzifferNotValid As Short = 1028
    Public Const NLS_palErrArtikelnummerNotValid As Short = 1029
    Public Const NLS_palErrStIDNotValid As Short = 1030
    Public Const NLS_palErrChargenNotValid As Short = 1031
    Public Const NLS_palErrMengeNotValid As Short = 1032
    Public Const NLS_palErrSerienNrNotValid As Short = 1033

    Public Const NLS_palErrObjectRequired As Short = 1034

    Public Const NLS_ErrPruefzifferCalc As Short = 1035
    Public Const NLS_palErrMengeLessZeroNotValid As Short = 1037
    Public Const NLS_palErrPaletteExist As Short = 1038
    Public Const NLS_palErrMischpaletteNotInited As Short = 1039

    Public Const NLS_palErrReadOnlyProperty As Short = 1040

    Public Const NLS_PalPosMeldung As Short = 1110
    Public Const NLS_PosMeldung As Short = 1111


    Public Const NLS_LagerbuchungFLIFOArtikelNichtZulaessig As Short = 1113
    Public Const NLS_LagerbuchungFLIFOArtikelOhneZugangskennung As Short = 1114

    Public Const NLS_ZiellagerplatzNotValid As Short = 1115
    Public Const NLS_HerkunftslagerplatzNotValid As Short = 1116

    Public Const NLS_PaletteMeldung As Short = 1205

    Public Const NLS_MischPalettenNichtZulaessig As Short = 1210
    Public Const NLS_InvalidMischPaletten As Short = 1211
    Public Const NLS_InvalidEmptyPalette As Short = 1212
    Public Const NLS_PalettePosNichtGefungen As Short = 1215

    Public Const NLS_MischpaletteErstellen As Short = 1301
    Public Const NLS_MischpaletteLagerbuchungen As Short = 1302

    Public Const NLS_PositionenSchreiben As Short = 1310
    Public Const NLS_PositionenLesen As Short = 1311
    Public Const NLS_PositionenLoeschen As Short = 1312

    Public Const NLS_palErrInitAddresse As Short = 1313

    Public Const NLS_LADUNGSTRAEGER_AUTO As Short = 1314
    Public Const NLS_LADUNGSTRAEGER_MANUELL_LIEF As Short = 1315
    Public Const NLS_LADUNGSTRAEGER_MANUELL_RUECK As Short = 1316

    Public Const NLS_DIVERSE As Short = 1317

    Public Const NLS_Ladungstraeger As Short = 1318
    Public Const NLS_Handelseinheit As Short = 1319
    Public Const NLS_Verbrauchereinheit As Short = 1320
    Public Const NLS_Artikel As Short = 1321
    Public Const NLS_Einkaufsmengeneinheit As Short = 1322
    Public Const NLS_Mengeneinheit As Short = 1323

    Public Const NLS_Lagerjob As Short = 1324

    ''' <summary>
    ''' All three values end in ":=", e.g. PAL_LFD_NR_CHARGE is the text abaPalChNr:=; the
    ''' concatenation of two literals is still a constant expression, so Const is allowed.
    ''' </summary>
    Public Const PAL_LFD_NR_FA As String = "abaPalLfdNrFA" & ":="
    Public Const PAL_LFD_NR_CHARGE As String = "abaPalChNr" & ":="
    Public Const PAL_LFD_NR_ARTIKEL_CHARGE As String = "abaPalArtChNr" & ":="

    Public Const MENGEART_USER As Integer = -1

    ''' <summary>
    ''' A .NET custom numeric format where each 0 forces a digit: 42 becomes 00000042, while a
    ''' number with more than eight digits is written whole and not cut.
    ''' </summary>
    Public Const FORMAT_PALETTENNUMMER_DEFAULT As String = "00000000"
    ''' <summary>
    ''' The digit groups 1, 2, 5, 9 and 1 add up to 18, the same as NVE_LENGTH, and the spaces are
    ''' literal, so 123456789012345678 formats as 1 23 45678 901234567 8.
    ''' </summary>
    Public Const FORMAT_VERSANDEINHEIT_DEFAULT As String = "0 00 00000 000000000 0"

#End Region '/ Nls

#Region " Err "

    ''' <summary>
    ''' Numbers up to 32767 fit Short; the 2502xxxxx codes below exceed that maximum and are
    ''' therefore declared Integer.
    ''' </summary>
    Public Const palErr As Short = 5000
    Public Const palErrAddPosition As Short = 5001
    Public Const palErrInitFailed As Short = 5002

    Public Const palErrPaletteInit As Short = 5017
    Public Const palErrCallMethod As Short = 5018

    Public Const Err_Lizenzpruefung As Short = 5201

    Public Const palErrNoPal As Integer = 250200000
    Public Const palErrNoProperty As Integer = 250200001
    Public Const palErrPropertySet As Integer = 250200002
    Public Const palErrPropertyGet As Integer = 250200003
    Public Const palErrPropertyDetails As Integer = 250200004
    Public Const palErrPropertyFormat As Integer = 250200005
    Public Const palErrNoAbfBereich As Integer = 250200006


    Public Const palErrCreateObject As Integer = 250201000
    Public Const palErrNoDbField As Integer = 250201001
    Public Const palErrMbFind As Integer = 250201002

    Public Const palErrPrepLagerbuchung As Integer = 250201006
    Public Const palErrReadLagerbuchung As Integer = 250201007

    ''' <summary>
    ''' The save and print codes continue the 2502000xx series after the 2502010xx block, so the
    ''' numeric order differs from the order of declaration here.
    ''' </summary>
    Public Const palErrSavePal As Integer = 250200007
    Public Const palErrSavePaletten As Integer = 250200008

    Public Const palErrPrintPal As Integer = 250200009
    Public Const palErrPrintPaletten As Integer = 250200010


    Public Const palErrFalscheSerienNr As Short = 5021
    Public Const palErrSerienNrExists As Short = 5023

    Public Const palErrChargeNichtVorhanden As Short = 5025
    Public Const palErrPruefzifferNotValid As Short = 5028
    Public Const palErrArtikelnummerNotValid As Short = 5029
    Public Const palErrStIDNotValid As Short = 5030
    Public Const palErrChargenNotValid As Short = 5031

    Public Const palErrMengeNotValid As Short = 5032
    Public Const palErrSerienNrNotValid As Short = 5033

    Public Const palErrMengeLessZeroNotValid As Short = 5037

    Public Const palErrObjectRequired As Short = 5000
    Public Const palErrPruefzifferCalc As Short = 5035

    Public Const palErrValueInvalid As Short = 5011
    Public Const palErrReadOnlyProperty As Short = 5040

    Public Const Err_MischPalettenNichtInitialisiert As Short = 5209
    Public Const palErrMischPalettenNichtZulaessig As Short = 5210
    Public Const palErrInvalidMischPaletten As Short = 5211
    Public Const palErrEmptyPalette As Short = 5212
    Public Const palErrInitAddress As Short = 5215
    Public Const palErrArtikelpositionNichtGefungen As Short = 5216

    Public Const palErrTableNotExist As Short = 1204

    Public Const Err_ZiellagerplatzNotValid As Short = 5005 'nur weil es sich um einen Pflichtwert handelt
    Public Const Err_HerkunftslagerplatzNotValid As Short = 5006 'nur weil es sich um einen Pflichtwert handelt
    Public Const Err_LagerplatzBuchung As Short = 5404


#End Region '/ Err

#Region " belnetor-DB (PDB) "

    ''' <summary>
    ''' NVE layout values: 18 characters in all, plus start positions and a length for cutting out
    ''' parts, e.g. a company-number cut of five characters starting at 4 spans characters 4 to 8
    ''' when counting from 0.
    ''' </summary>
    Public Const NVE_LENGTH As Integer = 18
    Public Const NVE_START_POS_LANDESCODE As Integer = 2
    Public Const NVE_START_POS_BETRIEBSNUMMER As Integer = 4
    Public Const NVE_LEN_BETRIEBSNUMMER As Integer = 5

    Public Const KOMBELEG_VERURSACHER_TYP_VK As String = "VK"
    Public Const KOMBELEG_VERURSACHER_TYP_KOM As String = "KOM"

    Public Const PROD_KEINE_RUECKMELDUNG As Short = 0 'durch lieferung zugang erzeugt
    Public Const PROD_RUECKMELDUNG As Short = 1 ' durch rückmeldung erzeugt
    Public Const PROD_RUECKMELDUNG_GESAMT_OHNE_UNTERBAUGR As Short = 2
    Public Const PROD_RUECKMELDUNG_GESAMT_MIT_UNTERBAUGR As Short = 3

    ''' <summary>
    ''' Table names kept as plain strings; nothing in this class checks that the tables exist.
    ''' </summary>
    Public Const TABLE_TRANSPORTEINHEITEN As String = "abaTransporteinheiten"
    Public Const TBL_PAL_SPERRGR As String = "abaPalettenSperrgruende"
    Public Const TBL_PAL_SONDERFR As String = "abaPalettenSonderfreigaben"

#End Region

#Region "PPS"
    Public Const Err_PPSRueckmeldung As Integer = 5004
#End Region

#Region "Constants für Palettenmanager"
    ''' <summary>
    ''' Declared Integer unlike most ids above; the error and the message constant for the missing
    ''' active charge share the value 1216.
    ''' </summary>
    Public Const ERR_ActiveCharge_Nicht_Gefunden As Integer = 1216
    Public Const NLS_ActiveCharge_Nicht_Gefunden As Integer = 1216
    Public Const NLS_PPS_ARTIKEL_MISMATCH As Integer = 1217
    Public Const NLS_ZIELLAGER_UNGUELTIG As Integer = 1218
#End Region

    ''' <summary>
    ''' Builds the resource name by putting "str" in front of the id, e.g. 1001 looks up str1001;
    ''' ResourceManager.GetString returns Nothing when no resource has that name, so callers must
    ''' allow for a missing text.
    ''' </summary>
    Public Shared Function LoadResString(ByVal nId As Integer) As String
        Return My.Resources.ResourceManager.GetString("str" & CStr(nId))
    End Function

    ''' <summary>
    ''' True when the DebugDll setting of the shared configuration contains the lower-case text abf;
    ''' String.IndexOf with a string argument is case-sensitive, so a setting holding only
    ''' upper-case letters gives False.
    ''' </summary>
    Public Shared ReadOnly Property DebugDLL(Optional ByVal olaPp As String = "ABF") As Boolean
        Get
            Return ConfigurationService.CommonSettings.DebugDll.IndexOf("abf") > -1
        End Get
    End Property


End Class
