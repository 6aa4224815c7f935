// The folder's string resources: the first commit uses Resources.X with no designer and no .resx; the texts are
// written from the key names (German, as the rest of the folder's messages).
namespace belnetor.Sage100.Wawi.RENROZO.Jobs.Properties
{
    internal static class Resources
    {
        internal static string ErrorInitArtikelOrEANNummerFailed => "Artikel oder EAN-Nummer {0} kann nicht ermittelt werden.";
        internal static string MessageProcessingApplicatorImport => "Palettenimport vom Applikator";
        internal static string InfoProcessingProcessAutoSchichtwechsel => "Automatischer Schichtwechsel";
        internal static string InfoProcessingProcessPrintChargenEtiketten => "Druck der Chargenetiketten";
        internal static string InfoProcessingProcessDeleteTempTables => "Temporäre Tabellen löschen";
    }
}
