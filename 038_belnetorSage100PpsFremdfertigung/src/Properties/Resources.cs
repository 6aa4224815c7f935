namespace belnetor.Sage100.Pps.Fremdfertigung.Properties
{
    /// <summary>
    /// Texts of the outsourced-manufacturing builders.
    /// </summary>
    internal static class Resources
    {
        internal static string warnCheckManuell => "Der Fertigungsauftrag ist bereits begonnen und kann nicht automatisch geändert werden. Bitte manuell prüfen.";
    }
}
