// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Ressourcenliste.RessourcenKopf.
namespace Renlarex.OfficeLine.Pps.Ressourcenliste
{
    public class RessourcenKopf
    {
    }
}
