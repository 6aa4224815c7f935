namespace belnetor.RENROZO.Chargen
{
    /// <summary>
    /// Hilfsklasse zur enum-Definition für die Chargen Analysen
    /// </summary>
    public class ChargenAnalysenEnum
    {
        /// <summary>Kennz. welcher Wertepflicht bei einer Analyse verwendet werden soll</summary>
        public enum PflichtwertModus : short
        {
            /// <summary>
            /// Underlying type is short with explicit values. Renumbering changes the meaning of
            /// any stored code.
            /// </summary>
            KeinPflichtwert = 0,
            Pflichtwert = 1,
            PflichtwertInToleranz = 2,
            // name of 088: no mandatory value
            PflichtwertModusAus = KeinPflichtwert,
        }
        /// <summary>Wahltyp (Warenwirtschaft.ini - 121)</summary>
        public enum AnalysenComboboxModes
        {
            AnalysenComboboxModeOff = 0,
            AnalysenComboboxModeValueList = 1,
            AnalysenComboboxModeGroupKzUser = 2,
            AnalysenComboboxModeGroupKzOl = 3,
            // names of 088 (one case lists both group-code modes): own value list, group codes
            Custom = AnalysenComboboxModeValueList,
            Gruppenkennzeichen_Lieferant = AnalysenComboboxModeGroupKzUser,
            Gruppenkennzeichen_Kunde = AnalysenComboboxModeGroupKzOl
        }
        /// <summary>
        /// Explicit short values. Keep the numbers stable when adding modes.
        /// </summary>
        public enum AnalyseIntervallModus : short
        {
            Anzahl = 0,
            Tage = 1,
            Stunden = 2,
            // name of 088: the default with interval 0 (no interval)
            AnaIntervallModusAus = Anzahl,
        }

        // search areas and copy modes of the analysis characteristics (088/089), as 173's abaEnum.vb; Fill_Values and the
        // form modes as 088/089 name them
        public enum AnalysenMerkmaleAbfBereich
        {
            AnaMerkmAbfBereichStamm = 0,
            AnaMerkmAbfBereichEinkauf = 1,
            AnaMerkmAbfBereichVerkauf = 2
        }
        public enum AnalysenCopyModes
        {
            AnalysenCopyModeArtikel = 0,
            AnalysenCopyModeCharge = 1,
            AnalysenCopyModeKonto = 2,
            Fill_Values = 3
        }
        public enum FormModesAnalysenmerkmale : short
        {
            ArtikelAnalysenMerkmale = 0,
            ChargenAnalysen = 1,
            PpsFertigungsauftrag = 2,
            PpsRessourcenliste = 3
        }
    }
}
