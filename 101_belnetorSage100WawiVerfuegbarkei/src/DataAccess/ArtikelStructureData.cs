/*
 * Builds an article structure by choosing a provider from the article's bill-of-material type,
 * then adds the production days for the article and characteristic. The string overload first
 * loads the article by its number and then follows the same path.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Shared.Data;

using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    internal class ArtikelStructureData
    {
        public static ArtikelStructure GetArtikelStructure(Mandant man, ArtikelItem artItem, int auspraegungId, string variante)
        {
            var dataProvider = GetDataProvider(artItem);
            var artStructure = dataProvider.GetArtikelStructure(man, artItem, auspraegungId, variante);
            // Only the root gets its production days here; the providers set them for each
            // resource.
            artStructure.ProductionDays = PpsData.GetProductionDays(man, artItem, auspraegungId);

            return artStructure;
        }

        public static ArtikelStructure GetArtikelStructure(Mandant man, string artikel, int auspraegungId, string variante)
        {

            var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, true);

            return GetArtikelStructure(man, artItem, auspraegungId, variante);
        }

        private static IArtikelStructureData GetDataProvider(ArtikelItem artItem)
        {
            // Every type other than hand bill of materials uses the PPS provider, which also
            // handles articles that have no bill of materials.
            if (artItem.Stuecklistentyp != (short)Stuecklistentyp.HandleStueckliste)
                return new ArtikelStructurePpsData();

            if (artItem.Stuecklistentyp == (short)Stuecklistentyp.HandleStueckliste)
                return new ArtikelStructureHandleData();

            return new ArtikelStructureMockData();
        }
    }
}
