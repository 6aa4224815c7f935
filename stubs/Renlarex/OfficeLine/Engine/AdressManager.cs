// Stand-in for the Renlarex host: the company's address services (Mandant.AdressManager), of which the callers use the
// formatter of postal addresses.
namespace Renlarex.OfficeLine.Engine
{
    public class AdressManager
    {
        public AdressFormatter AdressFormatter { get; } = new AdressFormatter();
    }
}
