using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;

namespace belnetor.OfficeLine.Integration.Paletten
{
    /// <summary>
    /// The pallet module's entry (its BasicFunctions, created by name in PalettenIntegrationFactory): the pallet manager of a
    /// document.
    /// </summary>
    public interface IBasicFunctions
    {
        IPalettenManager GetPalettenManager4AbfBeleg(Mandant man, Beleg beleg);
    }
}
