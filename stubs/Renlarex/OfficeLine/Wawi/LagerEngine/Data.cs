// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.LagerEngine.Data<T>: the saving contract of the stock
// engine's objects; a booking (LagerplatzBuchung and what derives from it) saves itself through it.
namespace Renlarex.OfficeLine.Wawi.LagerEngine
{
    public interface Data<in T>
    {
        bool Save(ref Lagerplatz herkunft, ref Lagerplatz ziel, LagerJob lagerJob, bool trotzWarnungSpeichern, bool mitDispo, bool mitTransaktion, bool mitGarritix, bool nurPruefen);
    }
}
