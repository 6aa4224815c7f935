/*
 * Reads the current stock of one article variant for one client at pallet-position level, as flat
 * rows that callers regroup. It also defines a stock item that carries a storage-location id.
 * GetBestand builds its SQL from optional filters and picks the row order from the withdrawal
 * mode, so the order of the returned rows is the suggested withdrawal order.
 * PalPosReferenceLagerplatzItem extends the shared reference item so that its location id reaches
 * the quantity position built from it.
 */
using belnetor.Shared;
using belnetor.Shared.Data;
using Dapper;
using System.Text;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using System;

namespace belnetor.RENROZO.Paletten.Data
{
    /// <summary>
    /// One joined row per combination of pallet position, charge and serial number. Charge,
    /// ChargeMenge and Verfallsdatum are null when the position has no charge row, and Seriennummer
    /// is null when it has no serial row.
    /// </summary>
    public class PalPosRefFlatItem
    {
        public short Mandant { get; set; }
        public long Versandeinheit { get; set; }
        public short Belegjahr { get; set; }
        public int StID { get; set; }
        public decimal? MengeBasis { get; set; }
        public string Charge { get; set; }
        public DateTime? Verfallsdatum { get; set; }
        public decimal? ChargeMenge { get; set; }
        public string Seriennummer { get; set; }
        public DateTime? Herstellungsdatum { get; set; }
        public int? BewegungsId { get; set; }
        public int? LagerplatzID { get; set; }
    }


    public class PalPosReferenceLagerplatzItem : PalPosReferenceItem
    {
        //z.B. weil Bestand nach Lagerplatz gefiltert wird
        public int LagerplatzId { get; set; }

        /// <summary>
        /// MemberwiseClone copies only the references of Chargen and Seriennummern, so both are
        /// replaced by their own Clone results to keep the copy from sharing those collections with
        /// the original.
        /// </summary>
        public PalPosReferenceLagerplatzItem Clone()
        {
            var tmp = (PalPosReferenceLagerplatzItem)this.MemberwiseClone();
            tmp.Chargen = this.Chargen.Clone();
            tmp.Seriennummern = this.Seriennummern.Clone();

            return tmp;
        }

        /// <summary>
        /// Builds on the base conversion and writes LagerplatzId into its LagerPlatzId, overwriting
        /// whatever the base put there.
        /// </summary>
        public override MengePositionItem ToMengePosition()
        {
            var result = base.ToMengePosition();
            result.LagerPlatzId = LagerplatzId;

            return result;
        }
    }

    public static class PalPosReferenceData
    {
        public static IEnumerable<PalPosRefFlatItem> GetBestand(IDbConnection conn, IDbTransaction trans, short manId, string artikel, int auspraegungId, FreigabeStatus[] freigabeStatus, int[] platzIds = null, string[] chargen = null, string[] serien = null, PalettenEntnahmeMode palettenEntnahmeMode = PalettenEntnahmeMode.None)
        {
            // With mode None no query runs and an empty sequence is returned, so callers must pass
            // FIFO, LIFO or MHD to get any stock.
            if (palettenEntnahmeMode == PalettenEntnahmeMode.None)
                return Array.Empty<PalPosRefFlatItem>();

            // The left joins multiply rows: a position with 2 charge rows and 3 serial rows yields
            // 6 rows, each repeating MengeBasis. The readuncommitted hints read without waiting on
            // locks, so rows of uncommitted transactions can appear. Only pallets matching the
            // fixed Aktiv, IstGeloescht and IstInBestand values, and only positions with
            // MengeBasis above 0, are read.
            var sql = new StringBuilder(@"select p.Mandant, pp.Versandeinheit, pp.Belegjahr, pp.StID, pp.MengeBasis, ppc.Charge, c.Verfallsdatum, ppc.Menge ChargeMenge, pps.Seriennummer, p.Herstellungsdatum, p.BewegungsId, p.LagerplatzID 
from abaPaletten p with(readuncommitted) 
inner join abaPalettenPos pp with(readuncommitted)
  on p.Mandant = pp.Mandant
  and p.Versandeinheit = pp.Versandeinheit
  and p.Belegjahr = pp.Belegjahr
left join abaPalettenPosChargen ppc with(readuncommitted) 
  on pp.Mandant = ppc.Mandant
  and pp.Versandeinheit = ppc.Versandeinheit
  and pp.Belegjahr = ppc.Belegjahr
  and pp.StID = ppc.StID
left join ELBELORChargen c with(readuncommitted)
  on pp.Mandant = c.Mandant
  and pp.Artikelnummer = c.Artikel
  and pp.AuspraegungID = c.AuspraegungID
  and ppc.Charge = c.Charge
left join abaPalettenPosSerienNr pps with(readuncommitted)
  on pp.Mandant = pps.Mandant
  and pp.Versandeinheit = pps.Versandeinheit
  and pp.Belegjahr = pps.Belegjahr
  and pp.StID = pps.StID
where p.Mandant = @manId and pp.Artikelnummer = @artikel and pp.AuspraegungID = @auspraegungId " +
@" and p.Aktiv = -1 and p.IstGeloescht = 0 and p.IstInBestand = -1 and pp.MengeBasis > 0");
            // A null or empty filter array adds no condition, so it means no restriction. Dapper
            // expands each array into a parameter list for the in clause.
            if (freigabeStatus != null && freigabeStatus.Any())
                sql.Append(" and p.FreigabeStatus in @freigabeStatus");
            if (platzIds != null && platzIds.Any())
                sql.Append(" and p.LagerplatzID in @platzIds");
            // Filtering on ppc.Charge or pps.Seriennummer also drops positions that have no charge
            // or serial rows, because their joined columns are null.
            if (chargen != null && chargen.Any())
                sql.Append(" and ppc.Charge in @chargen");
            if (serien != null && serien.Any())
                sql.Append(" and pps.Seriennummer in @serien");
            switch (palettenEntnahmeMode)
            {
                case PalettenEntnahmeMode.FIFO:
                    sql.Append(" order by p.BewegungsId ");
                    break;
                case PalettenEntnahmeMode.LIFO:
                    sql.Append(" order by p.BewegungsId desc");
                    break;
                // Rows with a charge sort by expiry date, and rows without one sort by pallet
                // production date. Ties fall back to the charge creation date or to the shipping
                // unit.
                case PalettenEntnahmeMode.MHD:
                    sql.Append(" order by case when isnull(c.Charge, '') != '' then c.Verfallsdatum else p.Herstellungsdatum end");
                    sql.Append(", case when isnull(c.Charge, '') != '' then c.USER_Erstelltdatum else pp.Versandeinheit end");
                    break;
            }

            return conn.Query<PalPosRefFlatItem>(sql.ToString(), new { manId, artikel, auspraegungId, freigabeStatus, platzIds, chargen, serien }, trans);
        }
    }
}
