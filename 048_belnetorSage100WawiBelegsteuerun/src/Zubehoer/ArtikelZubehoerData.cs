/*
 * Loads accessory links for an origin item and variant from ELBELORArtikelZubehoer and replaces
 * each group link with the links stored under that group's number. It then attaches the tier rows
 * from ELBELORArtikelZubehoerStaffel, fetched in a single query for all link IDs. Properties
 * marked SqlIgnoreProperty are filled in code, not mapped from columns.
 * ArtikelZubehoerItem.CalculateMenge later turns an origin quantity or price into the accessory
 * quantity.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.Belegsteuerung.Zubehoer
{
    /// <summary>
    /// One accessory link read from ELBELORArtikelZubehoer. It ties an origin item and variant to an
    /// accessory item or accessory group. The link also carries how the accessory quantity is
    /// worked out and where its price comes from.
    /// </summary>
    public class ArtikelZubehoerItem
    {
        public int ZubehoerID { get; set; }
        public short Mandant { get; set; }
        public ZubehoerArt? UrsprungsArt { get; set; }
        public string Ursprungsnummer { get; set; }
        public int? UrsprungsAuspraegungID { get; set; }
        public ZubehoerArt? ZubehoerArt { get; set; }
        public string Zubehoernummer { get; set; }
        public int? ZubehoerAuspraegungID { get; set; }
        public short Automatisch { get; set; }
        public ZubehoerMengenberechnung? Mengenberechnung { get; set; }
        public decimal? MengenFaktor { get; set; }
        public string Basismengeneinheit { get; set; }
        public ZubehoerPreisgrundlagen? Preisgrundlagen { get; set; }
        public decimal? ManuellerPreis { get; set; }
        public int PreislisteID { get; set; }

        [SqlIgnoreProperty]
        public IEnumerable<ArtikelZubehoerStaffelItem> Staffeln { get; set; }

        private bool _selected;
        [SqlIgnoreProperty]
        public bool Selected
        {
            // A link with Automatisch == -1 always reads as selected, whatever was assigned.
            get => _selected || Automatisch == -1;
            set => _selected = value;
        }
        /// <summary>
        /// Requires Staffeln to be assigned for the tier modes, as GetZubehoer does. A null factor
        /// counts as 0. Example: origin quantity 3 with factor 1.5 gives Ceiling(4.5) = 5 when
        /// rounding up and Floor(4.5) = 4 when rounding down.
        /// </summary>
        public decimal CalculateMenge(decimal ursprungsMenge, decimal ursprungsPreis)
        {
            switch(Mengenberechnung)
            {
                case ZubehoerMengenberechnung.FaktorAufrunden:
                    return System.Math.Ceiling(ursprungsMenge * MengenFaktor.GetValueOrDefault());
                case ZubehoerMengenberechnung.FaktorAbrunden:
                    return System.Math.Floor(ursprungsMenge * MengenFaktor.GetValueOrDefault());
                case ZubehoerMengenberechnung.Mengenstaffel:
                    // Takes the tier with the highest threshold not above the origin quantity.
                    // With tiers 1→2 and 10→5, a quantity of 7 yields 2 and 12 yields 5. A
                    // quantity below every threshold, or a tier without an accessory quantity,
                    // yields 0.
                    return Staffeln.Where(p => ursprungsMenge >= p.UrsprungMengePreis).OrderByDescending(p => p.UrsprungMengePreis).FirstOrDefault()?.ZubehoerMenge.GetValueOrDefault() ?? 0;
                case ZubehoerMengenberechnung.Preisstaffel:
                    // Same tier selection as above, but compared against the origin price instead
                    // of the quantity.
                    return Staffeln.Where(p => ursprungsPreis >= p.UrsprungMengePreis).OrderByDescending(p => p.UrsprungMengePreis).FirstOrDefault()?.ZubehoerMenge.GetValueOrDefault() ?? 0;
                case ZubehoerMengenberechnung.Unknown:
                case ZubehoerMengenberechnung.Manuell:
                default:
                    // For manual, unknown and any other mode, the factor is used as a fixed
                    // quantity, independent of the origin.
                    return MengenFaktor.GetValueOrDefault();

            }
        }
    }

    public static class ArtikelZubehoerData
    {
        public static IEnumerable<ArtikelZubehoerItem> GetZubehoer(Mandant man, string artikelnummer, int auspraegungId)
        {
            var items = GetArtikelZubehoer(man, artikelnummer, auspraegungId);
            // Returns early so the tier query is never run with an empty ID list.
            if (!items.Any())
                return items;

            var zubehoerIds = items.Select(p => p.ZubehoerID).ToArray();
            var staffelItems = GetStaffeln(man, zubehoerIds);

            foreach(var item in items)
            {
                // Each link gets only the tier rows carrying its own ZubehoerID. A link without
                // tiers gets an empty sequence.
                item.Staffeln = staffelItems.Where(p => p.ZubehoerID == item.ZubehoerID);
            }

            return items;
        }
        private static IEnumerable<ArtikelZubehoerItem> GetArtikelZubehoer(Mandant man, string artikelnummer, int auspraegungId)
        {
            var strsql = "select * from ELBELORArtikelZubehoer where Mandant=@manId and Ursprungsnummer=@artikelnummer and UrsprungsAuspraegungID=@auspraegungId";
            var items = GenericDeviceDapper.Query<ArtikelZubehoerItem>(man.MainDevice, strsql, new { manId = man.Id, artikelnummer, auspraegungId }).ToList();
            if(items.Count == 0)
                return items;
            // The ToList snapshot lets the loop change items while iterating. Rows added from a
            // group are not in the snapshot, so a group nested inside a group is kept as it is and
            // not expanded again.
            foreach (var item in items.Where(p => p.ZubehoerArt == ZubehoerArt.Gruppe).ToList())
            {
                items.Remove(item);
                // Group members are read by the group number alone, without the variant filter
                // used for the origin.
                strsql = "select * from ELBELORArtikelZubehoer where Mandant=@manId and Ursprungsnummer=@artikelnummer";
                var gruppenItems = GenericDeviceDapper.Query<ArtikelZubehoerItem>(man.MainDevice, strsql, new { manId = man.Id, artikelnummer = item.Zubehoernummer });
                items.AddRange(gruppenItems);
            }

            return items;
        }

        private static IEnumerable<ArtikelZubehoerStaffelItem> GetStaffeln(Mandant man, int[] zubehoerIds)
        {
            // Fetches the tiers of all links in one query through the ID list.
            const string strsql = "select * from ELBELORArtikelZubehoerStaffel where Mandant=@manId and ZubehoerID in @zubehoerIds";
            return GenericDeviceDapper.Query<ArtikelZubehoerStaffelItem>(man.MainDevice, strsql, new { manId = man.Id, zubehoerIds });
        }
    }
}
