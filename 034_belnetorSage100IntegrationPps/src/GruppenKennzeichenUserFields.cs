namespace belnetor.Sage100.Integration.Pps
{
    /// <summary>
    /// Alle benutzerdefinierten Felder, die für die Organisation der Produktion verwendet werden können.
    /// </summary>
    /// <remarks>
    /// Die Benutzerdefinierten Felder sind als Zeichenfolgen-Konstanten abgelegt.
    /// </remarks>
    public static class GruppenKennzeichenUserFields
    {
        /// <summary>
        /// Benutzerdefiniertes Feld für den Modus für retrogrades Buchen.
        /// </summary>
        public const string UserModusRetrogradBuchen = "USER_ModusRetrogradBuchen";

    }
}
