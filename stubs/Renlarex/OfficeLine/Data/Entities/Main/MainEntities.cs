// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.Entities.Main.MainEntities (GenericDevice.Entities): the
// entity access of the company database: its adapter (the device) and the entity repositories the project calls.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class MainEntities
    {
        public MainEntities(GenericDevice device)
        {
            Adapter = device;
            ArtikelStueckliste = new ArtikelStuecklisteRepository(device);
        }

        public GenericDevice Adapter { get; }
        public ArtikelStuecklisteRepository ArtikelStueckliste { get; }
    }
}
