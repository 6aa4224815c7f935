/*
 * Fixed error texts of the Mettler Toledo driver, exposed as read-only properties. None of these
 * texts takes a format argument, so they can be shown as they are.
 */
namespace belnetor.Waage.MettlerToledo.Properties
{
    /// <summary>
    /// Message texts of the Mettler Toledo driver.
    /// </summary>
    internal static class Resources
    {
        internal static string ErrCommandNotExecutable => "Befehl kann nicht ausgeführt werden.";
        internal static string ErrOverload => "Waage im Überlastbereich.";
        internal static string ErrUnderload => "Waage im Unterlastbereich.";
        internal static string ErrUnknownResponse => "Unbekannte Antwort der Waage.";
        internal static string ErrAlibiFailed => "Alibispeicher stimmt nicht mit der Wägung überein.";
    }
}
