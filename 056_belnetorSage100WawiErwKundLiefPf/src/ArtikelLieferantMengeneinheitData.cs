/*
 * Loads supplier-specific purchase units for an article variant of a Mandant, either as a list or
 * as one row for a given unit. Rows come first from abaArtikelLieferantMengeneinheiten. When the
 * caller asks for it, ELBELORArtikelLieferant is read as a second source and its rows fill the
 * gaps. All queries filter by Mandant id, supplier account, article number and Auspraegung id, run
 * on the main device and read with readuncommitted, so uncommitted rows can appear.
 */
using belnetor.Sage100.Integration.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.ErwKundLiefPflege
{
    public static class ArtikelLieferantMengeneinheitData
    {
        /// <summary>
        /// Returns every table row for the supplier, article and variant. With the include flag it
        /// also adds rows from ELBELORArtikelLieferant whose Einkaufsmengeneinheit is not yet among
        /// the table rows. An empty result is an empty list, not null.
        /// </summary>
        public static List<ArtikelLieferantMengeneinheitItem> Get(Mandant mandant, string kto, string artikelnummer, int auspraegungId, bool inlcudeArtikelLieferantSage)
        {
            var sql = "select * from abaArtikelLieferantMengeneinheiten with (readuncommitted) where Mandant = @Mandant and Lieferant = @kto and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";
            
            var items = GenericDeviceDapper.Query<ArtikelLieferantMengeneinheitItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, kto = kto, artikelnummer = artikelnummer, auspraegungId = auspraegungId }).ToList();

            if (inlcudeArtikelLieferantSage)
            {
                var sageEntities = GetArtikelLieferantSage(mandant, kto, artikelnummer, auspraegungId);
                // The match on unit is an exact string comparison, so a table row with unit Karton
                // hides a Sage row with Karton but not one with KARTON.
                items.AddRange(sageEntities.Where(a => !items.Select(f => f.Einkaufsmengeneinheit).Contains(a.Einkaufsmengeneinheit)));
            }

            return items;
        }

        public static ArtikelLieferantMengeneinheitItem Get(Mandant mandant, string kto, string artikelnummer, int auspraegungId, string einkaufsmengeinheit, bool inlcudeArtikelLieferantSage)
        {
            var sql = "select * from abaArtikelLieferantMengeneinheiten with (readuncommitted) where Mandant = @Mandant and Lieferant = @kto and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Einkaufsmengeneinheit = @einkaufsmengeinheit";

            var item = GenericDeviceDapper.QueryFirstOrDefault<ArtikelLieferantMengeneinheitItem>(mandant.MainDevice, sql, 
                new 
                { 
                    Mandant = mandant.Id, 
                    kto = kto, 
                    artikelnummer = artikelnummer, 
                    auspraegungId = auspraegungId,
                    einkaufsmengeinheit = einkaufsmengeinheit
                });

            // A table row counts as found only when its unit is not blank. Otherwise the flag
            // decides: without it the table result is returned as is (null, or a row with a blank
            // unit); with it the Sage row replaces that result, and the Sage row can also be null.
            if (item != null && !string.IsNullOrWhiteSpace(item.Einkaufsmengeneinheit))
                return item;

            if (!inlcudeArtikelLieferantSage)
                return item;

            return GetArtikelLieferantSage(mandant, kto, artikelnummer, auspraegungId, einkaufsmengeinheit);
        }

        private static ArtikelLieferantMengeneinheitItem GetArtikelLieferantSage(Mandant mandant, string kto, string artikelnummer, int auspraegungId, string einkaufsmengeinheit)
        {
            var sql = "select * from ELBELORArtikelLieferant with (readuncommitted) where Mandant = @Mandant and Lieferant = @kto and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId and Einkaufsmengeneinheit = @einkaufsmengeinheit";

            var sageEntities = GenericDeviceDapper.QueryFirstOrDefault<ArtikelLieferantMengeneinheitItem>(mandant.MainDevice, sql, 
                new 
                { 
                    Mandant = mandant.Id, 
                    kto = kto, 
                    artikelnummer = artikelnummer, 
                    auspraegungId = auspraegungId,
                    einkaufsmengeinheit = einkaufsmengeinheit

                });

            return sageEntities;
        }

        private static IEnumerable<ArtikelLieferantMengeneinheitItem> GetArtikelLieferantSage(Mandant mandant, string kto, string artikelnummer, int auspraegungId)
        {
            var sql = "select * from ELBELORArtikelLieferant with (readuncommitted) where Mandant = @Mandant and Lieferant = @kto and Artikelnummer = @artikelnummer and AuspraegungID = @auspraegungId";

            var sageEntities = GenericDeviceDapper.Query<ArtikelLieferantMengeneinheitItem>(mandant.MainDevice, sql, new { Mandant = mandant.Id, kto = kto, artikelnummer = artikelnummer, auspraegungId = auspraegungId });

            return sageEntities;
        }
    }
}
