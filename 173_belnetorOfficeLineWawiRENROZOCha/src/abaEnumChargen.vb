' The batch enumerations of the traceability suite (belnetor.OfficeLine.Wawi.RENROZO.Basic.abaEnumChargen), which 173 and 018
' name and no folder defines: the batch-number rule of an article (names of several versions, each its own rule), the
' date a batch number takes and the goods-issue mode of the Wareneinsatz evaluation.
Namespace Global.belnetor.OfficeLine.Wawi.RENROZO.Basic

    Public Class abaEnumChargen

        Public Enum ChargennummerRegelnArtikel
            KeineLogik = 0
            ChargennummerRegelStandard = 1
            ChargennummerRegelArtikel = 2
            ChargennummerRegelExtern = 3
            ChargennummerRegelIctGenerica = 4
            ChargennummerRegelCardtec = 5
            Numerisch_Artikel_1 = 6
            Numerisch_Artikel_2 = 7
            Vorlage_Artikel = 8
            kauf = 9
            Platzhalter = 10
            Betriebsmittel = 11
            ' names of the pallet label job (151): material batch as finished batch, the default before the article's rule is read
            ChargennummerAlsChargennummer = 12
            ChargennummernRegelnPflicht = 13
        End Enum

        Public Enum ChargennummerDatum
            aktDatum = 0
            Prodart = 1
        End Enum

        Public Enum WareneinsatzModes
            ModeWEArtikel = 0
        End Enum

    End Class

End Namespace
