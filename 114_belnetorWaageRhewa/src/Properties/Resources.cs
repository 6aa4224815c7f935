/*
 * Fixed error texts of the Rhewa driver, exposed as read-only properties. None of these texts
 * takes a format argument, so they can be shown unchanged.
 */
namespace belnetor.Waage.Rhewa.Properties
{
    /// <summary>
    /// Message texts of the Rhewa driver.
    /// </summary>
    internal static class Resources
    {
        internal static string ErrUnsuccessful => "Befehl nicht erfolgreich ausgeführt.";
        internal static string ErrWrongReplyLength => "Falsche Länge der Antwort.";
        internal static string ErrUnknownCommand => "Unbekannter Befehl.";
        internal static string ErrNoStopChar => "Kein Endezeichen empfangen.";
        internal static string ErrIncompleteFeedback => "Unvollständige Rückmeldung der Waage.";
    }
}
