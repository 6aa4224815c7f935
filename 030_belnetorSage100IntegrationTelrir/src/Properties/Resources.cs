// The folder's string resources: the first commit uses Resources.X with no designer and no .resx; the texts are
// written from the key names (German, as the rest of the folder's messages).
namespace belnetor.Sage100.Integration.Telrirel.Properties
{
    /// <summary>
    /// Each property returns a fixed German message. Those holding {0} or {1} are format strings,
    /// so the caller must supply that many arguments in that order.
    /// </summary>
    internal static class Resources
    {
        /// <summary>
        /// {0} is the document ID and is shown in quotes.
        /// </summary>
        internal static string ErrAbfBelegInitFailed => "Der Beleg (ID='{0}') konnte nicht initialisiert werden.";
        internal static string ErrBelegDarfNichtMehrVeraendertWerden => "Der Beleg darf nicht mehr verändert werden.";
        /// <summary>
        /// {0} is shown in quotes after the word Benutzer.
        /// </summary>
        internal static string ErrBelegGespert => "Der Beleg ist gesperrt (Benutzer '{0}').";
        /// <summary>
        /// It takes two arguments: the document date for {0}, then the business year for {1}.
        /// </summary>
        internal static string ErrBelegdatumX0AusserhalbGeschaeftsjahrX1 => "Das Belegdatum {0} liegt außerhalb des Geschäftsjahres {1}.";
        internal static string ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0Verbucht => "Der Beleg wurde bereits im Rechnungswesen in Periode {0} verbucht.";
        /// <summary>
        /// {0} is the period the document was posted in, and {1} is the document's own period.
        /// </summary>
        internal static string ErrDerBelegWurdeBereitsImRechnungswesenInPeriodeX0VerbuchtBelegPeriodeX1Gesperrt => "Der Beleg wurde bereits im Rechnungswesen in Periode {0} verbucht; die Belegperiode {1} ist gesperrt.";
        internal static string ErrInitFailed => "Initialisierung fehlgeschlagen.";
        /// <summary>
        /// It needs two arguments: the article for {0} and the bill of materials for {1}.
        /// </summary>
        internal static string ErrMengeFuerStuecklistenartikelX0Ungueltig => "Die Menge für den Stücklistenartikel {0} (Stückliste {1}) ist ungültig.";
        internal static string ErrorInitBelegart => "Die Belegart '{0}' konnte nicht initialisiert werden.";
        /// <summary>
        /// It has no placeholders, so it can be shown without formatting.
        /// </summary>
        internal static string ErrorSchlussREOffenUebernahme => "Eine Schlussrechnung kann nicht übernommen werden, solange offene Abschlagsrechnungen bestehen.";
        internal static string ErrorSchlussREUebernahme => "Die Schlussrechnung kann nicht übernommen werden.";
        internal static string WarningAngebotsgültigkeitÜberschritten => "Die Angebotsgültigkeit ({0}) ist überschritten.";
        internal static string WarningEKBelegUebernahmePPS => "Der Einkaufsbeleg gehört zum Fertigungsauftrag {0}.";
        /// <summary>
        /// {0} is a count, e.g. 3 gives "Bei 3 Projekt-Zuschlägen…".
        /// </summary>
        internal static string WarningProjektSteuercodeZuschlagChanged => "Bei {0} Projekt-Zuschlägen wurde der Steuercode geändert.";
        internal static string WarningSteuercodeZuschlagChanged => "Bei {0} Zuschlägen wurde der Steuercode geändert.";
    }
}
