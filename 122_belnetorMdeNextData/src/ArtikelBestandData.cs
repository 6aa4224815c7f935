/*
 * Reads stock from the MDE stock views joined with the article master. Each query converts the
 * base quantity into the unit chosen by mengeart and reports that unit and its decimal places.
 * mengeart 0 or null means base, 1 sales unit, 2 sales pack and 3 storage unit.
 * GetLagerplatzBestand lists all articles on one place, and GetBestand groups one article's rows
 * per storage place with batch and serial lists. GetArtikelLagerplatzBestand sums one article on
 * one place into a MengePosition. The two single-article methods read FreigabeStatus only when
 * DatabaseState.HasRvb is set.
 */
using Dapper;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Mde.Next.Data
{
	public static class ArtikelBestandData
	{
        /// <summary>
        /// The inner query sums MengeBasis per client, place, article and variant, so batches and
        /// serial numbers on the same place collapse into one row per article variant.
        /// </summary>
        public static IEnumerable<ArtikelBestandItem> GetLagerplatzBestand(IDbConnection conn, IDbTransaction trans, short manId, int platzId, short mengeart)
        {
            // A null or zero conversion factor is replaced by 1 so the division never fails. For
            // example, MengeBasis 24 with UmrechnungsfaktorVK 6 gives 4 at mengeart 1. With
            // UmrechnungsfaktorVPVK 4 it gives 24 / (6 * 4) = 1 at mengeart 2. Any mengeart
            // outside 0 to 3 returns the base quantity in the base unit, and Dezimalstellen has no
            // else branch and becomes null.
            var sql = @"select ab.Artikelnummer
                              , a.Bezeichnung1
                              , a.Bezeichnung1
                              , a.Matchcode
                              , ab.AuspraegungID
                              , avt.Auspraegung1Text
                              , avt.Auspraegung2Text
                              , avt.AuspraegungText
                              , MengeBasis / case @mengeart 
                                              when 1 then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK)
                                              when 2 then (iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) * iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))
                                              when 3 then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1, a.UmrechnungsFaktorLME) 
                                              else 1 end as Bestand
                              , case @mengeart 
                                  when 1 then a.Verkaufsmengeneinheit 
                                  when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit) 
                                  when 3 then a.Lagermengeneinheit 
                                  else a.Basismengeneinheit end Mengeneinheit 
                              , case @mengeart when 0 then a.DezimalstellenBasis when 1 then a.DezimalstellenVK when 2 then a.DezimalstellenVK 
                                  when 3 then a.DezimalstellenLager end Dezimalstellen
                              , isnull(@mengeart, 0) as Mengeart
                      from (
                        select Mandant, LagerPlatzId, Artikelnummer, AuspraegungId, Sum(MengeBasis) MengeBasis 
                        from abavwMdeArtikelBestand
                        group by Mandant, LagerPlatzId, Artikelnummer, AuspraegungId) ab
                        inner join ELBELORArtikel a with(readuncommitted) on ab.Mandant = a.Mandant and ab.Artikelnummer = a.Artikelnummer
                        left join ELBELORVariantenAnzeigeTexte avt with(readuncommitted) on ab.Mandant = avt.Mandant and ab.AuspraegungID = avt.AuspraegungID
                      where ab.Mandant = @manId and ab.LagerPlatzId = @platzId";

            // Buffered, so the rows are fully read before the list is returned.
            var items = conn.Query<ArtikelBestandItem>(sql, new { manId, platzId, mengeart }, trans, true);
            return items;
        }

        /// <summary>
        /// platzId 0 means all storage places and a null mengeart is treated as 0. paletten
        /// switches the source to the pallet view; the view name is interpolated only from these
        /// two fixed strings.
        /// </summary>
        public static Dictionary<string, ArtikelBestandItem> GetBestand(IDbConnection conn, IDbTransaction trans, short manId, string artikelnummer, int auspraegungId, int platzId = 0, short? mengeart = null, bool paletten = false)
        {
            var table = paletten ? "abavwMdePalettenBestand" : "abavwMdeArtikelBestand";

            var sql = @"select ab.Charge
                              , ab.Seriennummer
                              , ab.MengeBasis / case isnull(@mengeart, 0) 
                                                  when 1 then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK)
                                                  when 2 then (iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) * iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))
                                                  when 3 then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1, a.UmrechnungsFaktorLME) 
                                                  else 1 end as Bestand
                              , case isnull(@mengeart, 0) 
                                  when 1 then a.Verkaufsmengeneinheit 
                                  when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit) 
                                  when 3 then a.Lagermengeneinheit 
                                  else a.Basismengeneinheit end Mengeneinheit 
                              , case isnull(@mengeart, 0) when 0 then a.DezimalstellenBasis when 1 then a.DezimalstellenVK when 2 then a.DezimalstellenVK 
                                  when 3 then a.DezimalstellenLager end Dezimalstellen
                              , isnull(@mengeart, 0) as Mengeart
                              , ab.LagerplatzId
                              , lp.Kurzbezeichnung
                              , lo.IstSperrlager
                              , ab.Verfallsdatum";
                              // Without HasRvb every row gets the constant 3 as FreigabeStatus, so
                              // batches and serial numbers still carry a status.
                              if(DatabaseState.HasRvb)
                                   sql += ", ab.FreigabeStatus ";
                              else
                                  sql += ", 3 as FreigabeStatus ";

                       // The inner joins supply Kurzbezeichnung and IstSperrlager. Rows whose
                       // place or storage location has no match are dropped.
                       sql += $@" from {table} ab 

                        inner join ELBELORArtikel a with(readuncommitted) on ab.Mandant = a.Mandant and ab.Artikelnummer = a.Artikelnummer
                        inner join ELBELORLagerplaetze lp on ab.Mandant = lp.Mandant and ab.lagerplatzid = lp.PlatzID
                        inner join ELBELORLagerorte lo on lp.Mandant = lo.Mandant and lp.Lagerkennung = lo.Lagerkennung 

                      where ab.Mandant = @manId and ab.Artikelnummer = @artikelnummer and ab.AuspraegungID = @auspraegungId";

            // The place filter is appended only when a place was given, and the parameter is
            // always sent either way.
            if (platzId != 0)
                sql += " and ab.lagerplatzid = @platzId";
            
            // This order fixes the order in which places are first added to the dictionary and the
            // order of each place's Chargen and Seriennummern lists.
            sql += " order by lp.Lagerkennung, lp.Dimension1, lp.Dimension3, lp.Dimension2";

            var items = conn.Query<ArtikelBestandFlatItem>(sql, new { manId, platzId, artikelnummer, auspraegungId, mengeart }, trans, true);

            // Entries are keyed by the place's Kurzbezeichnung, so rows from places sharing a
            // short name are merged into one entry.
            var bestand = new Dictionary<string, ArtikelBestandItem>();
            foreach (var item in items)
            {
                if (!bestand.ContainsKey(item.Kurzbezeichnung))
                {
                    // The header fields come from the first row seen for the place. Mengeart, unit
                    // and decimals depend only on the article and mengeart, so later rows agree.
                    bestand.Add(item.Kurzbezeichnung, new ArtikelBestandItem
                    {
                        Chargen = new List<ChargeBestandItem>(),
                        Seriennummern = new List<SeriennummerItem>(),
                        Artikelnummer = artikelnummer,
                        AuspraegungId = auspraegungId,
                        LagerplatzId = item.LagerPlatzId,
                        Kurzbezeichnung = item.Kurzbezeichnung,
                        IstSperrlager = item.IstSperrlager,
                        Mengeart = item.Mengeart,
                        Dezimalstellen = item.Dezimalstellen,
                        Mengeneinheit = item.Mengeneinheit,
                        Bestand = 0,
                    });
                }

                var current = bestand[item.Kurzbezeichnung];
                // Every row adds to the place total in the converted unit. Batch rows of 5 and 3
                // give Bestand 8 plus two Chargen entries.
                current.Bestand += item.Bestand;

                // A row with both a batch and a serial number is added to both lists, unlike in
                // GetArtikelLagerplatzBestand.
                if (!string.IsNullOrWhiteSpace(item.Charge))
                {
                    current.Chargen.Add(new ChargeBestandItem
                    {
                        Charge = item.Charge,
                        Bestand = item.Bestand,
                        Freigabestatus = item.FreigabeStatus,
                        Verfallsdatum = item.Verfallsdatum
                    });
                }
                
                if (!string.IsNullOrWhiteSpace(item.Seriennummer))
                {
                    current.Seriennummern.Add(new SeriennummerItem
                    {
                        Artikelnummer = current.Artikelnummer,
                        AuspraegungId = current.AuspraegungId,
                        Seriennummer = item.Seriennummer,
                        Freigabestatus = item.FreigabeStatus,
                        Verfallsdatum = item.Verfallsdatum
                    }); 
                }
            }
            return bestand;
        }

        /// <summary>
        /// Always reads the article view for one place. The raw ab.MengeBasis is selected too,
        /// because the loop below sums base quantities rather than Bestand.
        /// </summary>
        public static MengePosition GetArtikelLagerplatzBestand(IDbConnection conn, IDbTransaction trans, short manId, int platzId, string artikelnummer, int auspraegungId, short? mengeart = null)
        {
            var sql = @"select ab.Charge
                              , ab.Seriennummer
                              , ab.MengeBasis / case isnull(@mengeart, 0) 
                                                  when 1 then iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK)
                                                  when 2 then (iif(isnull(a.UmrechnungsfaktorVK, 0) = 0, 1, a.UmrechnungsfaktorVK) * iif(isnull(a.UmrechnungsfaktorVPVK, 0) = 0, 1, a.UmrechnungsfaktorVPVK))
                                                  when 3 then iif(isnull(a.UmrechnungsFaktorLME, 0) = 0, 1, a.UmrechnungsFaktorLME) 
                                                  else 1 end as Bestand
                              , case isnull(@mengeart, 0) 
                                  when 1 then a.Verkaufsmengeneinheit 
                                  when 2 then isnull(a.VerpackungseinheitVK, a.Verkaufsmengeneinheit) 
                                  when 3 then a.Lagermengeneinheit 
                                  else a.Basismengeneinheit end Mengeneinheit 
                              , case isnull(@mengeart, 0) when 0 then a.DezimalstellenBasis when 1 then a.DezimalstellenVK when 2 then a.DezimalstellenVK 
                                  when 3 then a.DezimalstellenLager end Dezimalstellen
                              , isnull(@mengeart, 0) as Mengeart
                              , ab.LagerplatzId
                              , ab.Verfallsdatum
                              , ab.MengeBasis";
            if(DatabaseState.HasRvb)
                sql += ", ab.FreigabeStatus ";
            else
                sql += ", 3 as FreigabeStatus ";

            sql += $@" from abavwMdeArtikelBestand ab 

                        inner join ELBELORArtikel a with(readuncommitted) on ab.Mandant = a.Mandant and ab.Artikelnummer = a.Artikelnummer
                      Where ab.Mandant = @manId and ab.lagerplatzid = @platzId and ab.Artikelnummer = @artikelnummer and ab.AuspraegungID = @auspraegungId ";

            var items = conn.Query<ArtikelBestandFlatItem>(sql, new { manId, platzId, artikelnummer, auspraegungId, mengeart }, trans, true);

            // With no matching rows the result has only LagerPlatzId set.
            var bestand = new MengePosition { LagerPlatzId = platzId };
            foreach (var item in items)
            {
                // Batch takes precedence over serial number; rows with neither add to MengeBasis.
                // Both take the base quantity, whatever unit Bestand is in.
                if (!string.IsNullOrWhiteSpace(item.Charge))
                {
                    bestand.AddCharge(item.Charge, item.MengeBasis);
                }
                else if (!string.IsNullOrWhiteSpace(item.Seriennummer))
                {
                    bestand.AddSerienNr(item.Seriennummer);
                }
                else
                    bestand.MengeBasis += item.MengeBasis;
            }
            return bestand;
        }
    }
}
