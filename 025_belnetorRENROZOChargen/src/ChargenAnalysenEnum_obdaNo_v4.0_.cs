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
        }
        /// <summary>Wahltyp (Warenwirtschaft.ini - 121)</summary>
        public enum AnalysenComboboxModes
        {
            AnalysenComboboxModeOff = 0,
            AnalysenComboboxModeValueList = 1,
            AnalysenComboboxModeGroupKzUser = 2,
            AnalysenComboboxModeGroupKzOl = 3
        }
        /// <summary>
        /// Explicit short values. Keep the numbers stable when adding modes.
        /// </summary>
        public enum AnalyseIntervallModus : short
        {
            Anzahl = 0,
            Tage = 1,
            Stunden = 2,
        }
    }
}
