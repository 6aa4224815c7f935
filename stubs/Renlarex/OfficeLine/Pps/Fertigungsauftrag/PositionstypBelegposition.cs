// Stand-in for the Renlarex host: the kind of a production-order position (Renlarex.OfficeLine.Pps.Fertigungsauftrag.PositionstypBelegposition).
namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public enum PositionstypBelegposition
    {
        Materialposition = 0,
        Ressourceposition = 1
    }
}
