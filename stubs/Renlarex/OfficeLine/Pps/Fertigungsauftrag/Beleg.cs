// Stand-in for the Renlarex host type Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg.
namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public class Beleg
    {
    }
}
