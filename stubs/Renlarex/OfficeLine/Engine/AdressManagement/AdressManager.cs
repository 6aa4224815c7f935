// Stand-in for the Renlarex host: the address management of a company (Renlarex.OfficeLine.Engine.AdressManagement.AdressManager,
// reached as Mandant.AdressManager) with its formatter.
namespace Renlarex.OfficeLine.Engine.AdressManagement
{
    public class AdressManager
    {
        public AdressManager(Mandant mandant) { Mandant = mandant; }

        public Mandant Mandant { get; }
        public AdressFormatter AdressFormatter => new AdressFormatter();
    }
}
