' The add-on's enumerations under belnetor.OfficeLine.Integration.abaEnum, which 012, 015, 019, 129, 140, 143 and 147
' name and no folder defines. The print mode (property 40029) is known under the names of several versions: names of
' one value mean the same split between the print add-in and the report engine. Release status, weights, dimensions
' and layers are those of pallets and batches (129 and the RENROZO folders).
Public Class abaEnum

    ''' <summary>How reports are printed (property 40039: -1 = Excel).</summary>
    Public Enum DruckModusBerichte
        Standard = 0
        Excel = 1
        Designer = 2
    End Enum

    ''' <summary>Which documents the print add-in prints (property 40029); the report engine prints the others.</summary>
    Public Enum DruckModusAbf
        ''' <summary>The add-in prints nothing; the report engine prints all.</summary>
        PrintOff = 0
        MitOhneSage100 = PrintOff
        ReportEngine_All = PrintOff
        ''' <summary>The add-in prints purchase documents (4100).</summary>
        PrintRv = 1
        Sage100 = PrintRv
        ReportEngine_VK = PrintRv
        ''' <summary>The add-in prints sales documents (4000).</summary>
        PrintRvb = 2
        Ohne = PrintRvb
        ReportEngine_EK = PrintRvb
        ''' <summary>The add-in prints both.</summary>
        PrintBoth = 3
        MitSage100 = PrintBoth
        ReportEngine_KD = PrintBoth
        ''' <summary>The report engine decides.</summary>
        Auto = 4
    End Enum

    ''' <summary>Release state of batches, pallets and serial numbers (180 ISollCharge.FreigabeStatus); the numbers that
    ''' belnetor.Shared.FreigabeStatus (109) and the MdeNext data (122) store for the same states.</summary>
    Public Enum abaFREIGABE_STATUS As Short
        UNBEKANNT = 0
        GESPERRT = 1
        UNBEPROBT = 2
        FREIGEGEBEN = 3
        ''' <summary>Names of other versions (131, 138, 162).</summary>
        NichtFreigegeben = GESPERRT
        Nicht_freigegeben = GESPERRT
        Eingeschränkt = GESPERRT
        FreigegebenZumDruck = FREIGEGEBEN
        Preset_freigegeben = FREIGEGEBEN
        Undefined = UNBEKANNT
        Ungeprueft = UNBEPROBT
        SONDERFREIGABE = 4
        ''' <summary>Names of the MDE release (015): no release yet, awaiting the batch release.</summary>
        KeineFreigabe = UNBEKANNT
        Chargenfreigabe = UNBEPROBT
        ''' <summary>Names of 173: batch/pallet states of other versions; the scrapped batch counts as released.</summary>
        CHARGE_FREIGEGEBEN = FREIGEGEBEN
        CHARGE_GESPERRT = GESPERRT
        SPERRE = GESPERRT
        Gesperrter_Bestand = GESPERRT
        Freigegebener_Bestand = FREIGEGEBEN
        Fuer_Weiterverarbeitung_zugelassen = FREIGEGEBEN
        WA_FREIGEGEBEN = FREIGEGEBEN
        Freigeschaltet = FREIGEGEBEN
        SONDERFREIGEGEBEN = SONDERFREIGABE
        STORNIERT = SONDERFREIGABE
        UNGEPRÜFT = UNBEPROBT
        Automatik = UNBEKANNT
        AutomatikGesperrt = UNBEPROBT
        CHARGE_VERSCHROTTET_ZW_REJ = 5
        ''' <summary>Names of 019 (pallets); the two Nachgefordert states stay distinct (Palette.FreigabeStatus
        ''' compares them with the others).</summary>
        abaFreigabe_Unbekannt = UNBEKANNT
        abaFreigabe_Ja = FREIGEGEBEN
        abaFreigabe_Nein = GESPERRT
        Neu = UNBEKANNT
        None = UNBEKANNT
        NOT_SPECIFIED = UNBEKANNT
        NOT_FREIGOEGEBEN = GESPERRT
        Freigabe = FREIGEGEBEN
        FREIGABE_FREIGEGEBEN = FREIGEGEBEN
        Sperrung = GESPERRT
        FREIGABE_GESPERRT_GRUND = GESPERRT
        FREIGABE_GESPERRT_MANUELL = GESPERRT
        NachgefordertAngefordert = 6
        NachgefordertFreigegeben = 7
        ''' <summary>Names of 097 (pallet capture screens).</summary>
        abaFREIGABE_STATUS_UNBEKANNT = UNBEKANNT
        abaFREIGABE_STATUS_GESPERRT = GESPERRT
        abaFREIGABE_STATUS_UNBEPROBT = UNBEPROBT
        abaFREIGABE_STATUS_FREIGEGEBEN = FREIGEGEBEN
        abaFREIGABE_STATUS_SONDERFREIGABE = SONDERFREIGABE
        ''' <summary>Name of the MDE pallets (016).</summary>
        frei = FREIGEGEBEN
        ''' <summary>Names of the serial numbers (141).</summary>
        FA_FREI = FREIGEGEBEN
        FA_GESPERRT = GESPERRT
        FA_SONDERFREIGABE_AKTIV = SONDERFREIGABE
        NichtGepreuft = UNBEPROBT
        ''' <summary>Names of the pallet label job (151): no company default, release pending (stays distinct from
        ''' FREIGEGEBEN, the job switches on both).</summary>
        Undef = UNBEKANNT
        FreigabeAusstehend = UNBEPROBT
    End Enum

    ''' <summary>Customizing lists the pallet and batch modules fire by name (the member name is the list name,
    ''' RueckverfolgbarkeitGarritixHelper.GetDefinitionListname, 131; 015, 018, 019, 151 and 173 name them here).</summary>
    Public Enum abaGarritixListId
        RueckverfolgbarkeitPaletteVerarbeitet = 1
        PalettenStammdatenSave = 2
        garritixRueckverfolgbarkeitChargenpositionSaveBefore = 3
        garritixRueckverfolgbarkeitAnalyseWareneingangsmenge = 4
        Charge_CreateItemChargeCreate = 5
        Charge_CreateItem_ChargeCheck = 6
        Charge_CreateItem_ChargeSaved = 7
        CommonChargenEvaluation_ = 8
        RVB_ChargenMHDErmittlung = 9
        ' names of 019 (the host numbers, GarritixListId)
        PaletteV2Pos = 247
        PalettenPrint = 248
        PalettenPrintPre = 249
        RueckverfolgbarkeitAfterGenerateKommVorgang = 286
        RueckverfolgbarkeitAfterSavePalettenManager = 287
        RueckverfolgbarkeitBeforeDirectExecuteBeleg = 288
        RueckverfolgbarkeitBeforeSaveBelege = 289
        ' names of 151 (applicator import before/per pallet/after, scanned pallets of a production order)
        Applikator_Import_Paletten_vor = 10
        Applikator_Import_Paletten = 11
        Applikator_Import_Paletten_nach = 12
        RueckverfolgbarkeitScanTorsten4 = 13
    End Enum

    ''' <summary>Which weight of a pallet a value is.</summary>
    Public Enum Gewichtsangaben
        Brutto = 0
        Bruttogewicht = Brutto
        Netto = 1
        Nettogewicht = Netto
        Tara = 2
        Taragewicht = Tara
    End Enum

    ''' <summary>Which length of a pallet a value is.</summary>
    Public Enum Massangaben
        Laenge = 0
        Breite = 1
        Hoehe = 2
    End Enum

    ''' <summary>Which layer figure of a pallet a value is.</summary>
    Public Enum Lagenangaben
        AnzahlLagen = 0
        AnzahlIEKartonProLage = 1
    End Enum

    ''' <summary>How an article's serial numbers are kept (ELBELORArtikel.Nachweispflicht; 141): 0 = none.</summary>
    Public Enum SERIENNUMMERN_ARTIKEL As Short
        SN_NICHT_VER = 0
    End Enum

End Class
