namespace belnetor.Sage100.Integration.Telrirel.Const
{
    /// <summary>
    /// Keys for properties on document objects, used to pass flags between components.
    /// </summary>
    public static class GarritixProperties
    {
        /// <summary>
        /// Property keys on purchase/sales documents for recalculating the packaging quantity.
        /// </summary>
        public struct AbfBeleg
        {
            /// <summary>
            /// Recalc Verpackungsmenge
            /// </summary>
            public const string RecalcVerpackungsmenge = "belnetorRecalcVerpackungsmenge";

            /// <summary>
            /// Recalc-VP-Menge ignorieren.
            /// Hintergrund:
            ///     Verpackungsmengenberechnung soll (in gewissen Fällen) vermieden werden
            ///     z.B. wird trotz Pickverwaltungsengine-Bibliothek der "alte" VBA Code mit dem Aufruf von SetMengeAkPosition(dokNr) aufgerufen,
            ///     obwohl bereits Palletts gepickt wurden.
            ///     Pos-Menge wird dann neu berechnet und hierdurch dann VP-Menge für die Palletten auf NULL gesetzt...
            /// </summary>
            public const string IgnoreRecalcVerpackungsmenge = "belnetorIgnoreRecalcVpMenge";
        }

        /// <summary>
        /// Property keys for stock-take settings.
        /// </summary>
        public struct Inventur
        {
            /// <summary>
            /// Inventurmethode
            /// </summary>
            public const string InventurMethode = "belnetor_InventurMethode";

            /// <summary>
            /// Inventur ohne Paletten
            /// </summary>
            public const string InventurOhnePaletten = "belnetor_InventurOhnePaletten";
        }
    }

    /// <summary>
    /// Names of service calls that recalculate line quantity and packaging quantity from each
    /// other.
    /// </summary>
    public static class GarritixServiceCalls
    {
        /// <summary>
        /// Menge in Beleg Position berechnen/aktualisieren auf Basis der VP Menge
        /// </summary>
        public const string belnetorVkPositionRecalcMengeByVPMenge = "belnetorVkPositionRecalcMengeByVPMenge";

        /// <summary>
        /// VP Menge in Beleg  Position berechnen/Aktualisieren auf Basis der Beleg Menge
        /// </summary>
        public const string belnetorVkPositionRecalcVPMengeByMenge = "belnetorVkPositionRecalcVPMengeByMenge";

        /// <summary>
        /// Zubehör VP Menge in Beleg  Position berechnen/Aktualisieren auf Basis der Beleg Menge
        /// </summary>
        public const string belnetorVkPositionRecalcZubehoerVPMengeByMenge = "belnetorVkPositionRecalcZubehoerVPMengeByMenge";
    }

    /// <summary>
    /// Numeric IDs of client settings; they must match the IDs the settings are stored under.
    /// </summary>
    public static class Mandanteneigenschaften
    {
        /// <summary>
        /// Setting IDs for goods-receipt correction, packaging quantity mode and default quantity
        /// type on sales lines.
        /// </summary>
        public struct Integration
        {
            /// <summary>
            /// Korrektur Lagerzugang vor Beleg Warenzugang
            /// </summary>
            public const int KorrekturLagerzugangVorBelegWarenzugang = 250204306;

            /// <summary>
            /// VP Menge recalculate
            /// </summary>
            public const int CalcVPMengeInPositionModus = 250204308;

            /// <summary>
            /// MengenartAKBK
            /// </summary>
            public const int StandardMengeartVkPos = 250203711;
        }

        /// <summary>
        /// Setting ID that turns supplier consignment stock on or off.
        /// </summary>
        public struct KonsiLager
        {
            /// <summary>
            /// Lieferantenkonsignation verwenden
            /// </summary>
            public const int LieferantenKonsignationVerwenden = 250209003;
        }
    }
}
