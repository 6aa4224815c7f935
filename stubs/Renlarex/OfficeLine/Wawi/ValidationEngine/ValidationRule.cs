// Stand-in for the Renlarex host: which rules a document validation runs (Renlarex.OfficeLine.Wawi.ValidationEngine.ValidationRule).
namespace Renlarex.OfficeLine.Wawi.ValidationEngine
{
    public enum ValidationRule { Alle = 0, GARRITIX = 1 }
}
