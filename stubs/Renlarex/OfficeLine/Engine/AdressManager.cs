// Stand-in for the Renlarex host: the company's address manager (Mandant.AdressManager) with its address formatter.
namespace Renlarex.OfficeLine.Engine
{
    public class AdressManager
    {
        private readonly Mandant _mandant;

        public AdressManager(Mandant mandant) { _mandant = mandant; }

        public AdressFormatter AdressFormatter => new AdressFormatter();
    }
}
