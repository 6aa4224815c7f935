// Stand-in for the Renlarex host: the company's translation service (Mandant.TranslationService). The stand-in
// holds no translations: every text comes back in the base language, as the host does for a missing entry.
namespace Renlarex.OfficeLine.Engine
{
    public class TranslationService
    {
        public string GetTranslation(string language, string text) => text;
        public string GetTranslation(string language, string text, bool cache) => text;
    }
}
