namespace belnetor.Sage100.Wawi.Chargenkosten
{
    public static class Constants
    {
        public const string ChargenherkunftBeleg = "AKT";

        public enum ChargenPreisCalculateModus : short
        {
            /// <summary>
            /// With None the existing batch price is left as it is. OverwritePreisNull replaces a
            /// price only when it is exactly 0.
            /// </summary>
            None = 0,

            /// <summary>
            /// Chargenpreis wird immer überschrieben durch Neuberechnung
            /// </summary>
            Overwrite = 1,

            /// <summary>
            /// Chargenpreis wird überschrieben wenn der alte Preis den Wert "0" hat
            /// </summary>
            OverwritePreisNull = 2,

            /// <summary>
            /// Chargenpreis wird kalkulatorisch berechnet; der EK-Einzelpreis bleibt stehen
            /// </summary>
            Kalkulatorisch = 3
        }
    }
}
