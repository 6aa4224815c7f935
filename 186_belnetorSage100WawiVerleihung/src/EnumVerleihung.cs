namespace belnetor.Sage100.Wawi.Verleihung
{
    /// <summary>
    /// EnumVerleihung
    /// </summary>
    public static class EnumVerleihung
    {
        /// <summary>
        /// Verleihbasis
        /// </summary>
        public enum VerleihBasis
        {
            /// <summary>
            /// Alle Artikel
            /// </summary>
            AlleArtikel = -1,

            /// <summary>
            /// Nur Verleihartikel
            /// </summary>
            NurVerleihartikel = 0
        }

        /// <summary>
        /// Verleihwirkung der Belegbewegung
        /// </summary>
        public enum VerleihWirkung
        {
            /// <summary>
            /// Keine
            /// </summary>
            None = 0,

            /// <summary>
            /// Verleihung
            /// </summary>
            Verleihung = +1,

            /// <summary>
            /// Rücknahme
            /// </summary>
            Rücknahme = 2
        }
    }
}
