/*
 * Builds the structure of a hand bill-of-material article: a root with quantity and factor 1, plus
 * one resource for each stock-managed bill-of-material element found for the client, article
 * number and characteristic.
 */
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    internal class ArtikelStructureHandleData : IArtikelStructureData
    {
        public ArtikelStructure GetArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante)
        {
            var ppsArtikel = new ArtikelStructure(artikel, auspraegungId, variante) { StuecklistenTyp = Stuecklistentyp.HandleStueckliste, ProMenge = 1, Factor = 1 };
            LoadHslRessourcen(man, ppsArtikel);
            return ppsArtikel;
        }

        private static bool ValidateArtikel(ArtikelItem artItem)
        {
            // Elements that cannot be loaded, or that are not stock-managed, are left out of the
            // structure.
            if (artItem == null) return false;
            if (!artItem.Lagerfuehrung) return false;

            return true;
        }

        private static void LoadHslRessourcen(Mandant man, ArtikelStructure hslArtikel)
        {
            var param = new QueryParameterList();
            param.AddClauseParameter("Mandant", man.Id);
            param.AddClauseParameter("Stueckliste", hslArtikel.ArtikelItem.Artikelnummer);
            param.AddClauseParameter("AuspraegungID", hslArtikel.AuspraegungId);

            // One query fetches all elements, and then each element's article is read separately.
            var stuecklisteArtikel = man.MainDevice.Entities.ArtikelStueckliste.GetList(param);
            foreach (var item in stuecklisteArtikel)
            {
                var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, item.Element, true);
                if (!ValidateArtikel(artItem)) continue;

                // Resources always use characteristic 0 and an empty variant. ProMenge is the
                // element quantity, or 0 when that is missing, and each resource gets its own
                // production days.
                var resource = new ArtikelStructure(artItem, 0, string.Empty) { ProMenge = item.Menge.GetValueOrDefault(), ProductionDays = PpsData.GetProductionDays(man, artItem, 0) };
                hslArtikel.Ressourcen.Add(resource);
            }
        }
    }
}
