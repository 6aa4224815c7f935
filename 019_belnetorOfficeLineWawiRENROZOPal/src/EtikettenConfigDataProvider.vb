' Reads and writes the pallet-label settings of one article variant, held in an EtikettenConfig,
' at article level and as per-account overrides. GetConfig fills a new config in a fixed order,
' and each stage overwrites the one before: values of a template article named by a mandant
' property, the article and variant row, the article's carrier and separator rows, the account row
' chosen by RefreshConfigKonto with its carriers, and optionally terminal-server client
' properties. The account readers apply only non-NULL columns, so an account row overrides the
' article field by field. SaveConfigKonto and SaveConfigArtikel write the scalar settings, then
' delete carrier rows the config no longer holds and upsert the rest.
Imports belnetor.OfficeLine.Integration
Imports belnetor.OfficeLine.Integration.Paletten
Imports belnetor.OfficeLine.Wawi.RENROZO.Basic
Imports ConversionHelper = Renlarex.Core.Tools.ConversionHelper
Imports SqlStrings = Renlarex.Core.Tools.SqlStrings
Imports DateTimeHelper = Renlarex.Core.Tools.DateTimeHelper
Imports Renlarex.Core.Tools.ConversionHelper
Imports Renlarex.Core.Tools.Info
Imports Renlarex.OfficeLine.Data
Imports Renlarex.OfficeLine.Engine

Partial Public Class EtikettenConfigDataProvider

