// Stand-in for the Renlarex host: EntityExt.Attach binds a business object to the company it is worked in
// (078 attaches a new production order before recalculating it).
namespace Renlarex.OfficeLine.Engine
{
    public static class EntityExt
    {
        public static void Attach(Renlarex.OfficeLine.Pps.Fertigungsauftrag.Beleg beleg, Mandant mandant) => beleg.Attach(mandant);
    }
}
