/*
 * Reads stock quantities from the MDE stock views and converts them from the base unit into the
 * requested quantity type. The quantity type code selects a divisor: 1 uses the sales factor, 2
 * the sales factor times the packaging factor, and 3 the stock unit factor. Any other code leaves
 * the base quantity unchanged, and a null or zero factor counts as 1. GetLagerplatzBestand lists
 * all articles on one storage place, and GetBestand groups one article's stock by storage place
 * with batch and serial lists. GetArtikelLagerplatzBestand totals one article on one place into a
 * MengePosition.
 */
using belnetor.Data;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// One row per stock record returned by GetBestand and GetArtikelLagerplatzBestand. Dapper
    /// fills the properties by column name, so renaming a property or an SQL alias breaks the
    /// mapping.
    /// </summary>
    class ArtikelBestandFlatItem
    {
        /// <summary>
        /// Quantity after division by the conversion factor for Mengeart, while MengeBasis stays in
        /// the base unit.
        /// </summary>
        public decimal Bestand { get; set; }

        public decimal MengeBasis { get; set; }

        public string Charge { get; set; }

        public decimal ChargeBestand { get; set; }
        
        public string Seriennummer { get; set; }

        public int LagerPlatzId { get; set; }

        public string Kurzbezeichnung { get; set; }

        public bool IstSperrlager { get; set; }

        public DateTime? Verfallsdatum { get; set; }

        public DateTime? ErstelltDatum { get; set; }

        /// <summary>
        /// Set to the constant 3 by the query when DatabaseState.HasRvb is false.
        /// </summary>
        public short? FreigabeStatus { get; set; }

        public short Mengeart { get; set; }

        public string Mengeneinheit { get; set; }

        public short Dezimalstellen { get; set; }
    }

    public class ArtikelBestandData
    {
        public static IEnumerable<ArtikelBestandItem> GetLagerplatzBestand(IDbConnection conn, IDbTransaction trans, short manId, int platzId, short mengeart)
        {
            // The derived table sums MengeBasis per client, place, article and variant before
            // converting, so each article variant appears once per place. Example: 24 base units
            // with UmrechnungsfaktorVK 6 and mengeart 1 give Bestand 4; with mengeart 2 and
            // UmrechnungsfaktorVPVK 2 the divisor is 12 and Bestand is 2. Dezimalstellen has no
            // else branch, so a mengeart outside 0 to 3 yields null there, while Bestand and
            // Mengeneinheit fall back to base values.
            string sql = "select ab.Artikelnummer, a.Bezeichnung1, a.Bezeichnung1, a.Matchcode, ab.AuspraegungID, avt.Auspraegung1Text, avt.Auspraegung2Text, avt.AuspraegungText, MengeBasis / case @mengeart " +
                "                               when 1 then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1,a.UmrechnungsfaktorVK)" +
	                        "                       when 2 then(iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) * iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))" +
	                        "                       when 3 then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1,a.UmrechnungsFaktorLME)" +
	                        "                       else 1 end as Bestand, " +
                        "                       case @mengeart" +
	                    "                           when 1 then a.Verkaufsmengeneinheit" +
	                    "                           when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit)" +
	                    "                           when 3 then a.Lagermengeneinheit" +
	                    "                           else a.Basismengeneinheit end Mengeneinheit , " +
                        "           case @mengeart when 0 then a.DezimalstellenBasis" +
	                    "                          when 1 then a.DezimalstellenVK" +
	                    "                          when 2 then a.DezimalstellenVK" +
	                    "                          when 3 then a.DezimalstellenLager end Dezimalstellen, " +
	                    "                          isnull(@mengeart, 0) as Mengeart " +
                        "from " +
                        "(" +
	                    "	select Mandant, LagerPlatzId, Artikelnummer, AuspraegungId, Sum(MengeBasis) MengeBasis " +
                        "from abavwMdeArtikelBestand" +
	                    "	group by Mandant, LagerPlatzId, Artikelnummer, AuspraegungId" +
                        ") ab " +
                        "inner join ELBELORArtikel a with(readuncommitted) on ab.Mandant = a.Mandant and ab.Artikelnummer = a.Artikelnummer " +
                        "left join ELBELORVariantenAnzeigeTexte avt  with(readuncommitted) on ab.Mandant = avt.Mandant and ab.AuspraegungID = avt.AuspraegungID " +
                        "where ab.Mandant = @manId and ab.LagerPlatzId = @platzId";
            return conn.Query<ArtikelBestandItem>(sql, new { manId, platzId, mengeart }, transaction: trans);
        }

        public static Dictionary<string, ArtikelBestandItem> GetBestand(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, int platzId = 0, short? mengeart = null, bool paletten = false)
        {
            // paletten switches only the source view; the selected columns and the joins stay the
            // same.
            string bestandsview = paletten ? "abavwMdePalettenBestand" : "abavwMdeArtikelBestand";
            
            // isnull(@mengeart, 0) makes a null mengeart behave as 0, the base unit, in all three
            // case expressions.
            string sql = "select ab.Charge, ab.Seriennummer, ab.MengeBasis / case isnull(@mengeart, 0) " +
                "                               when 1 then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1,a.UmrechnungsfaktorVK)" +
                            "                       when 2 then(iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) * iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))" +
                            "                       when 3 then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1,a.UmrechnungsFaktorLME)" +
                            "                       else 1 end as Bestand, " +
                        "                       case isnull(@mengeart, 0) " +
                        "                           when 1 then a.Verkaufsmengeneinheit" +
                        "                           when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit)" +
                        "                           when 3 then a.Lagermengeneinheit" +
                        "                           else a.Basismengeneinheit end Mengeneinheit , " +
                        "           case isnull(@mengeart, 0) when 0 then a.DezimalstellenBasis" +
                        "                          when 1 then a.DezimalstellenVK" +
                        "                          when 2 then a.DezimalstellenVK" +
                        "                          when 3 then a.DezimalstellenLager end Dezimalstellen, " +
                        "                          isnull(@mengeart, 0) as Mengeart ," +
                        "                          ab.LagerplatzId, lp.Kurzbezeichnung, lo.IstSperrlager, ab.Verfallsdatum";

            // Without HasRvb every row reports FreigabeStatus 3, so all batches and serial numbers
            // carry that status.
            sql += DatabaseState.HasRvb ? ", ab.FreigabeStatus " : ", 3 as FreigabeStatus ";

            // A platzId of 0 drops the place filter and returns stock on all places. The ordering
            // by Lagerkennung and dimensions decides which row creates each dictionary entry.
            sql += $" from {bestandsview} ab " +
                          " inner join ELBELORArtikel a with(readuncommitted) on ab.Mandant = a.Mandant and ab.Artikelnummer = a.Artikelnummer " +
                          " inner join ELBELORLagerplaetze lp on ab.Mandant = lp.Mandant and ab.lagerplatzid = lp.PlatzID " +
                          " inner join ELBELORLagerorte lo on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung " +
                          $"where ab.Mandant = @manId and ab.Artikelnummer = @artikelnummer " +
                          $"and ab.AuspraegungID = @auspraegungId {(platzId != 0 ? "and ab.lagerplatzid = @platzId" : "")}" +
                          $" order by lp.Lagerkennung, lp.Dimension1, lp.Dimension3, lp.Dimension2";

            IEnumerable<ArtikelBestandFlatItem> bestand = conn.Query<ArtikelBestandFlatItem>(sql, new { manId, platzId, artikelnummer, auspraegungId, mengeart }, transaction: trans);
            Dictionary<string, ArtikelBestandItem> dictBestand = new Dictionary<string, ArtikelBestandItem>();
            foreach (ArtikelBestandFlatItem data in bestand)
            {
                // Entries are keyed by Kurzbezeichnung, with null mapped to the empty string.
                // Places that share a short name merge into one entry, which keeps the
                // LagerplatzId, Sperrlager flag and unit data of the first row met.
                if (!dictBestand.ContainsKey(data.Kurzbezeichnung ?? ""))
                {
                    dictBestand.Add(data.Kurzbezeichnung ?? "", new ArtikelBestandItem() { Chargen = new List<ChargeBestandItem>(), Seriennummern = new List<SeriennummerItem>(), 
                        Artikelnummer = artikelnummer, AuspraegungId = auspraegungId, LagerplatzId = data.LagerPlatzId, Kurzbezeichnung = data.Kurzbezeichnung, IstSperrlager = data.IstSperrlager,
                        Mengeart = data.Mengeart, Dezimalstellen = data.Dezimalstellen, Mengeneinheit = data.Mengeneinheit, Bestand = 0 });
                }
                ArtikelBestandItem positionsBestand = dictBestand[data.Kurzbezeichnung ?? ""];
                // Bestand is summed over all rows of the entry, including rows with a batch or
                // serial number, so it holds the converted total for that place. Example: rows of
                // 4 and 2 give Bestand 6 and two batch entries.
                positionsBestand.Bestand += data.Bestand;
                if (!String.IsNullOrWhiteSpace(data.Charge))
                {
                    // Each batch entry carries the converted quantity of its row. A row with both
                    // a batch and a serial number is added to both lists.
                    positionsBestand.Chargen.Add(new ChargeBestandItem { Charge = data.Charge, Bestand = data.Bestand, Freigabestatus = data.FreigabeStatus, Verfallsdatum = data.Verfallsdatum, ErstelltDatum = data.ErstelltDatum });
                }
                if (!String.IsNullOrWhiteSpace(data.Seriennummer))
                {
                    positionsBestand.Seriennummern.Add(new SeriennummerItem() { Artikelnummer = artikelnummer, AuspraegungId = auspraegungId, Seriennummer = data.Seriennummer, Freigabestatus = data.FreigabeStatus, Verfallsdatum = data.Verfallsdatum, });
                }
            }
            return dictBestand;
        }

        /// <summary>
        /// Unlike GetBestand, the result always refers to the given platzId and is built from base
        /// quantities rather than from the converted Bestand column.
        /// </summary>
        public static MengePosition GetArtikelLagerplatzBestand(IDbConnection conn, IDbTransaction trans, short manId, int platzId, string artikelnummer, int auspraegungId, short? mengeart = null)
        {
            string sql = "select ab.Charge, ab.Seriennummer, ab.MengeBasis / case isnull(@mengeart, 0)" +
                "                               when 1 then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1,a.UmrechnungsfaktorVK)" +
                            "                       when 2 then(iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) * iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))" +
                            "                       when 3 then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1,a.UmrechnungsFaktorLME)" +
                            "                       else 1 end as Bestand, " +
                        "                       case isnull(@mengeart, 0) " +
                        "                           when 1 then a.Verkaufsmengeneinheit" +
                        "                           when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit)" +
                        "                           when 3 then a.Lagermengeneinheit" +
                        "                           else a.Basismengeneinheit end Mengeneinheit , " +
                        "           case isnull(@mengeart, 0) when 0 then a.DezimalstellenBasis" +
                        "                          when 1 then a.DezimalstellenVK" +
                        "                          when 2 then a.DezimalstellenVK" +
                        "                          when 3 then a.DezimalstellenLager end Dezimalstellen, " +
                        "                          isnull(@mengeart, 0) as Mengeart ," +
                        "                          ab.LagerplatzId, ab.Verfallsdatum, ab.MengeBasis";

            sql += DatabaseState.HasRvb ? ", ab.FreigabeStatus " : ", 3 as FreigabeStatus ";

            sql += $" from abavwMdeArtikelBestand ab " +
                          " inner join ELBELORArtikel a with(readuncommitted) on ab.Mandant = a.Mandant and ab.Artikelnummer = a.Artikelnummer " +
                          $"Where ab.Mandant = @manId and ab.lagerplatzid = @platzId and ab.Artikelnummer = @artikelnummer and ab.AuspraegungID = @auspraegungId ";

            IEnumerable<ArtikelBestandFlatItem> bestand = conn.Query<ArtikelBestandFlatItem>(sql, new { manId, platzId, artikelnummer, auspraegungId, mengeart }, transaction: trans);
            // Returned even when no rows match, in which case only LagerPlatzId is set.
            MengePosition lagerPlatzBestand = new MengePosition()
            {
                LagerPlatzId = platzId,
            };
            foreach(ArtikelBestandFlatItem data in bestand)
            {
                if(!String.IsNullOrWhiteSpace(data.Charge))
                {
                    // AddCharge receives MengeBasis in the base unit. The following lookup uses
                    // the lower-cased batch name as its key, so it depends on AddCharge storing
                    // batches under that form.
                    lagerPlatzBestand.AddCharge(data.Charge, data.MengeBasis);
                    lagerPlatzBestand.Chargen[data.Charge.ToLower()].ErstelltDatum = data.ErstelltDatum;
                }
                else if(!String.IsNullOrWhiteSpace(data.Seriennummer))
                {
                    // Serial numbers are recorded only for rows without a batch, and no quantity
                    // is recorded with them.
                    lagerPlatzBestand.AddSerienNr(data.Seriennummer);
                }
                else
                {
                    // Only rows without batch or serial number go into MengeBasis, with their
                    // base quantity.
                    lagerPlatzBestand.MengeBasis += data.MengeBasis;
                }
            }
            return lagerPlatzBestand;
        }
    }
}
