/*
 * Returns a structure for the article with quantity and factor 1, typed as an article bill of
 * materials, with no resources loaded.
 */
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    internal class ArtikelStructureMockData : IArtikelStructureData
    {
        public ArtikelStructure GetArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante)
        {
            var ppsArtikel = new ArtikelStructure(artikel, auspraegungId, variante) { StuecklistenTyp = Stuecklistentyp.Artikelstueckliste, ProMenge = 1, Factor = 1 };
            return ppsArtikel;
        }
    }
}
