namespace belnetor.RENROZO.ChargenAnalysen
{
    /// <summary>
    /// Declaration of all constants used in this assembly
    /// </summary>
    public static class ChargenAnalysenConstants
    {
        /// <summary>
        /// Bezeichnung wenn keine Analyse-Referenz zugewiesen ist
        /// </summary>
        public const string AnalysenReferenzEmpty = "EMPTY";
    }
}
