/*
 * Declares an internal lookup that returns an ArtikelStructure for an article, an auspraegungId
 * and a variant, taking no location or date.
 */
using Renlarex.OfficeLine.Engine;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess
{
    internal interface IArtikelStructureData
    {
        ArtikelStructure GetArtikelStructure(Mandant man, ArtikelItem artikel, int auspraegungId, string variante);
    }
}
