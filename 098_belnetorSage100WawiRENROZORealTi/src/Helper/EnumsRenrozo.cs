namespace belnetor.Sage100.Wawi.RENROZO.Helper
{
    public static class EnumsRenrozo
    {
        /// <summary>
        /// Document-type setting USER_ChargenAnalysenAbfrage: the batch analysis dialog is off,
        /// always on, or on when the article asks for it (USER_MitChargenAnalysenVK/EK).
        /// </summary>
        public enum ChargeAnalyseAbfrage : short
        {
            Ausschalten = 0,
            Einschalten = 1,
            ArtikelAbhaengig = 2
        }
    }
}
