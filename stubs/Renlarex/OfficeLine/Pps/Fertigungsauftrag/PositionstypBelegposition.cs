// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.Fertigungsauftrag.PositionstypBelegposition: the kind of a
// production-order position (BelegPosition.PositionType, from its resource type: MA material, FF external production, UA sub-order).
namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public enum PositionstypBelegposition
    {
        Ressource = 0,
        ArtikelMaterial = 1,
        Materialposition = ArtikelMaterial,
        Fremdfertigung = 2,
        Unterauftrag = 3
    }
}
