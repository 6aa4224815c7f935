// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenTools.
namespace Renlarex.OfficeLine.Pps.Ressourcenliste
{
    public class RessourcenTools
    {
    }
}