#Region "Import"

    ''' <summary>
    ''' Copies one article and variant row into the config. Columns are read by name, so the
    ''' recordset must contain every column used here, including the variant weight columns that
    ''' ArtikelSelectCommand adds to ELBELORArtikel.*.
    ''' </summary>
    Private Shared Sub Data2ObjectArtikel(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal rs As IGenericRecordset, ByVal mitMandantDefaults As Boolean)
        ' Any missing column or failed conversion propagates unchanged through this Catch to
        ' GetConfig. The config is then left filled only up to the field that failed.
        Try
            config.Mandant = ToInt16(rs("Mandant"))
            config.Artikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
            config.AuspraegungId = ToInt32(rs("AuspraegungId"))
            config.Bezeichnung1 = ConversionHelper.ToString(rs("Bezeichnung1"))
            config.Bezeichnung2 = ConversionHelper.ToString(rs("Bezeichnung2"))
            config.Matchcode = ConversionHelper.ToString(rs("Matchcode"))
            config.Chargenpflicht = ToInt16(rs("Chargenpflicht"))
            config.Nachweispflicht = ToInt16(rs("Nachweispflicht"))
            config.Lagerfuehrung = ToInt16(rs("Lagerfuehrung"))
            '------------------------------------------------------------------------------------------------
            config.PalettenetikettName = ConversionHelper.ToString(rs("USER_PalettenetikettName"))
            config.PalettenetikettDrucker = ConversionHelper.ToString(rs("USER_PalettenetikettDrucker"))
            config.PalettenetikettAnzahl = ToInt32(rs("USER_PalettenetikettAnzahl"))
            config.PalettenetikettName2 = ConversionHelper.ToString(rs("USER_PalettenetikettName2"))
            config.PalettenetikettDrucker2 = ConversionHelper.ToString(rs("USER_PalettenetikettDrucker2"))
            config.PalettenetikettAnzahl2 = ToInt32(rs("USER_PalettenetikettAnzahl2"))
            '------------------------------------------------------------------------------------------------
            If Not IsNullOrEmpty(rs("USER_PalettenetikettNameVk")) Then
                config.PalettenetikettNameVk = ConversionHelper.ToString(rs("USER_PalettenetikettNameVk"))
            Else
                config.PalettenetikettNameVk = config.PalettenetikettName
            End If
            If Not IsNullOrEmpty(rs("USER_PalettenetikettDruckerVk")) Then
                config.PalettenetikettDruckerVk = ConversionHelper.ToString(rs("USER_PalettenetikettDruckerVk"))
            Else
                config.PalettenetikettDruckerVk = config.PalettenetikettDrucker
            End If
            ' A missing Vk count copies the primary count. For example, USER_PalettenetikettAnzahl
            ' = 2 with USER_PalettenetikettAnzahlVk NULL gives PalettenetikettAnzahlVk = 2.
            ' SaveConfigArtikel writes the copied value back, so after a save the fallback is
            ' stored explicitly in the Vk column.
            If Not IsNullOrEmpty(rs("USER_PalettenetikettAnzahlVk")) Then
                config.PalettenetikettAnzahlVk = ToInt32(rs("USER_PalettenetikettAnzahlVk"))
            Else
                config.PalettenetikettAnzahlVk = config.PalettenetikettAnzahl
            End If
            '------------------------------------------------------------------------------------------------
            config.VaterPalettenEtikettName = ConversionHelper.ToString(rs("USER_VaterpalettenEtikettBericht"))
            config.VaterPalettenEtikettDrucker = ConversionHelper.ToString(rs("USER_VaterpalettenEtikettDrucker"))
            config.VaterPalettenEtikettAnzahl = ToInt32(rs("USER_VaterpalettenEtikettAnzahl"))
            config.VaterPalettenEtikettLadungstraegerKz = ConversionHelper.ToString(rs("USER_VaterpalettenEtikettLadungstraeger"))
            ' Mandant defaults are applied only when the caller asks for them. The six-argument
            ' GetConfig passes its flag through, while the five-argument overload and
            ' ReadConfigKonto pass False. With False, an empty name, printer or count stays as
            ' read and VaterPalettenEtikettMitVorschau is not touched.
            If mitMandantDefaults Then
                If String.IsNullOrEmpty(config.VaterPalettenEtikettName) Then
                    config.VaterPalettenEtikettName = ConversionHelper.ToString(man.PropertyManager.GetValue(250203955))
                End If
                If String.IsNullOrEmpty(config.VaterPalettenEtikettDrucker) Then
                    config.VaterPalettenEtikettDrucker = ConversionHelper.ToString(man.PropertyManager.GetValue(250203954))
                End If
                ' A count of zero or below is treated as unset and replaced by the mandant
                ' property, read as Int16; a positive article count always wins. Example: the
                ' article stores 0 and the property holds 3, so three father-pallet labels are
                ' configured.
                If config.VaterPalettenEtikettAnzahl <= 0 Then
                    config.VaterPalettenEtikettAnzahl = ToInt16(man.PropertyManager.GetValue(250203956))
                End If
                ' Unlike the three values above, the preview flag is taken from the mandant
                ' property without any check. With defaults enabled it therefore always comes from
                ' the mandant and never from the article row.
                config.VaterPalettenEtikettMitVorschau = ToBoolean(man.PropertyManager.GetValue(250203957))
            End If
            '------------------------------------------------------------------------------------------------
            config.EANPalette = ConversionHelper.ToString(rs("USER_EANPalette"))
            config.EANUnterVP = ConversionHelper.ToString(rs("USER_EANUnterVP"))
            config.EANHandelseinheit = ConversionHelper.ToString(rs("USER_EANHandelseinheit"))
            config.NVENummernkreis = ConversionHelper.ToString(rs("USER_NVENummernkreis"))
            '------------------------------------------------------------------------------------------------
            config.MengeVKUmrechnung = ToDecimal(rs("UmrechnungsfaktorVK"))
            config.MengeVPUmrechnung = ToDecimal(rs("UmrechnungsfaktorVPVK"))
            config.MengeLagerUmrechnung = ToDecimal(rs("UmrechnungsfaktorLME"))
            config.MengeBasisNKS = ToInt16(rs("DezimalstellenBasis"))
            config.MengeVKNKS = ToInt16(rs("DezimalstellenVK"))
            config.MengeVPNKS = ToInt16(rs("DezimalstellenVK"))
            config.MengeLagerNKS = ToInt16(rs("DezimalstellenLager"))
            config.MengeBasisEinheit = ConversionHelper.ToString(rs("Basismengeneinheit"))
            config.MengeVKEinheit = ConversionHelper.ToString(rs("Verkaufsmengeneinheit"))
            config.MengeVPEinheit = ConversionHelper.ToString(rs("VerpackungseinheitVK"))
            config.MengeLagerEinheit = ConversionHelper.ToString(rs("Lagermengeneinheit"))
            '------------------------------------------------------------------------------------------------
            config.VPVKUmrechnung = ToDecimal(rs("USER_VPVKUmrechnung"))
            config.UmrechnungPaletteVerbraucherVP = ToDecimal(rs("USER_UmrechnungPaletteVerbraucherVP"))
            config.CUinVKME = ToDecimal(rs("USER_CUinVKME"))
            config.UmrechnungHandelseinheit = ToDecimal(rs("USER_UmrechnungHandelseinheit"))
            config.UmrechnungVerbrauchereinheit = ToDouble(rs("USER_UmrechnungVerbrauchereinheit"))
            config.PaletteMengeIstAenderbar = ToBoolean(rs("USER_PaletteMengeIstAenderbar"))
            '------------------------------------------------------------------------------------------------
            config.StckLage = ToInt16(rs("USER_StckLage"))
            config.Lagen = ToInt16(rs("USER_Lagen"))
            config.LageHoehe = ToDecimal(rs("USER_LageHoehe"))
            config.GewichtBasisNetto = ToDecimal(rs("USER_GewichtBasisNetto"))
            config.GewichtBasisBrutto = ToDecimal(rs("USER_GewichtBasisBrutto"))
            config.GewichtLMENetto = ToDecimal(rs("USER_GewichtLMENetto"))
            config.GewichtLMEBrutto = ToDecimal(rs("USER_GewichtLMEBrutto"))
            config.GewichtVKNetto = ToDecimal(rs("USER_GewichtVKNetto"))
            config.GewichtVKBrutto = ToDecimal(rs("USER_GewichtVKBrutto"))
            config.GewichtVPNetto = ToDecimal(rs("USER_GewichtVPNetto"))
            config.GewichtVPBrutto = ToDecimal(rs("USER_GewichtVPBrutto"))
            '------------------------------------------------------------------------------------------------
            config.ChargennummerRegel = ToInt32(rs("USER_ChargennummerRegel"))
            config.ChargennummerPraefix = ConversionHelper.ToString(rs("USER_ChargennummerPraefix"))
            config.ChargennummerSuffix = ConversionHelper.ToString(rs("USER_ChargennummerSuffix"))
            config.ChargenSonderregel = ConversionHelper.ToString(rs("USER_ChargenSonderregel"))
            config.ChargennummerManuelleEingabe = ToInt16(rs("USER_ChargennummerManuelleEingabe"))
            config.PalettenetikettMitChargendialog = ToBoolean(rs("USER_PalettenetikettMitChargendialog"))
            config.ChargeSofortFreigeben = ToBoolean(rs("USER_ChargeSofortFreigeben"))
            config.ChargenwechselWEFortsetzen = ToBoolean(rs("USER_ChargenwechselWEFortsetzen"))
            config.ChargenProbeJePalette = ToInt32(rs("USER_ChargenProbeJePalette"))
            config.ChargenProbeJePaletteWdhTyp = ConversionHelper.ToString(rs("USER_ChargenProbeJePaletteWdhTyp"))
            config.ProbenetikettDrucker = ConversionHelper.ToString(rs("USER_ProbenetikettDrucker"))
            config.ProbenetikettBericht = ConversionHelper.ToString(rs("USER_ProbenetikettBericht"))
            ' NULL is mapped to -1 instead of being converted, so an unset count stays distinct
            ' from a stored 0. Both SaveConfigArtikel and SaveConfigKonto2 turn -1 back into NULL.
            ' Example: NULL gives -1, 0 gives 0 and 2 gives 2.
            If rs.GetValue("USER_ProbenetikettAnzahl") Is DBNull.Value Then
                config.ProbenetikettAnzahl = -1
            Else
                config.ProbenetikettAnzahl = ToInt16(rs("USER_ProbenetikettAnzahl"))
            End If
            config.ChargenwechselNachZeit = ToDecimal(rs("USER_ChargenwechselNachZeit"))
            config.ChargenwechselNachZeitME = ConversionHelper.ToString(rs("USER_ChargenwechselNachZeitME"))
            config.ChargenwechselNachMenge = ToDecimal(rs("USER_ChargenwechselNachMenge"))
            config.ChargenwechselNachDatumswechsel = ToInt16(rs("USER_ChargenwechselNachDatumswechsel"))
            config.ChargenwechselNachSchicht = ToInt16(rs("USER_ChargenwechselNachSchicht"))
            config.ChargenwechselJeFertigungsauftrag = ToInt16(rs("USER_ChargenwechselJeFertigungsauftrag"))
            config.ChargenwechselNachMengeDiff = ToDecimal(rs("USER_ChargenwechselNachMengeDiff"))
            '------------------------------------------------------------------------------------------------
            config.MHD = ToInt32(rs("USER_MHD"))
            config.MHDME = ConversionHelper.ToString(rs("USER_MHDME"))
            config.MHDmax = ToInt32(rs("USER_MHDmax"))
            config.MHDaufTagImMonat = ToInt16(rs("USER_MHDaufTagImMonat"))
            config.MHDaufWochentag = ToInt16(rs("USER_MHDaufWochentag"))
            config.MHDSonderregel = ConversionHelper.ToString(rs("USER_MHDSonderregel"))
            config.FAChargeOhneMHDWechsel = ToBoolean(rs("USER_FAChargeOhneMHDWechsel"))
            config.MHDManuelleEingabe = ToInt16(rs("USER_MHDManuelleEingabe"))
            config.IstScannerMHDAutovergabe = ToBoolean(rs("USER_IstScannerMHDAutovergabe"))
            config.IstChargeOhneMHD = ToBoolean(rs("USER_IstChargeOhneMHD"))
            config.MHDVorlageDatum = ToDateTime(rs("USER_MHDVorlage"))
            '------------------------------------------------------------------------------------------------
            config.VerweildauerModus = ToInt16(rs("USER_VerweildauerModus"))
            config.VerweildauerHersteller = ToInt32(rs("USER_VerweildauerHersteller"))
            config.VerweildauerZentrallager = ToInt32(rs("USER_VerweildauerZentrallager"))
            config.VerweildauerVerkaufsstelle = ToInt32(rs("USER_VerweildauerVerkaufsstelle"))
            config.VerweildauerEndverbraucher = ToInt32(rs("USER_VerweildauerEndverbraucher"))
            '------------------------------------------------------------------------------------------------
            config.MehrproduktionZulaessig = ToBoolean(rs("USER_MehrproduktionZulaessig"))
            config.VerbraucherEinheitME = ConversionHelper.ToString(rs("USER_VerbraucherEinheitME"))
            config.PreisHandelseinheit1 = ToDecimal(rs("USER_PreisHandelseinheit1"))
            ' MengeartHandelseinheit records NULL with a -1 sentinel plus a Defined flag.
            ' SaveConfigArtikel tests the sentinel and SaveConfigKonto tests the flag, so both
            ' must be set together as done here. Example: NULL gives -1 and False; 4 gives 4 and
            ' True.
            If IsDBNull(rs("USER_MengeartHandelseinheit")) Then
                config.MengeartHandelseinheit = -1
                config.MengeArtHandelseinheitDefined = False
            Else
                config.MengeartHandelseinheit = ToInt16(rs("USER_MengeartHandelseinheit"))
                config.MengeArtHandelseinheitDefined = True
            End If
            If IsDBNull(rs("USER_MengeartVerbrauchereinheit")) Then
                config.MengeartVerbrauchereinheit = -1
                config.MengeArtVerbrauchereinheitDefined = False
            Else
                config.MengeartVerbrauchereinheit = ToInt16(rs("USER_MengeartVerbrauchereinheit"))
                config.MengeArtVerbrauchereinheitDefined = True
            End If
            config.HandelseinheitME = ConversionHelper.ToString(rs("USER_HandelseinheitME"))
            ' SaveConfigKonto writes NULL for a PickPlatzID of 0 or below, while SaveConfigArtikel
            ' stores the number as it is.
            config.PickPlatzID = ToInt32(rs("USER_PickPlatzID"))
            config.IstPalettenArtikel = ToBoolean(rs("USER_IstPalettenArtikel"))
            config.IstMengenAufteilungManuell = ToBoolean(rs("USER_PalAssiAufteilungMengeManuell"))
            config.PAO = ToInt32(rs("USER_PAO"))
            config.PAOHinweis = ConversionHelper.ToString(rs("USER_PAOHinweis"))
            config.PAOME = ConversionHelper.ToString(rs("USER_PAOME"))
            config.DruckModusAnalysezertifikat = ToInt32(rs("USER_DruckAnalysezertifikat"))
            config.MitChargenAnalysenEK = ToBoolean(rs("USER_MitChargenAnalysenEK"))
            config.MitChargenAnalysenVK = ToBoolean(rs("USER_MitChargenAnalysenVK"))
            '------------------------------------------------------------------------------------------------
            config.MitQSPruefung = ToBoolean(rs("USER_MitQSPruefung"))
            config.QSPruefungSperrgrund = ConversionHelper.ToString(rs("USER_QSPruefungSperrgrund"))
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Applies one row of the article carrier table. Typ is read before the empty-code check, so
    ''' that column must exist even for skipped rows. Palette rows set the single carrier, separator
    ''' rows accumulate in config.Lagentrenner, and any other Typ is ignored.
    ''' </summary>
    Private Shared Sub data2ObjectArtikelLadungstraeger(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal rs As IGenericRecordset)
        Dim lt As ILadungstraeger
        Dim kz As String = ConversionHelper.ToString(rs("Ladungstraeger"))
        Dim typ As PalettenEnum.Ladungstraegertyp = ToInt16(rs("Typ"))
        ' A row without a carrier code leaves the config untouched, and the separator collection
        ' is not even created for it.
        If String.IsNullOrEmpty(kz) Then Exit Sub
        Try
            ' The collection is created lazily because the separator branch below calls
            ' ContainsLagentrenner and Item on it.
            If config.Lagentrenner Is Nothing Then
                config.Lagentrenner = New LadungstraegerCollection
            End If
            If typ = PalettenEnum.Ladungstraegertyp.Paletten Then
                ' The carrier is looked up by code, and if the lookup returns Nothing then
                ' config.Ladungstraeger becomes Nothing. With several Palette rows the last one
                ' read wins. Because the query orders by Typ and Ladungstraeger, that is the row
                ' with the highest code.
                lt = LadungstraegerDataProvider.GetLadungstraeger(man, kz)
                If Not lt Is Nothing Then
                    lt.AnzahlFaktor = ToInt32(rs("AnzahlFaktor"))
                End If
                config.Ladungstraeger = lt
            ElseIf typ = PalettenEnum.Ladungstraegertyp.Lagentrenner Then
                ' A separator code that appears twice is not added again; its AnzahlFaktor is
                ' increased instead. Example: rows for one code with factors 2 and 3 leave one
                ' entry with factor 5. The Anzahl and Berechnungsart of the second row are not
                ' used.
                If config.Lagentrenner.ContainsLagentrenner(kz) Then
                    Dim lt2 As ILadungstraeger = config.Lagentrenner.Item(kz)
                    lt2.AnzahlFaktor += ToInt32(rs("AnzahlFaktor"))
                Else
                    Dim lagenAnzahl As Integer = 1
                    ' Anzahl is optional. When rs.Contains reports no such field, each separator
                    ' is added with a layer count of 1.
                    If rs.Contains("Anzahl") Then
                        lagenAnzahl = ToInt32(rs("Anzahl"))
                    End If
                    ' Berechnungsart is read as Int16 and cast to
                    ' PalettenEnum.LadungstraegerBerechnungsart. AddLagentrenner then receives the
                    ' mandant, code, layer count, factor and that mode.
                    config.Lagentrenner.AddLagentrenner(man, kz, lagenAnzahl, ToInt32(rs("AnzahlFaktor")), CType(ToInt16(rs("Berechnungsart")), PalettenEnum.LadungstraegerBerechnungsart))
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Overlays one account row onto a config already filled from the article. Kto is always taken,
    ''' but every other column only when it is not NULL, so a NULL account column keeps the article
    ''' value. Setting a label name, printer or count also overwrites its Vk counterpart. Each
    ''' quantity column found sets MengenDirty, so SaveConfigKonto later writes the quantity block.
    ''' </summary>
    Private Shared Sub data2ObjectKonto(ByVal config As EtikettenConfig, ByVal rs As IGenericRecordset)
        config.Kto = ConversionHelper.ToString(rs("Kto"))
        ' Example: the article gives PalettenetikettName "A" and PalettenetikettNameVk "B". An
        ' account row with name "K" sets both to "K", so the article's separate Vk label is
        ' dropped.
        If Not rs.IsDBNull("PalettenetikettName") Then
            config.PalettenetikettName = ConversionHelper.ToString(rs("PalettenetikettName"))
            config.PalettenetikettNameVk = config.PalettenetikettName
        End If
        If Not rs.IsDBNull("PalettenetikettDrucker") Then
            config.PalettenetikettDrucker = ConversionHelper.ToString(rs("PalettenetikettDrucker"))
            config.PalettenetikettDruckerVk = config.PalettenetikettDrucker
        End If
        If Not rs.IsDBNull("PalettenetikettAnzahl") Then
            config.PalettenetikettAnzahl = ToInt32(rs("PalettenetikettAnzahl"))
            config.PalettenetikettAnzahlVk = config.PalettenetikettAnzahl
        End If
        If Not rs.IsDBNull("EANUnterVP") Then
            config.EANUnterVP = ConversionHelper.ToString(rs("EANUnterVP"))
        End If
        If Not rs.IsDBNull("EANHandelseinheit") Then
            config.EANHandelseinheit = ConversionHelper.ToString(rs("EANHandelseinheit"))
        End If
        If Not rs.IsDBNull("EANPalette") Then
            config.EANPalette = ConversionHelper.ToString(rs("EANPalette"))
        End If
        If Not rs.IsDBNull("NVENummernkreis") Then
            config.NVENummernkreis = ConversionHelper.ToString(rs("NVENummernkreis"))
        End If
        ' A NULL here leaves both the value and its Defined flag as the article set them.
        ' MengenDirty is set for this and each following quantity column, but not for
        ' MehrproduktionZulaessig, PickPlatzID and PreisHandelseinheit1 further down.
        If Not rs.IsDBNull("MengeartHandelseinheit") Then
            config.MengeartHandelseinheit = ToInt16(rs("MengeartHandelseinheit"))
            config.MengeArtHandelseinheitDefined = True
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("HandelseinheitME") Then
            config.HandelseinheitME = ConversionHelper.ToString(rs("HandelseinheitME"))
            config.MengenDirty = True
        End If
        If Not IsDBNull(rs("MengeartVerbrauchereinheit")) Then
            config.MengeartVerbrauchereinheit = ToInt16(rs("MengeartVerbrauchereinheit"))
            config.MengeArtVerbrauchereinheitDefined = True
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("VerbrauchereinheitME") Then
            config.VerbraucherEinheitME = ConversionHelper.ToString(rs("VerbrauchereinheitME"))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("VPVKUmrechnung") Then
            config.VPVKUmrechnung = ToDecimal(rs("VPVKUmrechnung"))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("UmrechnungPaletteVerbraucherVP") Then
            config.UmrechnungPaletteVerbraucherVP = ToDecimal(rs("UmrechnungPaletteVerbraucherVP"))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("CUinVKME") Then
            config.CUinVKME = ToDecimal(rs("CUinVKME"))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("UmrechnungHandelseinheit") Then
            config.UmrechnungHandelseinheit = ToDecimal(rs("UmrechnungHandelseinheit"))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("UmrechnungVerbrauchereinheit") Then
            config.UmrechnungVerbrauchereinheit = CDbl(ToDecimal(rs("UmrechnungVerbrauchereinheit")))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("StckLage") Then
            config.StckLage = ToInt16(rs("StckLage"))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("Lagen") Then
            config.Lagen = ToInt16(rs("Lagen"))
            config.MengenDirty = True
        End If
        If Not rs.IsDBNull("MehrproduktionZulaessig") Then
            config.MehrproduktionZulaessig = ToBoolean(rs("MehrproduktionZulaessig"))
        End If
        If Not rs.IsDBNull("PickPlatzID") Then
            config.PickPlatzID = ToInt32(rs("PickPlatzID"))
        End If
        If Not rs.IsDBNull("PreisHandelseinheit1") Then
            config.PreisHandelseinheit1 = ToDecimal(rs("PreisHandelseinheit1"))
        End If
        ' The remaining account columns are handled by data2ObjectKonto2 with the same
        ' NULL-skipping rule, so the two methods together cover one row. RefreshConfigKonto and
        ' ReadConfigKonto reach that second half only through this call.
        data2ObjectKonto2(config, rs)
    End Sub
    ''' <summary>
    ''' This is the second half of the account overlay, called only from data2ObjectKonto on the
    ''' same recordset position. Every column is applied only when it is not NULL, with
    ''' ProbenetikettAnzahl as the one exception.
    ''' </summary>
    Private Shared Sub data2ObjectKonto2(ByVal config As EtikettenConfig, ByVal rs As IGenericRecordset)
        Try
            If Not rs.IsDBNull("ProbenetikettDrucker") Then
                config.ProbenetikettDrucker = ConversionHelper.ToString(rs("ProbenetikettDrucker"))
            End If
            If Not rs.IsDBNull("ProbenetikettBericht") Then
                config.ProbenetikettBericht = ConversionHelper.ToString(rs("ProbenetikettBericht"))
            End If
            ' Unlike the other columns, a NULL here is not skipped: it resets ProbenetikettAnzahl
            ' to -1 and discards the count read from the article. Example: article count 3 and
            ' account column NULL give -1, which SaveConfigKonto2 stores as NULL again.
            If rs.GetValue("ProbenetikettAnzahl") Is DBNull.Value Then
                config.ProbenetikettAnzahl = -1
            Else
                config.ProbenetikettAnzahl = ToInt16(rs("ProbenetikettAnzahl"))
            End If
            If Not rs.IsDBNull("ChargennummerRegel") Then
                config.ChargennummerRegel = ToInt32(rs("ChargennummerRegel"))
            End If
            If Not rs.IsDBNull("ChargennummerPraefix") Then
                config.ChargennummerPraefix = ConversionHelper.ToString(rs("ChargennummerPraefix"))
            End If
            If Not rs.IsDBNull("ChargennummerSuffix") Then
                config.ChargennummerSuffix = ConversionHelper.ToString(rs("ChargennummerSuffix"))
            End If
            If Not rs.IsDBNull("ChargenSonderregel") Then
                config.ChargenSonderregel = ConversionHelper.ToString(rs("ChargenSonderregel"))
            End If
            If Not rs.IsDBNull("ChargennummerManuelleEingabe") Then
                config.ChargennummerManuelleEingabe = ToInt16(rs("ChargennummerManuelleEingabe"))
            End If
            If Not rs.IsDBNull("ChargenwechselNachZeit") Then
                config.ChargenwechselNachZeit = ToDecimal(rs("ChargenwechselNachZeit"))
            End If
            If Not rs.IsDBNull("ChargenwechselNachZeitME") Then
                config.ChargenwechselNachZeitME = ConversionHelper.ToString(rs("ChargenwechselNachZeitME"))
            End If
            If Not rs.IsDBNull("ChargenwechselNachMenge") Then
                config.ChargenwechselNachMenge = ToDecimal(rs("ChargenwechselNachMenge"))
            End If
            If Not rs.IsDBNull("ChargenwechselNachDatumswechsel") Then
                config.ChargenwechselNachDatumswechsel = ToInt16(rs("ChargenwechselNachDatumswechsel"))
            End If
            If Not rs.IsDBNull("ChargenwechselNachSchicht") Then
                config.ChargenwechselNachSchicht = ToInt16(rs("ChargenwechselNachSchicht"))
            End If
            If Not rs.IsDBNull("ChargenwechselJeFertigungsauftrag") Then
                config.ChargenwechselJeFertigungsauftrag = ToInt16(rs("ChargenwechselJeFertigungsauftrag"))
            End If
            If Not rs.IsDBNull("ChargenwechselNachMengeDiff") Then
                config.ChargenwechselNachMengeDiff = ToDecimal(rs("ChargenwechselNachMengeDiff"))
            End If
            ' SaveConfigKonto2 saves 0 as NULL for these numbers, so an account row never holds a
            ' zero override. On reading, the article's MHD, MHDmax and day values stay in place
            ' wherever the account stored zero.
            If Not rs.IsDBNull("MHD") Then
                config.MHD = ToInt32(rs("MHD"))
            End If
            If Not rs.IsDBNull("MHDME") Then
                config.MHDME = ConversionHelper.ToString(rs("MHDME"))
            End If
            If Not rs.IsDBNull("MHDmax") Then
                config.MHDmax = ToInt32(rs("MHDmax"))
            End If
            If Not rs.IsDBNull("MHDaufTagImMonat") Then
                config.MHDaufTagImMonat = ToInt16(rs("MHDaufTagImMonat"))
            End If
            If Not rs.IsDBNull("MHDaufWochentag") Then
                config.MHDaufWochentag = ToInt16(rs("MHDaufWochentag"))
            End If
            If Not rs.IsDBNull("MHDSonderregel") Then
                config.MHDSonderregel = ConversionHelper.ToString(rs("MHDSonderregel"))
            End If
            If Not rs.IsDBNull("FAChargeOhneMHDWechsel") Then
                config.FAChargeOhneMHDWechsel = ToBoolean(rs("FAChargeOhneMHDWechsel"))
            End If
            If Not rs.IsDBNull("MHDManuelleEingabe") Then
                config.MHDManuelleEingabe = ToInt16(rs("MHDManuelleEingabe"))
            End If
            If Not rs.IsDBNull("IstScannerMHDAutovergabe") Then
                config.IstScannerMHDAutovergabe = ToBoolean(rs("IstScannerMHDAutovergabe"))
            End If
            If Not rs.IsDBNull("IstChargeOhneMHD") Then
                config.IstChargeOhneMHD = ToBoolean(rs("IstChargeOhneMHD"))
            End If
            ' At article level, weights are read from the variant columns. An account row may
            ' override each weight, and a NULL keeps the variant weight.
            If Not rs.IsDBNull("GewichtBasisNetto") Then
                config.GewichtBasisNetto = ToDecimal(rs("GewichtBasisNetto"))
            End If
            If Not rs.IsDBNull("GewichtBasisBrutto") Then
                config.GewichtBasisBrutto = ToDecimal(rs("GewichtBasisBrutto"))
            End If
            If Not rs.IsDBNull("GewichtLMENetto") Then
                config.GewichtLMENetto = ToDecimal(rs("GewichtLMENetto"))
            End If
            If Not rs.IsDBNull("GewichtLMEBrutto") Then
                config.GewichtLMEBrutto = ToDecimal(rs("GewichtLMEBrutto"))
            End If
            If Not rs.IsDBNull("GewichtVKNetto") Then
                config.GewichtVKNetto = ToDecimal(rs("GewichtVKNetto"))
            End If
            If Not rs.IsDBNull("GewichtVKBrutto") Then
                config.GewichtVKBrutto = ToDecimal(rs("GewichtVKBrutto"))
            End If
            If Not rs.IsDBNull("GewichtVPNetto") Then
                config.GewichtVPNetto = ToDecimal(rs("GewichtVPNetto"))
            End If
            If Not rs.IsDBNull("GewichtVPBrutto") Then
                config.GewichtVPBrutto = ToDecimal(rs("GewichtVPBrutto"))
            End If
            If Not rs.IsDBNull("VerweildauerHersteller") Then
                config.VerweildauerHersteller = ToInt32(rs("VerweildauerHersteller"))
            End If
            If Not rs.IsDBNull("VerweildauerZentrallager") Then
                config.VerweildauerZentrallager = ToInt32(rs("VerweildauerZentrallager"))
            End If
            If Not rs.IsDBNull("VerweildauerVerkaufsstelle") Then
                config.VerweildauerVerkaufsstelle = ToInt32(rs("VerweildauerVerkaufsstelle"))
            End If
            If Not rs.IsDBNull("VerweildauerEndverbraucher") Then
                config.VerweildauerEndverbraucher = ToInt32(rs("VerweildauerEndverbraucher"))
            End If
            ' An account can only switch these two flags on. SaveConfigKonto2 writes False as
            ' NULL, and NULL is skipped on reading, so an account saved with False reads back with
            ' the article value. Example: article True and account False reread as True.
            If Not rs.IsDBNull("PalettenetikettMitChargendialog") Then
                config.PalettenetikettMitChargendialog = ToBoolean(rs("PalettenetikettMitChargendialog"))
            End If
            If Not rs.IsDBNull("PaletteMengeIstAenderbar") Then
                config.PaletteMengeIstAenderbar = ToBoolean(rs("PaletteMengeIstAenderbar"))
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Applies one row of abaPalEtikettenConfigLadungstraeger in the same way as the article
    ''' variant, with two differences. The separator collection is created before Typ is read. A row
    ''' with an empty code is not skipped but looked up or added under that code.
    ''' </summary>
    Private Shared Sub data2ObjectKontoLadungstraeger(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal rs As IGenericRecordset)
        Dim lt As ILadungstraeger
        Try
            If config.Lagentrenner Is Nothing Then
                config.Lagentrenner = New LadungstraegerCollection
            End If
            Dim typ As PalettenEnum.Ladungstraegertyp = ToInt16(rs("Typ"))
            Dim kz As String = ConversionHelper.ToString(rs("Ladungstraeger"))
            If typ = PalettenEnum.Ladungstraegertyp.Paletten Then
                lt = LadungstraegerDataProvider.GetLadungstraeger(man, kz)
                If Not lt Is Nothing Then
                    lt.AnzahlFaktor = ToInt32(rs("AnzahlFaktor"))
                End If
                config.Ladungstraeger = lt
            ElseIf typ = PalettenEnum.Ladungstraegertyp.Lagentrenner Then
                If config.Lagentrenner.ContainsLagentrenner(kz) Then
                    Dim lt2 As ILadungstraeger = config.Lagentrenner.Item(kz)
                    lt2.AnzahlFaktor += ToInt32(rs("AnzahlFaktor"))
                Else
                    Dim lagenAnzahl As Integer = 1
                    If rs.Contains("Anzahl") Then
                        lagenAnzahl = ToInt32(rs("Anzahl"))
                    End If
                    config.Lagentrenner.AddLagentrenner(man, kz, lagenAnzahl, ToInt32(rs("AnzahlFaktor")), CType(ToInt16(rs("Berechnungsart")), PalettenEnum.LadungstraegerBerechnungsart))
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Seeds the config with the label name, printer and count of a template article whose number
    ''' comes from a mandant property. An empty property means no query is run. The article number
    ''' enters the SQL text through SqlStrings.ToSqlString rather than as a parameter.
    ''' </summary>
    Private Shared Sub initVorlageArtikelProperties(ByVal man As Mandant, ByVal config As EtikettenConfig)
        Dim artnr As String = ConversionHelper.ToString(man.PropertyManager.GetValue(250203973, ""))
        If String.IsNullOrEmpty(artnr) Then Exit Sub
        Dim sb As New Text.StringBuilder
        sb.Append("SELECT USER_PalettenetikettName, USER_PalettenetikettDrucker, USER_PalettenetikettAnzahl")
        sb.Append(" FROM ELBELORArtikel")
        sb.AppendFormat(" WHERE Mandant = {0} AND Artikelnummer = {1}", man.Id, SqlStrings.ToSqlString(artnr))
        Using rs As IGenericReader = man.MainDevice.GenericConnection.ExecuteReader(sb.ToString)
            ' Only the first row returned is used; when none matches, the config keeps its
            ' defaults. The reader is closed explicitly and then disposed by the Using block.
            If rs.Read Then
                config.PalettenetikettName = ConversionHelper.ToString(rs("USER_PalettenetikettName"))
                config.PalettenetikettDrucker = ConversionHelper.ToString(rs("USER_PalettenetikettDrucker"))
                config.PalettenetikettAnzahl = ToInt32(rs("USER_PalettenetikettAnzahl"))
            End If
            rs.Close()
        End Using
    End Sub
    ''' <summary>
    ''' Builds a config that starts from the account row instead of the article, and returns Nothing
    ''' when abaPalEtikettenConfig has no matching row. A specific kto also matches the '*' row.
    ''' Only descriptive and unit fields are copied from the article config, so label, charge and
    ''' MHD settings that the account row leaves NULL stay at EtikettenConfig defaults, not article
    ''' values.
    ''' </summary>
    Public Shared Function ReadConfigKonto(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal kto As String) As EtikettenConfig
        Dim result As EtikettenConfig = Nothing
        Dim sql As String
        Dim rs As IGenericRecordset = Nothing
        Try
            sql = ConfigKontoSelectCommand(man, artikelnummer, auspraegungId, kto).DynamicSql
            rs = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString, True)
            ' BOF and EOF are both true only for an empty recordset, which is the no-row case.
            If rs.BOF And rs.EOF Then
                Return result
            End If
            result = New EtikettenConfig
            result.Mandant = ToInt16(rs("Mandant"))
            result.Artikelnummer = ConversionHelper.ToString(rs("Artikelnummer"))
            result.AuspraegungId = ToInt32(rs("AuspraegungId"))
            data2ObjectKonto(result, rs)
            ' GetConfig is called with an empty kto, so the article config it returns already has
            ' the '*' account row overlaid, without mandant defaults or client settings. It runs
            ' its own queries, including the carrier rows, although only the fields below are
            ' taken over.
            Dim config As EtikettenConfig = GetConfig(man, artikelnummer, auspraegungId, "", False, False)
            If config Is Nothing = False Then
                result.Bezeichnung1 = config.Bezeichnung1
                result.Bezeichnung2 = config.Bezeichnung2
                result.Matchcode = config.Matchcode
                result.Chargenpflicht = config.Chargenpflicht
                result.Nachweispflicht = config.Nachweispflicht
                result.Lagerfuehrung = config.Lagerfuehrung
                result.VerweildauerModus = config.VerweildauerModus
                result.MengeVKUmrechnung = config.MengeVKUmrechnung
                result.MengeVPUmrechnung = config.MengeVPUmrechnung
                result.MengeLagerUmrechnung = config.MengeLagerUmrechnung
                result.MengeBasisNKS = config.MengeBasisNKS
                result.MengeVKNKS = config.MengeVKNKS
                result.MengeVPNKS = config.MengeVPNKS
                result.MengeLagerNKS = config.MengeLagerNKS
                result.MengeBasisEinheit = config.MengeBasisEinheit
                result.MengeVKEinheit = config.MengeVKEinheit
                result.MengeVPEinheit = config.MengeVPEinheit
                result.MengeLagerEinheit = config.MengeLagerEinheit
                config = Nothing
            End If
            ' Carriers are then read from the account carrier table for result.Kto, which
            ' data2ObjectKonto set from the row found. If a specific kto fell back to the '*' row,
            ' that value is '*', so the '*' carriers are loaded.
            If result.Lagentrenner Is Nothing Then
                result.Lagentrenner = New LadungstraegerCollection
            End If
            RefreshConfigKontoLadungstreager(man, result, result.Kto)
            Return result
        Catch ex As Exception
            Throw
        Finally
            ' The recordset is released here on every path, including the early Nothing return and
            ' a rethrown error.
            Tools.DisposeRecordset(rs)
        End Try
    End Function
    ''' <summary>
    ''' This overload never applies mandant defaults; it forwards mitClientEinstellungen unchanged.
    ''' </summary>
    Public Shared Function GetConfig(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal kto As String, ByVal mitClientEinstellungen As Boolean) As EtikettenConfig
        Return GetConfig(man, artikelnummer, auspraegungId, kto, False, mitClientEinstellungen)
    End Function
    ''' <summary>
    ''' Always returns a new config, never Nothing, even for an unknown article. The kto argument
    ''' selects the account row: an account number prefers that account's row over the '*' row, and
    ''' an empty value uses only the '*' row. Terminal-server properties are applied last, and only
    ''' when mitClientEinstellungen is set.
    ''' </summary>
    Public Shared Function GetConfig(ByVal man As Mandant, ByVal artikelnummer As String, ByVal auspraegungId As Integer, ByVal kto As String, ByVal mitMandantDefaults As Boolean, ByVal mitClientEinstellungen As Boolean) As EtikettenConfig
        Dim sql As String = ""
        Dim rs As IGenericRecordset = Nothing
        Dim result As New EtikettenConfig
        Try
            ' The template comes first so that the article row read next overwrites it field by
            ' field.
            initVorlageArtikelProperties(man, result)
            sql = ArtikelSelectCommand(man, artikelnummer, auspraegungId).DynamicSql
            rs = man.MainDevice.GenericConnection.OpenRecordset(sql, True)
            ' The article row is mapped only when the recordset is not empty; otherwise the config
            ' keeps the template values and defaults.
            If Not (rs.EOF And rs.BOF) Then
                Data2ObjectArtikel(man, result, rs, mitMandantDefaults)
            End If
            ' The article recordset is released before the variable is reused for the carrier
            ' query.
            Tools.DisposeRecordset(rs)
            ' The carrier is reset and the separator collection emptied, so carriers come only
            ' from the rows read next. This matters because data2ObjectArtikelLadungstraeger adds
            ' to separators it already finds in the collection.
            result.Ladungstraeger = Nothing
            If result.Lagentrenner Is Nothing Then
                result.Lagentrenner = New LadungstraegerCollection
            Else
                result.Lagentrenner.Clear()
            End If
            If Not result.Lagentrenner Is Nothing Then
                sql = ArtikelLadungstraegerSelectCommand(man, artikelnummer).DynamicSql
                rs = man.MainDevice.GenericConnection.OpenRecordset(sql, True)
                ' Rows are mapped in query order, Typ then Ladungstraeger. That order decides
                ' which Palette row wins and in what order separators are added.
                While Not rs.EOF
                    data2ObjectArtikelLadungstraeger(man, result, rs)
                    rs.MoveNext()
                End While
                Tools.DisposeRecordset(rs)
            End If
            ' An empty kto is replaced by "*", which ConfigKontoSelectCommand matches exactly, so
            ' the generic account row is still applied to a plain article read.
            If Not IsNullOrEmpty(kto) Then
                RefreshConfigKonto(man, result, kto)
            Else
                RefreshConfigKonto(man, result, "*")
            End If
            ' Client settings come last, so a printer, label name or storage place set for the
            ' terminal-server client overrides both article and account values.
            If mitClientEinstellungen Then
                RefreshConfigEigenschaften(man, result)
            End If
            Return result
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeRecordset(rs)
        End Try
    End Function
    ''' <summary>
    ''' Overlays the best-matching account row on config, then reloads carriers from the account
    ''' carrier table. When no account row exists, the first step leaves config unchanged, and the
    ''' carrier step still runs with the Kto the config already has.
    ''' </summary>
    Public Shared Sub RefreshConfigKonto(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal kto As String)
        Dim sql As String
        Dim rs As IGenericRecordset = Nothing
        Try
            sql = ConfigKontoSelectCommand(man, config.Artikelnummer, config.AuspraegungId, kto).DynamicSql
            rs = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString, True)
            If Not (rs.BOF And rs.EOF) Then
                data2ObjectKonto(config, rs)
            End If
            ' config.Kto is used rather than the kto argument, because data2ObjectKonto replaced
            ' it with the Kto of the row actually found. Example: kto "10001" with only a '*' row
            ' leaves config.Kto = "*". The '*' carrier rows are then read, since
            ' ConfigKontoLadungstraegerSelectCommand matches Kto exactly.
            RefreshConfigKontoLadungstreager(man, config, config.Kto)
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeRecordset(rs)
        End Try
    End Sub
    ''' <summary>
    ''' Account carriers replace the article carriers only when at least one account carrier row
    ''' exists. With none, the carrier and separators already in config stay as they are.
    ''' </summary>
    Private Shared Sub RefreshConfigKontoLadungstreager(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal kto As String)
        Dim sql As String
        Dim rs As IGenericRecordset = Nothing
        Try
            If config.Lagentrenner Is Nothing Then
                config.Lagentrenner = New LadungstraegerCollection
            End If
            sql = ConfigKontoLadungstraegerSelectCommand(man, config.Artikelnummer, config.AuspraegungId, kto).DynamicSql
            rs = man.MainDevice.GenericConnection.OpenRecordset(sql.ToString, True)
            ' The current carrier and the separators are cleared before the rows are applied,
            ' because data2ObjectKontoLadungstraeger adds factors to separators it finds in the
            ' collection. Example: an article separator with factor 2 plus an account row for the
            ' same code with factor 1 would otherwise give 3.
            If Not rs.BOF And Not rs.EOF Then
                If Not config.Ladungstraeger Is Nothing Then
                    config.Ladungstraeger.Clear()
                End If
                If config.Lagentrenner.Count > 0 Then
                    config.Lagentrenner.Clear()
                End If
            End If
            ' With no rows, EOF is already true and the loop does not run.
            While rs.EOF = False
                data2ObjectKontoLadungstraeger(man, config, rs)
                rs.MoveNext()
            End While
            Tools.DisposeRecordset(rs)
        Catch ex As Exception
            Throw
        Finally
            Tools.DisposeRecordset(rs)
        End Try
    End Sub
    ''' <summary>
    ''' Overrides three settings from properties stored for the current terminal-server client. Each
    ''' is applied only when EigenschaftExists finds it. The storage place is applied only when the
    ''' stored value is above zero, so a property holding 0 leaves LagerPlatzID unchanged. Any
    ''' failure is rethrown to the caller.
    ''' </summary>
    Public Shared Sub RefreshConfigEigenschaften(ByVal man As Mandant, ByVal config As EtikettenConfig)
        Dim faId As Integer = 0
        Dim tsClientName As String
        Try
            ' The client name returned by GetTSClientName is the key for all three property
            ' lookups below.
            tsClientName = Sage100.Integration.Tools.GetTSClientName
            If abaEigenschaften.EigenschaftExists(man, abaEigenschaften.Typen.Terminalserver, abaEigenschaften.Eigenschaften.Terminalserver_PalettenetikettDrucker, tsClientName) Then
                config.PalettenetikettDrucker = abaEigenschaften.abaEigenschaftenGetStringValue(man, abaEigenschaften.Typen.Terminalserver, abaEigenschaften.Eigenschaften.Terminalserver_PalettenetikettDrucker, tsClientName)
            End If
            If abaEigenschaften.EigenschaftExists(man, abaEigenschaften.Typen.Terminalserver, abaEigenschaften.Eigenschaften.Terminalserver_PalettenetikettName, tsClientName) Then
                config.PalettenetikettName = abaEigenschaften.abaEigenschaftenGetStringValue(man, abaEigenschaften.Typen.Terminalserver, abaEigenschaften.Eigenschaften.Terminalserver_PalettenetikettName, tsClientName)
            End If
            If abaEigenschaften.EigenschaftExists(man, abaEigenschaften.Typen.Terminalserver, abaEigenschaften.Eigenschaften.Terminalserver_PalettenetikettFA, tsClientName) Then
                faId = abaEigenschaften.abaEigenschaftenGetInt32Value(man, abaEigenschaften.Typen.Terminalserver, abaEigenschaften.Eigenschaften.Terminalserver_PalettenetikettFA, tsClientName)
                If faId > 0 Then
                    config.LagerPlatzID = faId
                End If
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Selects the article joined to one variant. The weight columns are listed from
    ''' ELBELORArtikelVarianten because Data2ObjectArtikel reads them by name and SaveGewicht writes
    ''' them per variant.
    ''' </summary>
    Private Shared Function ArtikelSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer) As IGenericCommand
        Dim sqlSelect As New Text.StringBuilder
        sqlSelect.Append("SELECT ELBELORArtikel.*")
        sqlSelect.Append(", ELBELORArtikelVarianten.AuspraegungId")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtBasisBrutto")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtBasisNetto")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtVKBrutto")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtVKNetto")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtVPBrutto")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtVPNetto")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtLMEBrutto")
        sqlSelect.Append(", ELBELORArtikelVarianten.USER_GewichtLMENetto")
        sqlSelect.Append(" FROM ELBELORArtikel WITH(ReadUncommitted)")
        sqlSelect.Append("  INNER JOIN ELBELORArtikelVarianten WITH(ReadUncommitted)")
        sqlSelect.Append("   ON (ELBELORArtikel.Mandant = ELBELORArtikelVarianten.Mandant)")
        sqlSelect.Append("   AND (ELBELORArtikel.Artikelnummer = ELBELORArtikelVarianten.Artikelnummer)")
        ' An empty article number produces a WHERE that matches no row, so GetConfig leaves the
        ' config unfilled. The three parameters are still appended even though the SQL then does
        ' not use them.
        If IsNullOrEmpty(artikel) Then
            sqlSelect.Append(" WHERE (1 = 2)")
        Else
            sqlSelect.Append(" WHERE ELBELORArtikel.Mandant = @Mandant AND ELBELORArtikel.Artikelnummer= @Artikelnummer AND ELBELORArtikelVarianten.AuspraegungID = @AuspraegungID")
        End If
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlSelect.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        Return cmd
    End Function
    ''' <summary>
    ''' Selects the article's carrier and separator rows from abaArtikelLadungstraeger. Ordering by
    ''' Typ and then Ladungstraeger fixes the order in which data2ObjectArtikelLadungstraeger
    ''' applies them.
    ''' </summary>
    Private Shared Function ArtikelLadungstraegerSelectCommand(ByVal man As Mandant, ByVal artikel As String) As IGenericCommand
        Dim sqlSelect As New Text.StringBuilder
        sqlSelect.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", "abaArtikelLadungstraeger")
        If IsNullOrEmpty(artikel) Then
            sqlSelect.Append(" WHERE (1 = 2)")
        Else
            sqlSelect.Append(" WHERE Mandant = @Mandant AND Artikelnummer= @Artikelnummer AND AuspraegungID = @AuspraegungID")
        End If
        sqlSelect.AppendFormat(" ORDER BY Typ, Ladungstraeger")
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlSelect.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        ' The method takes no variant, and the variant parameter is bound to 0, so only rows
        ' stored with AuspraegungID 0 are read.
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), 0)
        Return cmd
    End Function
    ''' <summary>
    ''' Picks at most one account row. For an account number, both that account's row and the '*'
    ''' row qualify, and the ORDER BY ranks Kto '*' last, so the specific row wins. Example: with
    ''' rows for "10001" and '*', kto "10001" returns the "10001" row; with only '*' present, that
    ''' row is returned. An empty, whitespace-only or "*" kto matches Kto exactly.
    ''' </summary>
    Private Shared Function ConfigKontoSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal kto As String) As IGenericCommand
        Dim sqlSelect As New Text.StringBuilder
        sqlSelect.AppendFormat("SELECT TOP (1) * FROM {0} WITH (READUNCOMMITTED)", "abaPalEtikettenConfig")
        sqlSelect.Append(" WHERE Mandant = @Mandant")
        If Not String.IsNullOrWhiteSpace(kto) AndAlso Not String.Equals(kto, "*") Then
            sqlSelect.Append(" AND ((Kto = @Kto) OR (Kto = '*'))")
        Else
            sqlSelect.Append(" AND Kto = @Kto")
        End If
        sqlSelect.Append(" AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
        sqlSelect.Append(" ORDER BY  CASE Kto WHEN '*' THEN 1 ELSE 0 END, Kto, Artikelnummer, AuspraegungID")
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlSelect.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Kto", GetType(String), kto)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        Return cmd
    End Function
    ''' <summary>
    ''' Unlike the config select, this matches Kto exactly with no '*' fallback, so callers pass the
    ''' Kto of the account row actually loaded.
    ''' </summary>
    Private Shared Function ConfigKontoLadungstraegerSelectCommand(ByVal man As Mandant, ByVal artikel As String, ByVal auspraegungId As Integer, ByVal kto As String) As IGenericCommand
        Dim sqlSelect As New Text.StringBuilder
        sqlSelect.AppendFormat("SELECT * FROM {0} WITH (READUNCOMMITTED)", "abaPalEtikettenConfigLadungstraeger")
        sqlSelect.Append(" WHERE Mandant = @Mandant AND Kto = @Kto AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID")
        sqlSelect.AppendFormat(" ORDER BY Typ, Ladungstraeger")
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sqlSelect.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Kto", GetType(String), kto)
        cmd.AppendInParameter("Artikelnummer", GetType(String), artikel)
        cmd.AppendInParameter("AuspraegungID", GetType(Integer), auspraegungId)
        Return cmd
    End Function

#End Region

#Region "Export"

    ''' <summary>
    ''' Writes the account row of config, keyed by mandant, article, variant and config.Kto. The
    ''' UPDATE and INSERT texts are built side by side under the same conditions, so each column
    ''' added to the update also goes into the insert column list and value list. These three
    ''' builders must stay in step. Afterwards the account carrier rows are synced.
    ''' </summary>
    Public Shared Sub SaveConfigKonto(ByVal man As Mandant, ByVal config As EtikettenConfig)
        Dim sqlyUpdate As New Text.StringBuilder
        Dim sqlInsertDeclaration As New Text.StringBuilder
        Dim sqlInsertValues As New Text.StringBuilder
        Dim sqlInsert As New Text.StringBuilder
        Dim sqlWhere As New Text.StringBuilder

        Try
            ' The WHERE is built as literal SQL and shared by the existence check and the UPDATE,
            ' so both address the same row.
            sqlWhere.AppendFormat(" Mandant = {0}", man.Id)
            sqlWhere.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(config.Artikelnummer))
            sqlWhere.AppendFormat(" AND AuspraegungID = {0}", SqlStrings.ToSqlString(config.AuspraegungId))
            sqlWhere.AppendFormat(" AND Kto = {0}", SqlStrings.ToSqlString(config.Kto))

            sqlyUpdate.AppendFormat(" UPDATE {0} ", "abaPalEtikettenConfig")
            sqlInsertDeclaration.AppendFormat(" INSERT INTO {0} (Mandant, Artikelnummer, AuspraegungID, Kto", "abaPalEtikettenConfig")
            ' The insert values start with the four key columns in the order of the column list.
            ' Each later append must add exactly one value for each column appended to
            ' sqlInsertDeclaration.
            sqlInsertValues.AppendFormat(" VALUES ({0}, {1}, {2}, {3} ", man.Id, SqlStrings.ToSqlString(config.Artikelnummer), config.AuspraegungId, SqlStrings.ToSqlString(config.Kto))

            sqlInsertDeclaration.Append(", PalettenetikettName, PalettenetikettDrucker")
            sqlInsertValues.AppendFormat(", {0}, {1}", SqlStrings.ToSqlString(config.PalettenetikettName), SqlStrings.ToSqlString(config.PalettenetikettDrucker))
            ' Only this first update part carries " SET"; every later part starts with a comma, so
            ' PalettenetikettName must remain the first updated column.
            sqlyUpdate.AppendFormat(" SET PalettenetikettName = {0}", SqlStrings.ToSqlString(config.PalettenetikettName))
            sqlyUpdate.AppendFormat(", PalettenetikettDrucker = {0}", SqlStrings.ToSqlString(config.PalettenetikettDrucker))
            ' A count of zero or less is left out of both statements. An UPDATE then keeps the
            ' stored count, and an INSERT gets the column default. Example: saving count 0 over a
            ' row that holds 2 keeps 2.
            If config.PalettenetikettAnzahl > 0 Then
                sqlInsertDeclaration.Append(", PalettenetikettAnzahl")
                sqlInsertValues.AppendFormat(", {0}", config.PalettenetikettAnzahl)
                sqlyUpdate.AppendFormat(", PalettenetikettAnzahl = {0}", config.PalettenetikettAnzahl)
            End If
            sqlInsertDeclaration.Append(", EANUnterVP")
            sqlInsertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.EANUnterVP))
            sqlyUpdate.AppendFormat(", EANUnterVP = {0}", SqlStrings.ToSqlString(config.EANUnterVP))
            sqlInsertDeclaration.Append(", EANHandelseinheit")
            sqlInsertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.EANHandelseinheit))
            sqlyUpdate.AppendFormat(", EANHandelseinheit = {0}", SqlStrings.ToSqlString(config.EANHandelseinheit))
            sqlInsertDeclaration.Append(", EANPalette")
            sqlInsertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.EANPalette))
            sqlyUpdate.AppendFormat(", EANPalette = {0}", SqlStrings.ToSqlString(config.EANPalette))
            sqlInsertDeclaration.Append(", NVENummernkreis")
            sqlInsertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.NVENummernkreis))
            sqlyUpdate.AppendFormat(", NVENummernkreis = {0}", SqlStrings.ToSqlString(config.NVENummernkreis))
            ' The quantity block is written only when MengenDirty is set, which data2ObjectKonto
            ' does when the account row carried a quantity value. Otherwise these columns are
            ' neither updated nor inserted.
            If config.MengenDirty Then
                ' HandelseinheitME follows the Defined flag of MengeartHandelseinheit. Without the
                ' flag, both are written as NULL even if HandelseinheitME holds text.
                If config.MengeArtHandelseinheitDefined Then
                    sqlInsertDeclaration.AppendFormat(", MengeartHandelseinheit")
                    ' Str always formats with a period as decimal separator, whatever the current
                    ' culture, and puts a leading space before non-negative numbers. For example,
                    ' Str(2.5D) gives " 2.5", which is valid in SQL text.
                    sqlInsertValues.AppendFormat(", {0}", Str(config.MengeartHandelseinheit))
                    sqlyUpdate.AppendFormat(", MengeartHandelseinheit = {0}", Str(config.MengeartHandelseinheit))
                    sqlInsertDeclaration.Append(", HandelseinheitME")
                    sqlInsertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.HandelseinheitME))
                    sqlyUpdate.AppendFormat(", HandelseinheitME = {0}", SqlStrings.ToSqlString(config.HandelseinheitME))
                Else
                    sqlInsertDeclaration.AppendFormat(", MengeartHandelseinheit")
                    sqlInsertValues.AppendFormat(", {0}", "NULL")
                    sqlyUpdate.AppendFormat(", MengeartHandelseinheit = {0}", "NULL")
                    sqlInsertDeclaration.Append(", HandelseinheitME")
                    sqlInsertValues.AppendFormat(", {0}", "NULL")
                    sqlyUpdate.AppendFormat(", HandelseinheitME = {0}", "NULL")
                End If
                If config.MengeArtVerbrauchereinheitDefined Then
                    sqlInsertDeclaration.AppendFormat(", MengeartVerbrauchereinheit")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.MengeartVerbrauchereinheit))
                    sqlyUpdate.AppendFormat(", MengeartVerbrauchereinheit = {0}", Str(config.MengeartVerbrauchereinheit))
                Else
                    sqlInsertDeclaration.AppendFormat(", MengeartVerbrauchereinheit")
                    sqlInsertValues.AppendFormat(", {0}", "NULL")
                    sqlyUpdate.AppendFormat(", MengeartVerbrauchereinheit = {0}", "NULL")
                End If

                ' A blank or whitespace-only unit is stored as NULL. data2ObjectKonto then skips
                ' it, so the article unit stays in effect.
                If Not String.IsNullOrWhiteSpace(config.VerbraucherEinheitME) Then
                    sqlInsertDeclaration.AppendFormat(", VerbrauchereinheitME")
                    sqlInsertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.VerbraucherEinheitME))
                    sqlyUpdate.AppendFormat(", VerbrauchereinheitME = {0}", SqlStrings.ToSqlString(config.VerbraucherEinheitME))
                Else
                    sqlInsertDeclaration.AppendFormat(", VerbrauchereinheitME")
                    sqlInsertValues.AppendFormat(", {0}", "NULL")
                    sqlyUpdate.AppendFormat(", VerbrauchereinheitME = {0}", "NULL")
                End If
                ' Factors of zero or less are omitted rather than set to NULL, so an existing row
                ' keeps its stored factor. The same applies to the factors and layer counts that
                ' follow.
                If config.VPVKUmrechnung > 0 Then
                    sqlInsertDeclaration.Append(", VPVKUmrechnung")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.VPVKUmrechnung))
                    sqlyUpdate.AppendFormat(", VPVKUmrechnung = {0}", Str(config.VPVKUmrechnung))
                End If

                If config.UmrechnungPaletteVerbraucherVP > 0 Then
                    sqlInsertDeclaration.Append(", UmrechnungPaletteVerbraucherVP")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.UmrechnungPaletteVerbraucherVP))
                    sqlyUpdate.AppendFormat(", UmrechnungPaletteVerbraucherVP = {0}", Str(config.UmrechnungPaletteVerbraucherVP))
                End If

                If config.CUinVKME > 0 Then
                    sqlInsertDeclaration.Append(", CUinVKME")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.CUinVKME))
                    sqlyUpdate.AppendFormat(", CUinVKME = {0}", Str(config.CUinVKME))
                End If
                If config.UmrechnungHandelseinheit > 0 Then
                    sqlInsertDeclaration.Append(", UmrechnungHandelseinheit")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.UmrechnungHandelseinheit))
                    sqlyUpdate.AppendFormat(", UmrechnungHandelseinheit = {0}", Str(config.UmrechnungHandelseinheit))
                End If

                If config.UmrechnungVerbrauchereinheit > 0 Then
                    sqlInsertDeclaration.Append(", UmrechnungVerbrauchereinheit")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.UmrechnungVerbrauchereinheit))
                    sqlyUpdate.AppendFormat(", UmrechnungVerbrauchereinheit = {0}", Str(config.UmrechnungVerbrauchereinheit))
                End If
                If config.StckLage > 0 Then
                    sqlInsertDeclaration.Append(", StckLage")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.StckLage))
                    sqlyUpdate.AppendFormat(", StckLage = {0}", Str(config.StckLage))
                End If
                If config.Lagen > 0 Then
                    sqlInsertDeclaration.Append(", Lagen")
                    sqlInsertValues.AppendFormat(", {0}", Str(config.Lagen))
                    sqlyUpdate.AppendFormat(", Lagen = {0}", Str(config.Lagen))
                End If
            End If
            ' A storage place of zero or less is stored as NULL, whereas the factors above are
            ' omitted.
            If config.PickPlatzID > 0 Then
                sqlInsertDeclaration.Append(", PickPlatzID")
                sqlInsertValues.AppendFormat(", {0}", config.PickPlatzID)
                sqlyUpdate.AppendFormat(", PickPlatzID = {0}", config.PickPlatzID)
            Else
                sqlInsertDeclaration.AppendFormat(", PickPlatzID")
                sqlInsertValues.AppendFormat(", {0}", "NULL")
                sqlyUpdate.AppendFormat(", PickPlatzID = {0}", "NULL")

            End If

            ' SaveConfigKonto2 appends its columns to the same three builders. It must run after
            ' every column here and before the WHERE and the closing parentheses are added.
            SaveConfigKonto2(man, config, sqlyUpdate, sqlInsertDeclaration, sqlInsertValues)

            ' The WHERE is appended only after every SET part, and the insert lists are closed at
            ' the same point.
            sqlyUpdate.AppendFormat("  WHERE {0}", sqlWhere)
            sqlInsertDeclaration.Append(")")
            sqlInsertValues.Append(")")

            sqlInsert.AppendFormat("{0} {1}", sqlInsertDeclaration, sqlInsertValues)

            ' RowExists looks for Kto in abaPalEtikettenConfig under the same WHERE. A hit runs
            ' the UPDATE, otherwise the INSERT runs; the check and the write are separate
            ' statements.
            If man.MainDevice.Lookup.RowExists("Kto", "abaPalEtikettenConfig", sqlWhere.ToString) Then
                ' UPDATE
                man.MainDevice.GenericConnection.ExecuteNonQuery(sqlyUpdate.ToString)
            Else
                ' INSERT
                man.MainDevice.GenericConnection.ExecuteNonQuery(sqlInsert.ToString)
            End If
            ' Carrier rows the config no longer holds are deleted before the upserts. A separator
            ' removed from the config thus disappears from the table, while the rest are updated
            ' in place.
            ConfigLadungstraegerDeleteNotExistingCommand(man, config, True).ExecuteNonQuery()
            ' The carrier is saved only when it has a code. Without one, the delete above has
            ' already removed every row of that type.
            If Not config.Ladungstraeger Is Nothing AndAlso Not IsNullOrEmpty(config.Ladungstraeger.Kennzeichen) Then
                ConfigLadungstraegerSaveCommand(man, config, True, config.Ladungstraeger).ExecuteNonQuery()
            End If
            If Not config.Lagentrenner Is Nothing Then
                ' Each separator in the collection is upserted by code and type, taking its
                ' current AnzahlFaktor and Berechnungsart.
                For Each lt As ILadungstraeger In config.Lagentrenner
                    ConfigLadungstraegerSaveCommand(man, config, True, lt).ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Appends the remaining account columns to the builders of SaveConfigKonto. Each column is
    ''' always listed. Blank strings, zero numbers, False flags and the -1 count are written as
    ''' NULL. data2ObjectKonto2 skips NULL for all of these except ProbenetikettAnzahl, so such
    ''' values are stored as "use the article value" rather than as an explicit override.
    ''' </summary>
    Public Shared Sub SaveConfigKonto2(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal update As Text.StringBuilder, ByVal insertDeclaration As Text.StringBuilder, ByVal insertValues As Text.StringBuilder)
        Try
            insertDeclaration.Append(", ProbenetikettDrucker")
            If Not String.IsNullOrWhiteSpace(config.ProbenetikettDrucker) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.ProbenetikettDrucker))
                update.AppendFormat(", ProbenetikettDrucker = {0}", SqlStrings.ToSqlString(config.ProbenetikettDrucker))
            Else
                insertValues.Append(", NULL")
                update.Append(", ProbenetikettDrucker = NULL")
            End If
            insertDeclaration.Append(", ProbenetikettBericht")
            If Not String.IsNullOrWhiteSpace(config.ProbenetikettBericht) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.ProbenetikettBericht))
                update.AppendFormat(", ProbenetikettBericht = {0}", SqlStrings.ToSqlString(config.ProbenetikettBericht))
            Else
                insertValues.Append(", NULL")
                update.Append(", ProbenetikettBericht = NULL")
            End If
            insertDeclaration.Append(", ProbenetikettAnzahl")
            ' Only the -1 sentinel becomes NULL, so a count of 0 is stored as 0. Reading NULL back
            ' gives -1 again in data2ObjectKonto2.
            If config.ProbenetikettAnzahl <> -1 Then
                insertValues.AppendFormat(", {0}", Str(config.ProbenetikettAnzahl))
                update.AppendFormat(", ProbenetikettAnzahl = {0}", Str(config.ProbenetikettAnzahl))
            Else
                insertValues.Append(", NULL")
                update.Append(", ProbenetikettAnzahl = NULL")
            End If
            insertDeclaration.Append(", ChargennummerRegel")
            ' Zero counts as unset for the rule number, so an account saved with rule 0 reads back
            ' the article's rule.
            If config.ChargennummerRegel <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.ChargennummerRegel))
                update.AppendFormat(", ChargennummerRegel = {0}", Str(config.ChargennummerRegel))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargennummerRegel = NULL")
            End If
            insertDeclaration.Append(", ChargennummerPraefix")
            If Not String.IsNullOrWhiteSpace(config.ChargennummerPraefix) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.ChargennummerPraefix))
                update.AppendFormat(", ChargennummerPraefix = {0}", SqlStrings.ToSqlString(config.ChargennummerPraefix))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargennummerPraefix = NULL")
            End If
            insertDeclaration.Append(", ChargennummerSuffix")
            If Not String.IsNullOrWhiteSpace(config.ChargennummerSuffix) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.ChargennummerSuffix))
                update.AppendFormat(", ChargennummerSuffix = {0}", SqlStrings.ToSqlString(config.ChargennummerSuffix))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargennummerSuffix = NULL")
            End If
            insertDeclaration.Append(", ChargenSonderregel")
            If Not String.IsNullOrWhiteSpace(config.ChargenSonderregel) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.ChargenSonderregel))
                update.AppendFormat(", ChargenSonderregel = {0}", SqlStrings.ToSqlString(config.ChargenSonderregel))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenSonderregel = NULL")
            End If
            insertDeclaration.Append(", ChargennummerManuelleEingabe")
            If config.ChargennummerManuelleEingabe <> 0 Then
                ' A nonzero Int16 flag is passed through ToDBBoolean and Str, while 0 becomes
                ' NULL. The same holds for the other Int16 flags below.
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.ChargennummerManuelleEingabe)))
                update.AppendFormat(", ChargennummerManuelleEingabe = {0}", Str(ToDBBoolean(config.ChargennummerManuelleEingabe)))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargennummerManuelleEingabe = NULL")
            End If
            insertDeclaration.Append(", ChargenwechselNachZeit")
            If config.ChargenwechselNachZeit <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.ChargenwechselNachZeit))
                update.AppendFormat(", ChargenwechselNachZeit = {0}", Str(config.ChargenwechselNachZeit))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenwechselNachZeit = NULL")
            End If
            insertDeclaration.Append(", ChargenwechselNachZeitME")
            If Not String.IsNullOrWhiteSpace(config.ChargenwechselNachZeitME) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.ChargenwechselNachZeitME))
                update.AppendFormat(", ChargenwechselNachZeitME = {0}", SqlStrings.ToSqlString(config.ChargenwechselNachZeitME))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenwechselNachZeitME = NULL")
            End If
            insertDeclaration.Append(", ChargenwechselNachMenge")
            If config.ChargenwechselNachMenge <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.ChargenwechselNachMenge))
                update.AppendFormat(", ChargenwechselNachMenge = {0}", Str(config.ChargenwechselNachMenge))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenwechselNachMenge = NULL")
            End If
            insertDeclaration.Append(", ChargenwechselNachDatumswechsel")
            If config.ChargenwechselNachDatumswechsel <> 0 Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.ChargenwechselNachDatumswechsel)))
                update.AppendFormat(", ChargenwechselNachDatumswechsel = {0}", Str(ToDBBoolean(config.ChargenwechselNachDatumswechsel)))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenwechselNachDatumswechsel = NULL")
            End If
            insertDeclaration.Append(", ChargenwechselNachSchicht")
            If config.ChargenwechselNachSchicht <> 0 Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.ChargenwechselNachSchicht)))
                update.AppendFormat(", ChargenwechselNachSchicht = {0}", Str(ToDBBoolean(config.ChargenwechselNachSchicht)))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenwechselNachSchicht = NULL")
            End If
            insertDeclaration.Append(", ChargenwechselJeFertigungsauftrag")
            If config.ChargenwechselJeFertigungsauftrag <> 0 Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.ChargenwechselJeFertigungsauftrag)))
                update.AppendFormat(", ChargenwechselJeFertigungsauftrag = {0}", Str(ToDBBoolean(config.ChargenwechselJeFertigungsauftrag)))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenwechselJeFertigungsauftrag = NULL")
            End If
            insertDeclaration.Append(", ChargenwechselNachMengeDiff")
            If config.ChargenwechselNachMengeDiff <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.ChargenwechselNachMengeDiff))
                update.AppendFormat(", ChargenwechselNachMengeDiff = {0}", Str(config.ChargenwechselNachMengeDiff))
            Else
                insertValues.Append(", NULL")
                update.Append(", ChargenwechselNachMengeDiff = NULL")
            End If
            insertDeclaration.Append(", MHD")
            If config.MHD <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.MHD))
                update.AppendFormat(", MHD = {0}", Str(config.MHD))
            Else
                insertValues.Append(", NULL")
                update.Append(", MHD = NULL")
            End If
            insertDeclaration.Append(", MHDME")
            If Not String.IsNullOrWhiteSpace(config.MHDME) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.MHDME))
                update.AppendFormat(", MHDME = {0}", SqlStrings.ToSqlString(config.MHDME))
            Else
                insertValues.Append(", NULL")
                update.Append(", MHDME = NULL")
            End If
            insertDeclaration.Append(", MHDmax")
            If config.MHDmax <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.MHDmax))
                update.AppendFormat(", MHDmax = {0}", Str(config.MHDmax))
            Else
                insertValues.Append(", NULL")
                update.Append(", MHDmax = NULL")
            End If
            insertDeclaration.Append(", MHDaufTagImMonat")
            If config.MHDaufTagImMonat <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.MHDaufTagImMonat))
                update.AppendFormat(", MHDaufTagImMonat = {0}", Str(config.MHDaufTagImMonat))
            Else
                insertValues.Append(", NULL")
                update.Append(", MHDaufTagImMonat = NULL")
            End If
            insertDeclaration.Append(", MHDaufWochentag")
            If config.MHDaufWochentag <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.MHDaufWochentag))
                update.AppendFormat(", MHDaufWochentag = {0}", Str(config.MHDaufWochentag))
            Else
                insertValues.Append(", NULL")
                update.Append(", MHDaufWochentag = NULL")
            End If
            insertDeclaration.Append(", MHDSonderregel")
            If Not String.IsNullOrWhiteSpace(config.MHDSonderregel) Then
                insertValues.AppendFormat(", {0}", SqlStrings.ToSqlString(config.MHDSonderregel))
                update.AppendFormat(", MHDSonderregel = {0}", SqlStrings.ToSqlString(config.MHDSonderregel))
            Else
                insertValues.Append(", NULL")
                update.Append(", MHDSonderregel = NULL")
            End If
            insertDeclaration.Append(", FAChargeOhneMHDWechsel")
            ' True writes the flag and False writes NULL; the other Boolean columns below follow
            ' the same pattern.
            If config.FAChargeOhneMHDWechsel Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.FAChargeOhneMHDWechsel)))
                update.AppendFormat(", FAChargeOhneMHDWechsel = {0}", Str(ToDBBoolean(config.FAChargeOhneMHDWechsel)))
            Else
                insertValues.Append(", NULL")
                update.Append(", FAChargeOhneMHDWechsel = NULL")
            End If
            insertDeclaration.Append(", MHDManuelleEingabe")
            If config.MHDManuelleEingabe <> 0 Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.MHDManuelleEingabe)))
                update.AppendFormat(", MHDManuelleEingabe = {0}", Str(ToDBBoolean(config.MHDManuelleEingabe)))
            Else
                insertValues.Append(", NULL")
                update.Append(", MHDManuelleEingabe = NULL")
            End If
            insertDeclaration.Append(", IstScannerMHDAutovergabe")
            If config.IstScannerMHDAutovergabe Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.IstScannerMHDAutovergabe)))
                update.AppendFormat(", IstScannerMHDAutovergabe = {0}", Str(ToDBBoolean(config.IstScannerMHDAutovergabe)))
            Else
                insertValues.Append(", NULL")
                update.Append(", IstScannerMHDAutovergabe = NULL")
            End If
            insertDeclaration.Append(", IstChargeOhneMHD")
            If config.IstChargeOhneMHD Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.IstChargeOhneMHD)))
                update.AppendFormat(", IstChargeOhneMHD = {0}", Str(ToDBBoolean(config.IstChargeOhneMHD)))
            Else
                insertValues.Append(", NULL")
                update.Append(", IstChargeOhneMHD = NULL")
            End If
            ' A weight of zero becomes NULL, so an account row stores only nonzero weight
            ' overrides and the variant weight applies otherwise.
            insertDeclaration.Append(", GewichtBasisNetto")
            If config.GewichtBasisNetto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtBasisNetto))
                update.AppendFormat(", GewichtBasisNetto = {0}", Str(config.GewichtBasisNetto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtBasisNetto = NULL")
            End If
            insertDeclaration.Append(", GewichtBasisBrutto")
            If config.GewichtBasisBrutto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtBasisBrutto))
                update.AppendFormat(", GewichtBasisBrutto = {0}", Str(config.GewichtBasisBrutto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtBasisBrutto = NULL")
            End If
            insertDeclaration.Append(", GewichtLMENetto")
            If config.GewichtLMENetto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtLMENetto))
                update.AppendFormat(", GewichtLMENetto = {0}", Str(config.GewichtLMENetto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtLMENetto = NULL")
            End If
            insertDeclaration.Append(", GewichtLMEBrutto")
            If config.GewichtLMEBrutto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtLMEBrutto))
                update.AppendFormat(", GewichtLMEBrutto = {0}", Str(config.GewichtLMEBrutto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtLMEBrutto = NULL")
            End If
            insertDeclaration.Append(", GewichtVKNetto")
            If config.GewichtVKNetto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtVKNetto))
                update.AppendFormat(", GewichtVKNetto = {0}", Str(config.GewichtVKNetto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtVKNetto = NULL")
            End If
            insertDeclaration.Append(", GewichtVKBrutto")
            If config.GewichtVKBrutto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtVKBrutto))
                update.AppendFormat(", GewichtVKBrutto = {0}", Str(config.GewichtVKBrutto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtVKBrutto = NULL")
            End If
            insertDeclaration.Append(", GewichtVPNetto")
            If config.GewichtVPNetto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtVPNetto))
                update.AppendFormat(", GewichtVPNetto = {0}", Str(config.GewichtVPNetto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtVPNetto = NULL")
            End If
            insertDeclaration.Append(", GewichtVPBrutto")
            If config.GewichtVPBrutto <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.GewichtVPBrutto))
                update.AppendFormat(", GewichtVPBrutto = {0}", Str(config.GewichtVPBrutto))
            Else
                insertValues.Append(", NULL")
                update.Append(", GewichtVPBrutto = NULL")
            End If
            ' The four duration values follow the same zero-to-NULL rule; VerweildauerModus is not
            ' stored per account at all.
            insertDeclaration.Append(", VerweildauerHersteller")
            If config.VerweildauerHersteller <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.VerweildauerHersteller))
                update.AppendFormat(", VerweildauerHersteller = {0}", Str(config.VerweildauerHersteller))
            Else
                insertValues.Append(", NULL")
                update.Append(", VerweildauerHersteller = NULL")
            End If
            insertDeclaration.Append(", VerweildauerZentrallager")
            If config.VerweildauerZentrallager <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.VerweildauerZentrallager))
                update.AppendFormat(", VerweildauerZentrallager = {0}", Str(config.VerweildauerZentrallager))
            Else
                insertValues.Append(", NULL")
                update.Append(", VerweildauerZentrallager = NULL")
            End If
            insertDeclaration.Append(", VerweildauerVerkaufsstelle")
            If config.VerweildauerVerkaufsstelle <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.VerweildauerVerkaufsstelle))
                update.AppendFormat(", VerweildauerVerkaufsstelle = {0}", Str(config.VerweildauerVerkaufsstelle))
            Else
                insertValues.Append(", NULL")
                update.Append(", VerweildauerVerkaufsstelle = NULL")
            End If
            insertDeclaration.Append(", VerweildauerEndverbraucher")
            If config.VerweildauerEndverbraucher <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.VerweildauerEndverbraucher))
                update.AppendFormat(", VerweildauerEndverbraucher = {0}", Str(config.VerweildauerEndverbraucher))
            Else
                insertValues.Append(", NULL")
                update.Append(", VerweildauerEndverbraucher = NULL")
            End If
            insertDeclaration.Append(", PalettenetikettMitChargendialog")
            If config.PalettenetikettMitChargendialog Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.PalettenetikettMitChargendialog)))
                update.AppendFormat(", PalettenetikettMitChargendialog = {0}", Str(ToDBBoolean(config.PalettenetikettMitChargendialog)))
            Else
                insertValues.Append(", NULL")
                update.Append(", PalettenetikettMitChargendialog = NULL")
            End If
            insertDeclaration.Append(", PaletteMengeIstAenderbar")
            If config.PaletteMengeIstAenderbar Then
                insertValues.AppendFormat(", {0}", Str(ToDBBoolean(config.PaletteMengeIstAenderbar)))
                update.AppendFormat(", PaletteMengeIstAenderbar = {0}", Str(ToDBBoolean(config.PaletteMengeIstAenderbar)))
            Else
                insertValues.Append(", NULL")
                update.Append(", PaletteMengeIstAenderbar = NULL")
            End If
            ' PreisHandelseinheit1 is written here regardless of MengenDirty, and zero again means
            ' NULL.
            insertDeclaration.Append(", PreisHandelseinheit1")
            If config.PreisHandelseinheit1 <> 0 Then
                insertValues.AppendFormat(", {0}", Str(config.PreisHandelseinheit1))
                update.AppendFormat(", PreisHandelseinheit1 = {0}", Str(config.PreisHandelseinheit1))
            Else
                insertValues.Append(", NULL")
                update.Append(", PreisHandelseinheit1 = NULL")
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Writes all label settings to ELBELORArtikel. The WHERE uses only Mandant and Artikelnummer, so
    ''' every variant of the article gets these values. Variant weights go to ELBELORArtikelVarianten
    ''' through SaveGewicht. Carrier rows are then synced to abaArtikelLadungstraeger with the same
    ''' delete-then-upsert steps as the account save.
    ''' </summary>
    Public Shared Sub SaveConfigArtikel(ByVal man As Mandant, ByVal config As EtikettenConfig)
        Dim sql As New Text.StringBuilder
        Try
            sql.Append(" UPDATE ELBELORArtikel SET ")
            ' Empty label names and printers are stored as NULL. Because Data2ObjectArtikel falls
            ' back to the primary values for empty Vk columns, a NULL Vk name means the primary
            ' name applies on the next read.
            If IsNullOrEmpty(config.PalettenetikettName) Then
                sql.Append(" USER_PalettenetikettName = NULL ")
            Else
                sql.AppendFormat(" USER_PalettenetikettName =  {0}", SqlStrings.ToSqlString(config.PalettenetikettName))
            End If
            If IsNullOrEmpty(config.PalettenetikettDrucker) Then
                sql.Append(", USER_PalettenetikettDrucker = NULL ")
            Else
                sql.AppendFormat(", USER_PalettenetikettDrucker = {0}", SqlStrings.ToSqlString(config.PalettenetikettDrucker))
            End If
            ' Counts are written as they are, including 0. SaveConfigKonto, by contrast, omits a
            ' count of zero or less.
            sql.AppendFormat(", USER_PalettenetikettAnzahl = {0}", config.PalettenetikettAnzahl)
            If IsNullOrEmpty(config.PalettenetikettName2) Then
                sql.Append(", USER_PalettenetikettName2 = NULL ")
            Else
                sql.AppendFormat(", USER_PalettenetikettName2 =  {0}", SqlStrings.ToSqlString(config.PalettenetikettName2))
            End If
            If IsNullOrEmpty(config.PalettenetikettDrucker2) Then
                sql.Append(", USER_PalettenetikettDrucker2 = NULL ")
            Else
                sql.AppendFormat(", USER_PalettenetikettDrucker2 = {0}", SqlStrings.ToSqlString(config.PalettenetikettDrucker2))
            End If
            sql.AppendFormat(", USER_PalettenetikettAnzahl2 = {0}", config.PalettenetikettAnzahl2)
            '------------------------------------------------------------------------------------------------
            If IsNullOrEmpty(config.PalettenetikettNameVk) Then
                sql.Append(", USER_PalettenetikettNameVk = NULL ")
            Else
                sql.AppendFormat(", USER_PalettenetikettNameVk = {0}", SqlStrings.ToSqlString(config.PalettenetikettNameVk))
            End If
            If IsNullOrEmpty(config.PalettenetikettDruckerVk) Then
                sql.Append(", USER_PalettenetikettDruckerVk = NULL ")
            Else
                sql.AppendFormat(", USER_PalettenetikettDruckerVk = {0}", SqlStrings.ToSqlString(config.PalettenetikettDruckerVk))
            End If
            sql.AppendFormat(", USER_PalettenetikettAnzahlVk = {0}", config.PalettenetikettAnzahlVk)
            '------------------------------------------------------------------------------------------------
            If IsNullOrEmpty(config.VaterPalettenEtikettName) Then
                sql.Append(", USER_VaterpalettenEtikettBericht = NULL ")
            Else
                sql.AppendFormat(", USER_VaterpalettenEtikettBericht =  {0}", SqlStrings.ToSqlString(config.VaterPalettenEtikettName))
            End If
            If IsNullOrEmpty(config.VaterPalettenEtikettDrucker) Then
                sql.Append(", USER_VaterpalettenEtikettDrucker = NULL ")
            Else
                sql.AppendFormat(", USER_VaterpalettenEtikettDrucker = {0}", SqlStrings.ToSqlString(config.VaterPalettenEtikettDrucker))
            End If
            sql.AppendFormat(", USER_VaterpalettenEtikettAnzahl = {0}", config.VaterPalettenEtikettAnzahl)
            If IsNullOrEmpty(config.VaterPalettenEtikettLadungstraegerKz) Then
                sql.Append(", USER_VaterpalettenEtikettLadungstraeger = NULL ")
            Else
                sql.AppendFormat(", USER_VaterpalettenEtikettLadungstraeger = {0}", SqlStrings.ToSqlString(config.VaterPalettenEtikettLadungstraegerKz))
            End If
            '------------------------------------------------------------------------------------------------
            sql.AppendFormat(", USER_EANUnterVP = {0}", SqlStrings.ToSqlString(config.EANUnterVP))
            sql.AppendFormat(", USER_EANHandelseinheit = {0}", SqlStrings.ToSqlString(config.EANHandelseinheit))
            sql.AppendFormat(", USER_EANPalette = {0}", SqlStrings.ToSqlString(config.EANPalette))
            sql.AppendFormat(", USER_NVENummernkreis = {0}", SqlStrings.ToSqlString(config.NVENummernkreis))
            '------------------------------------------------------------------------------------------------
            If config.MengeartHandelseinheit = -1 Then
                sql.Append(", USER_MengeartHandelseinheit = NULL ")
            Else
                sql.AppendFormat(", USER_MengeartHandelseinheit = {0}", config.MengeartHandelseinheit)
            End If
            sql.AppendFormat(", USER_HandelseinheitME = {0}", SqlStrings.ToSqlString(config.HandelseinheitME))
            ' Decimal and Double values go through Str so the SQL text uses a period; integer
            ' fields are formatted directly by AppendFormat.
            sql.AppendFormat(", USER_VPVKUmrechnung = {0}", Str(config.VPVKUmrechnung))
            sql.AppendFormat(", USER_UmrechnungHandelseinheit = {0}", Str(config.UmrechnungHandelseinheit))
            If config.MengeartVerbrauchereinheit = -1 Then
                sql.AppendFormat(", USER_MengeartVerbrauchereinheit = NULL ")
            Else
                sql.AppendFormat(", USER_MengeartVerbrauchereinheit = {0}", config.MengeartVerbrauchereinheit)
            End If
            sql.AppendFormat(", USER_VerbraucherEinheitME = {0}", SqlStrings.ToSqlString(config.VerbraucherEinheitME))
            sql.AppendFormat(", USER_UmrechnungPaletteVerbraucherVP = {0}", Str(config.UmrechnungPaletteVerbraucherVP))
            sql.AppendFormat(", USER_UmrechnungVerbrauchereinheit = {0}", Str(config.UmrechnungVerbrauchereinheit))
            sql.AppendFormat(", USER_CUinVKME = {0}", Str(config.CUinVKME))
            sql.AppendFormat(", USER_StckLage = {0}", Str(config.StckLage))
            sql.AppendFormat(", USER_Lagen = {0}", Str(config.Lagen))
            sql.AppendFormat(", USER_LageHoehe = {0}", Str(config.LageHoehe))
            sql.AppendFormat(", USER_PaletteMengeIstAenderbar = {0}", Str(ToDBBoolean(config.PaletteMengeIstAenderbar)))
            '------------------------------------------------------------------------------------------------
            sql.AppendFormat(", USER_ChargennummerRegel = {0}", config.ChargennummerRegel)
            sql.AppendFormat(", USER_ChargennummerPraefix = {0}", SqlStrings.ToSqlString(config.ChargennummerPraefix))
            sql.AppendFormat(", USER_ChargennummerSuffix = {0}", SqlStrings.ToSqlString(config.ChargennummerSuffix))
            sql.AppendFormat(", USER_ChargenSonderregel = {0}", SqlStrings.ToSqlString(config.ChargenSonderregel))
            ' ChargennummerManuelleEingabe is stored as its Int16 value here, whereas
            ' SaveConfigKonto2 passes it through ToDBBoolean.
            sql.AppendFormat(", USER_ChargennummerManuelleEingabe = {0}", config.ChargennummerManuelleEingabe)
            sql.AppendFormat(", USER_PalettenetikettMitChargendialog = {0}", Str(ToDBBoolean(config.PalettenetikettMitChargendialog)))
            sql.AppendFormat(", USER_ChargeSofortFreigeben = {0}", Str(ToDBBoolean(config.ChargeSofortFreigeben)))
            sql.AppendFormat(", USER_ChargenwechselWEFortsetzen = {0}", Str(ToDBBoolean(config.ChargenwechselWEFortsetzen)))
            sql.AppendFormat(", USER_ChargenProbeJePalette = {0}", ToInt16(config.ChargenProbeJePalette))
            sql.AppendFormat(", USER_ChargenProbeJePaletteWdhTyp = {0}", SqlStrings.ToSqlString(config.ChargenProbeJePaletteWdhTyp))
            sql.AppendFormat(", USER_ProbenetikettDrucker = {0}", SqlStrings.ToSqlString(config.ProbenetikettDrucker))
            sql.AppendFormat(", USER_ProbenetikettBericht = {0}", SqlStrings.ToSqlString(config.ProbenetikettBericht))
            ' This uses the same sentinel as SaveConfigKonto2: -1 gives NULL, and any other count,
            ' including 0, is stored.
            If config.ProbenetikettAnzahl <> -1 Then
                sql.AppendFormat(", USER_ProbenetikettAnzahl = {0}", config.ProbenetikettAnzahl)
            Else
                sql.Append(", USER_ProbenetikettAnzahl = NULL")
            End If
            sql.AppendFormat(", USER_ChargenwechselNachZeit = {0}", Str(config.ChargenwechselNachZeit))
            sql.AppendFormat(", USER_ChargenwechselNachZeitME = {0}", SqlStrings.ToSqlString(config.ChargenwechselNachZeitME))
            sql.AppendFormat(", USER_ChargenwechselNachMenge = {0}", Str(config.ChargenwechselNachMenge))
            sql.AppendFormat(", USER_ChargenwechselNachSchicht = {0}", Str(ToDBBoolean(config.ChargenwechselNachSchicht)))
            sql.AppendFormat(", USER_ChargenwechselNachDatumswechsel = {0}", Str(ToDBBoolean(config.ChargenwechselNachDatumswechsel)))
            sql.AppendFormat(", USER_ChargenwechselJeFertigungsauftrag = {0}", Str(ToDBBoolean(config.ChargenwechselJeFertigungsauftrag)))
            sql.AppendFormat(", USER_ChargenwechselNachMengeDiff = {0}", Str(config.ChargenwechselNachMengeDiff))
            '------------------------------------------------------------------------------------------------
            sql.AppendFormat(", USER_MHD = {0}", config.MHD)
            sql.AppendFormat(", USER_MHDME = {0}", SqlStrings.ToSqlString(config.MHDME))
            sql.AppendFormat(", USER_MHDMax = {0}", config.MHDmax)
            sql.AppendFormat(", USER_MHDaufTagImMonat = {0}", config.MHDaufTagImMonat)
            sql.AppendFormat(", USER_MHDaufWochentag = {0}", config.MHDaufWochentag)
            sql.AppendFormat(", USER_MHDSonderregel = {0}", SqlStrings.ToSqlString(config.MHDSonderregel))
            sql.AppendFormat(", USER_FAChargeOhneMHDWechsel = {0}", Str(ToDBBoolean(config.FAChargeOhneMHDWechsel)))
            sql.AppendFormat(", USER_MHDManuelleEingabe = {0}", Str(ToDBBoolean(config.MHDManuelleEingabe)))
            sql.AppendFormat(", USER_IstScannerMHDAutovergabe = {0}", Str(ToDBBoolean(config.IstScannerMHDAutovergabe)))
            sql.AppendFormat(", USER_IstChargeOhneMHD = {0}", Str(ToDBBoolean(config.IstChargeOhneMHD)))
            ' A date that fails DateTimeHelper.IsValidDate is stored as NULL; a valid one is
            ' formatted by DateTimeHelper.DateToAdo.
            If DateTimeHelper.IsValidDate(config.MHDVorlageDatum) Then
                sql.AppendFormat(", USER_MHDVorlage = {0}", DateTimeHelper.DateToAdo(config.MHDVorlageDatum))
            Else
                sql.Append(", USER_MHDVorlage = NULL")
            End If

            '------------------------------------------------------------------------------------------------
            sql.AppendFormat(", USER_VerweildauerModus = {0}", ToInt16(config.VerweildauerModus))
            sql.AppendFormat(", USER_VerweildauerHersteller = {0}", config.VerweildauerHersteller)
            sql.AppendFormat(", USER_VerweildauerZentrallager = {0}", config.VerweildauerZentrallager)
            sql.AppendFormat(", USER_VerweildauerVerkaufsstelle = {0}", config.VerweildauerVerkaufsstelle)
            sql.AppendFormat(", USER_VerweildauerEndverbraucher = {0}", config.VerweildauerEndverbraucher)
            '------------------------------------------------------------------------------------------------
            sql.AppendFormat(", USER_PreisHandelseinheit1 = {0}", Str(config.PreisHandelseinheit1))
            sql.AppendFormat(", USER_MehrproduktionZulaessig = {0}", Str(ToDBBoolean(config.MehrproduktionZulaessig)))
            sql.AppendFormat(", USER_PickPlatzID = {0}", config.PickPlatzID)
            sql.AppendFormat(", USER_IstPalettenArtikel = {0}", Str(ToDBBoolean(config.IstPalettenArtikel)))
            sql.AppendFormat(", USER_PalAssiAufteilungMengeManuell = {0}", Str(ToDBBoolean(config.IstMengenAufteilungManuell)))
            sql.AppendFormat(", USER_PAO = {0}", config.PAO)
            sql.AppendFormat(", USER_PAOHinweis = {0}", SqlStrings.ToSqlString(config.PAOHinweis))
            sql.AppendFormat(", USER_PAOME = {0}", SqlStrings.ToSqlString(config.PAOME))
            sql.AppendFormat(", USER_DruckAnalysezertifikat = {0}", config.DruckModusAnalysezertifikat)
            sql.AppendFormat(", USER_MitChargenAnalysenEK = {0}", Str(ToDBBoolean(config.MitChargenAnalysenEK)))
            sql.AppendFormat(", USER_MitChargenAnalysenVK = {0}", Str(ToDBBoolean(config.MitChargenAnalysenVK)))
            '------------------------------------------------------------------------------------------------
            sql.AppendFormat(", USER_MitQSPruefung = {0}", Str(ToDBBoolean(config.MitQSPruefung)))
            sql.AppendFormat(", USER_QSPruefungSperrgrund = {0}", SqlStrings.ToSqlString(config.QSPruefungSperrgrund))

            sql.AppendFormat(" WHERE Mandant = {0}", man.Id)
            sql.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(config.Artikelnummer))
            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
            ' Weights are stored per variant in ELBELORArtikelVarianten and are saved separately from
            ' the article row.
            SaveGewicht(man, config)
            ConfigLadungstraegerDeleteNotExistingCommand(man, config, False).ExecuteNonQuery()
            If Not config.Ladungstraeger Is Nothing AndAlso Not IsNullOrEmpty(config.Ladungstraeger.Kennzeichen) Then
                ConfigLadungstraegerSaveCommand(man, config, False, config.Ladungstraeger).ExecuteNonQuery()
            End If
            If Not config.Lagentrenner Is Nothing Then
                For Each lt As ILadungstraeger In config.Lagentrenner
                    ConfigLadungstraegerSaveCommand(man, config, False, lt).ExecuteNonQuery()
                Next
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Updates the eight weight columns of exactly one variant, keyed by mandant, article number
    ''' and AuspraegungId. Every weight is written, zero included. No row is inserted when the
    ''' variant row does not exist.
    ''' </summary>
    Public Shared Sub SaveGewicht(ByVal man As Mandant, ByVal config As EtikettenConfig)
        Dim sql As New Text.StringBuilder
        Try
            sql.Append(" UPDATE ELBELORArtikelVarianten SET ")
            sql.AppendFormat(" USER_GewichtBasisNetto = {0}", Str(config.GewichtBasisNetto))
            sql.AppendFormat(", USER_GewichtBasisBrutto = {0}", Str(config.GewichtBasisBrutto))
            sql.AppendFormat(", USER_GewichtLMENetto = {0}", Str(config.GewichtLMENetto))
            sql.AppendFormat(", USER_GewichtLMEBrutto = {0}", Str(config.GewichtLMEBrutto))
            sql.AppendFormat(", USER_GewichtVKNetto = {0}", Str(config.GewichtVKNetto))
            sql.AppendFormat(", USER_GewichtVKBrutto = {0}", Str(config.GewichtVKBrutto))
            sql.AppendFormat(", USER_GewichtVPNetto = {0}", Str(config.GewichtVPNetto))
            sql.AppendFormat(", USER_GewichtVPBrutto = {0}", Str(config.GewichtVPBrutto))
            sql.AppendFormat(" WHERE Mandant = {0}", man.Id)
            sql.AppendFormat(" AND Artikelnummer = {0}", SqlStrings.ToSqlString(config.Artikelnummer))
            sql.AppendFormat(" AND AuspraegungId = {0}", config.AuspraegungId)
            man.MainDevice.GenericConnection.ExecuteNonQuery(sql.ToString)
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Builds one upsert for a carrier or separator, keyed by type and code plus the article key
    ''' and, with mitKonto, the account. An existing row gets only Berechnungsart and AnzahlFaktor
    ''' updated; otherwise a full row is inserted. The column and parameter lists come from one
    ''' template, so they stay aligned.
    ''' </summary>
    Private Shared Function ConfigLadungstraegerSaveCommand(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal mitKonto As Boolean, ByVal lt As ILadungstraeger) As IGenericCommand
        Dim sql As New Text.StringBuilder
        Dim where As String
        Dim table As String
        If mitKonto Then
            table = "abaPalEtikettenConfigLadungstraeger"
            where = "Mandant = @Mandant AND Kto = @Kto AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Ladungstraeger = @Ladungstraeger AND Typ = @Typ"
        Else
            table = "abaArtikelLadungstraeger"
            where = "Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID AND Ladungstraeger = @Ladungstraeger AND Typ = @Typ"
        End If
        ' The existence test and the insert or update run inside one SQL batch, with the same
        ' WHERE text used for the test and the update.
        sql.AppendFormat("IF NOT EXISTS (SELECT 1 FROM {0} WHERE {1})", table, where)
        sql.Append(" BEGIN ")
        sql.AppendFormat(" INSERT INTO {0} ( ", table)
        sql.Append(ConfigLadungstraegerSqlInsertCommandFields(mitKonto))
        sql.Append(") VALUES (")
        sql.Append(ConfigLadungstraegerSqlInsertCommandValues(mitKonto))
        sql.Append(")")
        sql.Append(" END ")
        sql.Append(" ELSE ")
        sql.Append(" BEGIN ")
        sql.AppendFormat(" UPDATE {0} SET ", table)
        sql.Append(ConfigLadungstraegerSqlUpdateCommandText())
        sql.AppendFormat(" WHERE {0}", where)
        sql.Append(" END ")



        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        ' Parameters are added after the SQL text is built. The fill method supplies every name
        ' used by the IF, INSERT and UPDATE parts.
        ConfigLadungstraegerFillCommand(man, config, lt, cmd)
        Return cmd
    End Function
    ''' <summary>
    ''' Replaces the carrier with lt without any lookup, and passing Nothing removes it. The
    ''' function returns True unless the assignment throws.
    ''' </summary>
    Public Shared Function SetLadungstraeger(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal lt As Ladungstraeger) As Boolean

        Try
            config.Ladungstraeger = lt
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' An empty code removes the carrier, and does nothing when no carrier with a code is set. Any
    ''' other code is resolved through LadungstraegerDataProvider. When that lookup finds nothing,
    ''' the carrier becomes Nothing and True is still returned.
    ''' </summary>
    Public Shared Function SetLadungstraeger2(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal kennzeichen As String) As Boolean
        Try
            If String.IsNullOrEmpty(kennzeichen) Then
                If Not config.Ladungstraeger Is Nothing AndAlso Not String.IsNullOrEmpty(config.Ladungstraeger.Kennzeichen) Then
                    config.Ladungstraeger = Nothing
                End If
            Else
                config.Ladungstraeger = LadungstraegerDataProvider.GetLadungstraeger(man, kennzeichen)
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Creates the separator collection if needed and merges ltCol into it through
    ''' LadungstraegerCollection.Merge. The function returns True unless Merge throws.
    ''' </summary>
    Public Shared Function SetLagentrenner(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal ltCol As LadungstraegerCollection) As Boolean
        Try
            If config.Lagentrenner Is Nothing Then
                config.Lagentrenner = New LadungstraegerCollection
            End If
            config.Lagentrenner.Merge(ltCol)
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Adds a separator by code, or clears all separators when the code is empty. It returns False,
    ''' leaving the collection unchanged, when the code is already present or
    ''' LagentrennerDataProvider finds nothing. A new separator is added with Berechnungsart JedeX
    ''' and AnzahlFaktor 1, overwriting whatever the lookup returned.
    ''' </summary>
    Public Shared Function SetLagentrenner2(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal kennzeichen As String) As Boolean
        Try
            If config.Lagentrenner Is Nothing Then
                config.Lagentrenner = New LadungstraegerCollection
            End If
            If String.IsNullOrEmpty(kennzeichen) Then
                If Not config.Lagentrenner Is Nothing Then
                    config.Lagentrenner.Clear()
                End If
            Else
                If Not config.Lagentrenner Is Nothing Then
                    If config.Lagentrenner.ContainsLagentrenner(kennzeichen) Then
                        Return False
                    Else
                        Dim lt As Ladungstraeger = LagentrennerDataProvider.GetLagentrenner(man, kennzeichen)
                        If lt Is Nothing Then
                            Return False
                        End If
                        lt.Berechnungsart = PalettenEnum.LadungstraegerBerechnungsart.JedeX
                        lt.AnzahlFaktor = 1
                        config.Lagentrenner.Merge(lt)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes every carrier and separator row of the article variant; with mitKonto, only those of
    ''' config.Kto. Kto is appended as a parameter in both cases, although the article table's WHERE
    ''' does not use it.
    ''' </summary>
    Private Shared Function ConfigLadungstraegerSqlDeleteCommand(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal mitKonto As Boolean) As IGenericCommand
        Dim sql As New Text.StringBuilder
        Dim where As String
        Dim table As String
        If mitKonto Then
            table = "abaPalEtikettenConfigLadungstraeger"
            where = "Mandant = @Mandant AND Kto = @Kto AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID"
        Else
            table = "abaArtikelLadungstraeger"
            where = "Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID"
        End If
        sql.AppendFormat("DELETE FROM {0} WHERE {1}", table, where)
        Dim cmd As IGenericCommand = man.MainDevice.GenericConnection.CreateSqlStringCommand(sql.ToString)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Kto", GetType(String), config.Kto)
        cmd.AppendInParameter("Artikelnummer", GetType(String), config.Artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Int32), config.AuspraegungId)
        Return cmd
    End Function
    ''' <summary>
    ''' Returns one command with two DELETEs that remove stored rows the config no longer holds. The
    ''' first deletes Typ 0 rows except the current carrier code. The second deletes Typ 1 rows
    ''' except the codes in config.Lagentrenner. An empty list drops the NOT IN, so all rows of that
    ''' type go. Example: separators A and B, with C stored, delete only C.
    ''' </summary>
    Public Shared Function ConfigLadungstraegerDeleteNotExistingCommand(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal mitKonto As Boolean) As IGenericCommand
        Dim result As IGenericCommand
        Dim sql As New Text.StringBuilder
        Dim sqlLagentrenner As New Text.StringBuilder
        Dim sqlLadungstraegerIn As New Text.StringBuilder
        Dim sqlLagentrennerIn As New Text.StringBuilder
        Dim where As String
        Dim table As String
        If mitKonto Then
            table = "abaPalEtikettenConfigLadungstraeger"
            where = "Mandant = @Mandant AND Kto = @Kto AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID"
        Else
            table = "abaArtikelLadungstraeger"
            where = "Mandant = @Mandant AND Artikelnummer = @Artikelnummer AND AuspraegungID = @AuspraegungID"
        End If
        sql.AppendFormat("DELETE FROM {0}", table)
        sql.AppendFormat(" WHERE {0}", where)
        ' The base DELETE is copied before any type filter is appended, so both statements share
        ' the key filter but carry their own type and code conditions.
        sqlLagentrenner.Append(sql)
        Dim lt As ILadungstraeger
        ' At most the single carrier code can enter the first NOT IN list. A carrier without a
        ' code leaves the list empty, so every Typ 0 row is deleted.
        If Not config.Ladungstraeger Is Nothing AndAlso Not IsNullOrEmpty(config.Ladungstraeger.Kennzeichen) Then
            lt = config.Ladungstraeger
            If sqlLadungstraegerIn.Length > 0 Then
                sqlLadungstraegerIn.Append(", ")
            End If
            sqlLadungstraegerIn.Append(SqlStrings.ToSqlString(lt.Kennzeichen))
        End If
        sql.Append(" AND Typ = @Typ0")
        If sqlLadungstraegerIn.Length > 0 Then
            sql.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlLadungstraegerIn.ToString)
        End If
        If Not config.Lagentrenner Is Nothing Then
            For Each lt In config.Lagentrenner
                ' Separators without a code are not listed, so they protect no stored row from
                ' deletion.
                If Not IsNullOrEmpty(lt.Kennzeichen) Then
                    If sqlLagentrennerIn.Length > 0 Then
                        sqlLagentrennerIn.Append(", ")
                    End If
                    sqlLagentrennerIn.Append(SqlStrings.ToSqlString(lt.Kennzeichen))
                End If
            Next
        End If
        sqlLagentrenner.Append(" AND Typ = @Typ1")
        If sqlLagentrennerIn.Length > 0 Then
            sqlLagentrenner.AppendFormat(" AND Ladungstraeger NOT IN ({0})", sqlLagentrennerIn.ToString)
        End If
        Dim s As New Text.StringBuilder
        ' Both DELETEs are joined with semicolons into one command text, so a single
        ' ExecuteNonQuery runs them together.
        s.Append(sql)
        s.Append(";")
        s.AppendLine()
        s.Append(sqlLagentrenner)
        s.Append(";")
        result = man.MainDevice.GenericConnection.CreateSqlStringCommand(s.ToString, True)
        result.AppendInParameter("Mandant", GetType(Int16), man.Id)
        result.AppendInParameter("Kto", GetType(String), config.Kto)
        result.AppendInParameter("Artikelnummer", GetType(String), config.Artikelnummer)
        result.AppendInParameter("AuspraegungID", GetType(Int32), config.AuspraegungId)
        ' Typ0 and Typ1 are bound as Int16 values 0 and 1, the same type FillCommand uses for Typ.
        result.AppendInParameter("Typ0", GetType(Int16), CShort(0))
        result.AppendInParameter("Typ1", GetType(Int16), CShort(1))
        Return result
    End Function
    ''' <summary>
    ''' Only Berechnungsart and AnzahlFaktor change on an existing row. The key columns form the
    ''' WHERE and are never updated.
    ''' </summary>
    Private Shared Function ConfigLadungstraegerSqlUpdateCommandText() As String
        Dim sql As New Text.StringBuilder
        sql.Append(" Berechnungsart = @Berechnungsart ")
        sql.Append(", AnzahlFaktor = @AnzahlFaktor ")
        Return sql.ToString
    End Function
    Private Shared Function ConfigLadungstraegerSqlInsertCommandTemplate(ByVal mitKonto As Boolean) As String
        Dim sql As New Text.StringBuilder
        sql.Append(" {0}Mandant")
        If mitKonto Then
            sql.Append(", {0}Kto")
        End If
        sql.Append(", {0}Artikelnummer")
        sql.Append(", {0}AuspraegungID")
        sql.Append(", {0}Ladungstraeger")
        sql.Append(", {0}Typ")
        sql.Append(", {0}AnzahlFaktor")
        sql.Append(", {0}Berechnungsart")
        Return sql.ToString
    End Function
    ''' <summary>
    ''' The parameters of ConfigLadungstraegerSaveCommand; Kto is always added, without mitKonto the SQL does not
    ''' reference it.
    ''' </summary>
    Private Shared Sub ConfigLadungstraegerFillCommand(ByVal man As Mandant, ByVal config As EtikettenConfig, ByVal lt As ILadungstraeger, ByVal cmd As IGenericCommand)
        cmd.AppendInParameter("Mandant", GetType(Int16), man.Id)
        cmd.AppendInParameter("Kto", GetType(String), config.Kto)
        cmd.AppendInParameter("Artikelnummer", GetType(String), config.Artikelnummer)
        cmd.AppendInParameter("AuspraegungID", GetType(Int32), config.AuspraegungId)
        cmd.AppendInParameter("Ladungstraeger", GetType(String), lt.Kennzeichen)
        cmd.AppendInParameter("Typ", GetType(Int16), CShort(lt.Typ))
        cmd.AppendInParameter("AnzahlFaktor", GetType(Int32), lt.AnzahlFaktor)
        cmd.AppendInParameter("Berechnungsart", GetType(Int16), CShort(lt.Berechnungsart))
    End Sub
    Private Shared Function ConfigLadungstraegerSqlInsertCommandFields(ByVal mitKonto As Boolean) As String
        ' An empty prefix turns the template into the plain column list of the INSERT.
        Return String.Format(ConfigLadungstraegerSqlInsertCommandTemplate(mitKonto), "")
    End Function
    Private Shared Function ConfigLadungstraegerSqlInsertCommandValues(ByVal mitKonto As Boolean) As String
        ' The "@" prefix turns the same template into the parameter list, matching the column list
        ' one to one.
        Return String.Format(ConfigLadungstraegerSqlInsertCommandTemplate(mitKonto), "@")
    End Function

#End Region

End Class
