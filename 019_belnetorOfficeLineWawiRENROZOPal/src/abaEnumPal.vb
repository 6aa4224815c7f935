' The pallet module's own enumerations (belnetor.OfficeLine.Wawi.RENROZO.Paletten.abaEnumPal), named by 019, 020, 072, 097
' and 151 and defined by no folder. Numbers of our own except aoAbfBereich (as 015's MdeEnum.aoAbfBereich); further names
' of one value are those other folders use for it.
Public Class abaEnumPal

    ''' <summary>Order in which pallet stock is handed out (PalPosReferenceDataProvider.GetBestand).</summary>
    Public Enum PalettenPosRefSortEnum
        None = 0
        Standard = 0            ' 097
        FIFO = 1
        Datum = 1               ' 097
        LIFO = 2
        NVE = 3
        Shippingunit = 3        ' 097
        OldestMHD = 4
        Charge = 5
        ChargeDESC = 6
        ProductionDateASC = 7
        ProductionDateDESC = 8
        MaterialchargeUndFremdfertiger = 9
        MaterialchargeDatum_FIFO_ = 10
        MaterialchargeDatumUndFremdfertiger = 11
        ProduktionsChargeDatum_FIFO_ = 12
        ByLagerPlatzAndArtikelAndCharge = 13   ' 097
    End Enum

    ''' <summary>How material for production is taken from pallets (company property 250203959).</summary>
    Public Enum PalettenPPSMaEntnahmeModeEnum
        Off = 0
        Standard = 1
        FIFO = 2
        LIFO = 3
        OldestMHD = 4
        MengeUndFifoPrioritaet = 5
        FremdFertigerNachFifoPrioritaet = 6
        PalettenWirdNachMaVbeChargeVorgebucht = 7
    End Enum

    ''' <summary>When a pallet gets a new movement id (company property 250203727).</summary>
    Public Enum PalettenBewegungsLogicEnum
        Off = 0
        ErsterZugang = 1
        ChangeLager = 2
        ChangeLagerPlatz = 3
    End Enum

    ''' <summary>Bin handling of a document's pallets (Garritix property belnetorPalettenLagerplatzHandling).</summary>
    Public Enum PalettenLagerplatzHandlingEnum
        None = 0
        VorkommisionierungVorhanden = 1
        ' names of 072: not set yet (as None), the standard handling of a consignment document
        Undefiniert = None
        Standard = 2
    End Enum

    ''' <summary>Weight calculation of a document type (user field USER_MitKalkulationGewichte).</summary>
    Public Enum KalkulationGewichte
        Keine = 0
        ImmerStammdaten = 1
        ImmerPaletten = 2
        FinalizeAufStammdaten = 3
        FinalizeAufPaletten = 4
    End Enum

    ''' <summary>Area of a document (values as 015's MdeEnum.aoAbfBereich).</summary>
    Public Enum aoAbfBereich
        AbfBereichUnknown = 0
        AbfBereichEinkauf = 1
        AbfBereichVerkauf = 2
        AbfBereichKommissionierung = 3
    End Enum

End Class
