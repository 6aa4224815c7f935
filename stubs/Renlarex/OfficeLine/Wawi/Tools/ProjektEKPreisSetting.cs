// Stand-in for the Renlarex host: how a project position finds its purchase price (Renlarex.OfficeLine.Wawi.Tools.ProjektEKPreisSetting).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum ProjektEKPreisSetting { Keine = 0, Artikel = 1, Projekt = 2 }
}
