namespace belnetor.Mde.Next
{
    // Value sets the app reads from article user fields, document-type settings and positions.
    // Where a caller compares with a numeric column the members are constants of that column's
    // type; the numbers follow the code's own comments where it gives them, else the order of use.

    public enum ArtikelVerweildauerModus : short { None = 0, Verweildauer = 1, Restlaufzeit = 2 }

    public static class ArtikelposChargenpflichtEnum { public const short FreieWahl = 2; }

    public static class BelegartenChargenpflicht { public const int Verbindlich = 1; }

    public static class BestandswirkungType { public const short AmLagerplatz = 0; }

    public static class MdeBestandswirkung { public const int Abgang = 0; }

    public enum ChargenFreigabestatus { Offen = 0, Freigegeben = 1, Gesperrt = 2, Warnung = 3 }

    // abaAnalysenMerkmale.Type holds the ERP's user-field type codes (152 UserDefinedFieldTypEnum), as the analysis check reads it
    public enum MerkmalTyp : short { String = 10, Text = 12, Int = 4, Short = 3, Bool = 1, DateTime = 8 }

    public static class ReservierungCheckMode { public const short Ignore = 0; public const short Warning = 1; }

    public static class ReservierungMode { public const short Ignore = 0; public const short Warning = 1; }

    public static class ReservierungenModes { public const short UserSelection = 2; }

    public static class PalInPalWirkungen { public const int Aufloesen = 4; public const int VaterpositionAufloesen = 5; }

    public static class LagerplatzABCArtikel { public const short Mischartikel = 1; }

    public static class OnlineKommMasterModus { public const short Je_Artikel = 1; }

    // FavoritTyp has no member for a form switch; it is the next value after the four kinds.
    public static class MdeBelegArtFavoritenTypEnum { public const belnetor.Mde.Next.Data.FavoritTyp Formularschalter = (belnetor.Mde.Next.Data.FavoritTyp)4; }

    public static class MdeBelegPositionLadungstraegerTypen { public const short Versandeinheit = 1; }

    public static class MdeLadungstraegerTyp { public const short BelegPosition = 1; }

    public static class MdeBelegartBestandTyp { public const short Hauptartikel = 0; }

    public enum SubmitType { NoSubmit, Regular }

    public enum SuggestPositionType { JustSkip, OnlyKomi }

    public enum MdeInputChangeResult { NoChange, Change }

    /// <summary>Focus keys of the capture page (ErfassungPositionenPage.SetFocus).</summary>
    public static class BelegConstants
    {
        public const string ScannerArtikel = "NVEFocus";
        public const string ScannerLpEntry = "LagerFocus";
        public const string ScannerMenge = "MengeFocus";
    }
}

namespace belnetor.Mde.Next
{
    public static class ZeitErfassungsModus { public const short Aus = 0; }

    /// <summary>0: the target document comes from the local copy; above 0 it is built online.</summary>
    public static class OnlineAbfBelegModus { public const short LocaleQuelle = 0; }

    public static class enSollSeriennummernModus { public const short KeinAbgleich = 0; public const short SollWarnung = 1; }

    // Ids of document-type properties (MdeBelegartenItem.GetProperty) that the code names; no file
    // gives their numbers, so they take ids of their own (an unset property reads as its default).
    public static class KnownBelegartUserDefinedFieldItems { public const int ChargenbarcodeRegex = 19001; }

    public static class MdeBelegartEigenschaft
    {
        public const int FaAuswahlBySSCC = 19002;
        public const int AuftragsAuswahlBySSCC = 19003;
        public const int NurArtikelSplitten = 19004;
    }

    public static class eBelegartProperties
    {
        public const int CodePageCharge = 19005;
        public const int VorschlagValuesLastPositionMode = 19006;
        public const int VorschlagValuesExternLastPositionMode = 19007;
    }

    public static class BelegartProperties { public const int ExtraLpScannenAktiv = 19008; }

    public static class MdeBelegArtProperties
    {
        public const int ErfassungMengenartenCount = 19009;
        public const int VerbucheSollpositionenPruefeRest = 19010;
    }
}
