// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.BelegSpeicherstatus (save state of a document;
// moved here from BelegEngine/Beleg.cs, the namespace its callers name).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum BelegSpeicherstatus { Neu = 0, Gespeichert = 1, Geparkt = 2, SpeichermodusGeparkt = Geparkt }
}
