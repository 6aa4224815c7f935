// Stand-in for the Renlarex host: the company settings that hold for every user (Renlarex.Core.Tools.MandantProperties,
// PropertyManager.PropertiesAllUsers), read by their property id like PropertyManager.GetValue.
namespace Renlarex.Core.Tools
{
    public class MandantProperties
    {
        private readonly PropertyManager _pm;

        public MandantProperties(PropertyManager pm) { _pm = pm; }

        /// <summary>Hand-over of invoices to accounting (property 1010).</summary>
        public short SchnittstelleRechnungswesenRechnungsuebergabe => _pm.GetShortValue(1010);

        /// <summary>Header/footer texts in process handling (property 40040).</summary>
        public short VorgangsbearbeitungKopfFusstexte => _pm.GetShortValue(40040);
    }
}
