/*
 * Fixed message texts of the scale library, returned as string literals from read-only properties.
 */
namespace belnetor.Waage.Core;

/// <summary>
/// Message texts of the scale library.
/// </summary>
internal static class Resource1
{
    /// <summary>
    /// {0} is a placeholder, so texts that carry it need formatting with one argument before they
    /// are shown.
    /// </summary>
    internal static string ErrProtokollRecordNotFound => "Waage: Protokollsatz {0} nicht gefunden.";
    internal static string ErrNettoNegativ => "Waage: Das Nettogewicht ist negativ.";
    internal static string ErrZaehlenReferenceNotFound => "Waage: Referenzgewicht {0} für das Zählen nicht gefunden.";
    internal static string ErrWaageNotFound => "Waage {0} nicht gefunden oder ohne Verbindungsdaten.";
}
