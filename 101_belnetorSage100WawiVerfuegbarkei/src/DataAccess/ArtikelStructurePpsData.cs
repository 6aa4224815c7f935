/*
 * Builds the structure for articles that are not hand bills of materials: a root with quantity and
 * factor 1, plus stock-managed resources. Production articles take their resources from PPS
 * resource positions, and PPS bill-of-material articles take them from the article bill of
 * materials. Other articles get no resources. A client property read by a fixed ID switches
 * resource loading off entirely when it equals 1.
 */
using System.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using ArtikelItem = belnetor.Shared.Data.ArtikelItem;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    internal class ArtikelStructurePpsData : IArtikelStructureData
    {
        public ArtikelStructure GetArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante)
        {
            var ppsArtikel = new ArtikelStructure(artikel, auspraegungId, variante) { StuecklistenTyp = Stuecklistentyp.Artikelstueckliste, ProMenge = 1, Factor = 1 };
            LoadRessourcen(man, ppsArtikel, artikel);
            return ppsArtikel;
        }

        private static bool ValidateArtikel(ArtikelItem artItem)
        {
            if (artItem == null) return false;
            // Resources that cannot be loaded, or that are not stock-managed, are skipped.
            if (!artItem.Lagerfuehrung) return false;

            return true;
        }

        private static void LoadRessourcen(Mandant man, ArtikelStructure ppsArtikel, ArtikelItem artItem)
        {
            // The same check is repeated in each loader, so each one stops on its own when called
            // directly.
            if (man.PropertyManager.GetValue(250204120).ToInt16() == 1)
                return;

            // Production articles take precedence even when their bill-of-material type is PPS.
            if (artItem.IstFertigungsartikel)
                LoadRessourcenPps(man, ppsArtikel);
            else if (artItem.Stuecklistentyp == (short)Stuecklistentyp.PpsStueckliste)
                LoadRessourcenPsl(man, ppsArtikel);
        }

        private static void LoadRessourcenPps(Mandant man, ArtikelStructure ppsArtikel)
        {
            if (man.PropertyManager.GetValue(250204120).ToInt16() == 1)
                return;

            var param = new QueryParameterList();
            param.AddClauseParameter("Mandant", man.Id);
            param.AddClauseParameter("Artikelnummer", ppsArtikel.ArtikelItem.Artikelnummer);
            param.AddClauseParameter("AuspraegungIDKopf", ppsArtikel.AuspraegungId);
            param.AddClauseParameter("Variante", ppsArtikel.Variante);
            // Reads only positions of resource type "MA" that are flagged by
            // USER_PruefungVerfuegbarkeit, matched on article, head characteristic and variant.
            param.AddClauseParameter("Ressourcetyp", "MA");
            param.AddClauseParameter("USER_PruefungVerfuegbarkeit", true.ToDBBoolean());

            var ressourcen = man.MainDevice.Entities.PpsRessourcenPositionen.GetList(param);
            foreach (var item in ressourcen)
            {
                var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, item.Ressourcenummer, true);
                if (!ValidateArtikel(artItem)) continue;

                // Quantities are multiplied by UmrechnungsFaktorLME. Menge 2, Umrechnungsfaktor
                // 1.5 and UmrechnungsFaktorLME 10 give ProMenge 20 and Factor 15. A missing value
                // makes the product 0.
                var resource = new ArtikelStructure(artItem, item.AuspraegungID.GetValueOrDefault(), item.Variante) { Factor = item.Umrechnungsfaktor.GetValueOrDefault() * artItem.UmrechnungsFaktorLME.GetValueOrDefault(), ProMenge = item.Menge.GetValueOrDefault() * artItem.UmrechnungsFaktorLME.GetValueOrDefault() };
                resource.ProductionDays = PpsData.GetProductionDays(man, artItem, item.AuspraegungID.GetValueOrDefault());
                ppsArtikel.Ressourcen.Add(resource);
            }
        }

        private static void LoadRessourcenPsl(Mandant man, ArtikelStructure ppsArtikel)
        {
            if (man.PropertyManager.GetValue(250204120).ToInt16() == 1)
                return;

            var param = new QueryParameterList();
            param.AddClauseParameter("Mandant", man.Id);
            // Unlike the PPS loader, elements are matched only on client and article number, not
            // on characteristic.
            param.AddClauseParameter("Stueckliste", ppsArtikel.ArtikelItem.Artikelnummer);

            var stuecklisteArtikel = man.MainDevice.Entities.ArtikelStueckliste.GetList(param);
            foreach (var item in stuecklisteArtikel)
            {
                var artItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, item.Element, true);
                if (!ValidateArtikel(artItem)) continue;

                // Factor is UmrechnungsFaktorLME alone, and Menge 3 with a factor of 4 gives
                // ProMenge 12.
                var resource = new ArtikelStructure(artItem, item.AuspraegungID, string.Empty) { Factor = artItem.UmrechnungsFaktorLME.GetValueOrDefault(), ProMenge = item.Menge.GetValueOrDefault() * artItem.UmrechnungsFaktorLME.GetValueOrDefault() };
                resource.ProductionDays = PpsData.GetProductionDays(man, artItem, item.AuspraegungID);
                ppsArtikel.Ressourcen.Add(resource);
            }
        }
    }
}
