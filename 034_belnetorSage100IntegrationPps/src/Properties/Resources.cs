// The folder's string resources: the first commit uses Resources.X with no designer and no .resx; the texts are
// written from the key names (German, as the rest of the folder's messages).
namespace belnetor.Sage100.Integration.Pps.Properties
{
    internal static class Resources
    {
        internal static string ErrorInvalidLagerplatz => "Ungültiger Lagerplatz ({0}).";
        internal static string ErrorInvalidRueckmeldungsKennzeichen => "Ungültiges Rückmeldungskennzeichen '{0}'.";
        internal static string ErrorsPPSNotLicensed => "Das Modul PPS ist nicht lizenziert.";
    }
}
