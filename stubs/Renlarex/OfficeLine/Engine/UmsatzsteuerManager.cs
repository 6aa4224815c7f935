// Stand-in for the Renlarex host: the VAT codes of a company (Renlarex.OfficeLine.Engine.UmsatzsteuerManager, Mandant.UmsatzsteuerManager).
namespace Renlarex.OfficeLine.Engine
{
    public class UmsatzsteuerManager
    {
        private readonly Mandant _man;
        public UmsatzsteuerManager(Mandant man) { _man = man; }

        public Umsatzsteuer GetUmsatzsteuer(short steuercode, string wkz) => new Umsatzsteuer(_man, steuercode, wkz);
    }
}
