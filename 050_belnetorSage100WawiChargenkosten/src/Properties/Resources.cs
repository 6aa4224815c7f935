// The strongly typed resources of this assembly (the .resx and its designer are not in the repository):
// the texts of the status line, trace log and error messages, one property per key the code uses.
namespace belnetor.Sage100.Wawi.Chargenkosten.Properties
{
    /// <summary>
    /// Each property returns a fixed German text. Texts holding {0} or {1} are composite format
    /// strings, so the caller must supply that many arguments in that order when formatting them.
    /// </summary>
    internal static class Resources
    {
        /// <summary>
        /// Needs two arguments: {0} is placed after the order word and {1} after the colon. Passing
        /// only one argument to a formatting call raises a FormatException.
        /// </summary>
        internal static string ErrKalkFA_X01_X1 => "Fehler bei der Kalkulation des Fertigungsauftrags {0}: {1}";
        /// <summary>
        /// One argument, {0}, for the order; used as an error text, unlike the status lines below.
        /// </summary>
        internal static string ErrNoKostenTraeger => "Für den Fertigungsauftrag {0} ist kein Kostenträger hinterlegt.";
        internal static string ErrNoLieferantDifferenzRM => "Für die Kostendifferenz-Rückmeldung ist kein Lieferant hinterlegt.";
        /// <summary>
        /// The status texts from here on end with an ellipsis. Those with {0} need one argument,
        /// and those without need none.
        /// </summary>
        internal static string StatusInitializingAuftragKostenTree => "Kostenbaum des Auftrags {0} wird aufgebaut...";
        internal static string StatusInitializingAuftragZusatzkosten => "Zusatzkosten des Auftrags {0} werden ermittelt...";
        internal static string StatusKalkuliereFA_X0 => "Kalkuliere Fertigungsauftrag {0}...";
        internal static string StatusSaveCalculations => "Kalkulationen werden gespeichert...";
        internal static string StatusUpdateLager => "Lagerpreise werden aktualisiert...";
        internal static string StatusUpdateManuell => "Manuelle Kosten werden aktualisiert...";
        internal static string StatusUpdatePreiseEkChargen => "Chargenpreise der Einkaufsbelege werden aktualisiert...";
        internal static string StatusUpdatePreisePpsFM => "Preise der Fertigmeldungen werden aktualisiert...";
        internal static string StatusUpdatePreisePpsFmLagerbestand => "Lagerbestandspreise der Fertigmeldungen werden aktualisiert...";
        internal static string StatusUpdatePreisePpsFmLagerbuchung => "Lagerbuchungspreise der Fertigmeldungen werden aktualisiert...";
        internal static string StatusUpdatePreisePpsMA => "Preise der Materialentnahmen werden aktualisiert...";
        internal static string StatusUpdatePreisePpsMaLagerbuchung => "Lagerbuchungspreise der Materialentnahmen werden aktualisiert...";
        internal static string StatusUpdatePreiseVK => "Verkaufspreise (Roherlös) werden aktualisiert...";
        /// <summary>
        /// A bare word with no placeholder and no ellipsis, so it can be used as text directly
        /// without formatting.
        /// </summary>
        internal static string rmMemoKostenDifferenz => "Kostendifferenz";
    }
}
