// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Pps.Fertigungsauftrag.PositionstypBelegposition: the kind of a
// production-order position (BelegPosition.PositionType, from its resource type: MA material, FF external production, UA sub-order).
// The values are those 021's FertigungsPositionMover compares by number: 90/94 the kinds with a quantity per unit (material,
// external production), 95 the kind with a piece time (operations, work places).
namespace Renlarex.OfficeLine.Pps.Fertigungsauftrag
{
    public enum PositionstypBelegposition
    {
        Ressource = 95,
        ArtikelMaterial = 90,
        Materialposition = ArtikelMaterial,
        Fremdfertigung = 94,
        Unterauftrag = 96
    }
}
