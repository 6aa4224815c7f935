/*
 * Collects the batches of one article and variant that entered stock in a time window, either
 * through purchase receipts or through production feedback, and writes the related
 * production-feedback cost rows for them into abaTmpChargenPreisNextLevel under the caller's
 * connection id. InInitChargenPreisNextLevel clears that connection's rows, finds the batches,
 * then calls InitChargenPreisNextLevelRueckmeldungen twice. RecalcOptions holds recalculation
 * filters and turns them into SQL " AND ..." fragments that callers append to their own WHERE
 * clauses. The callers also supply the matching parameters.
 */
using System;
using System.Data;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.Chargenkosten.Data;

namespace belnetor.Sage100.Wawi.Chargenkosten.Helper
{
    public static class ChargenpreiseHelper
    {

        /// <summary>
        /// Clears the temporary rows for this Mandant and connId, then fills them again. For
        /// purchase receipts (typ 4100) the batches come from receipt positions whose Liefertermin
        /// lies in the window. For production orders (typ 7) they come from type 6 feedback records
        /// whose DatumZeitStart lies in the window. Any other typ only clears and returns. Both
        /// window bounds are inclusive.
        /// </summary>
        public static void InInitChargenPreisNextLevel(Mandant mandant, int connId, string artikelnummer, int auspraegungId, DateTime starttermin, DateTime endtermin, short typ)
        {
            // The delete runs before the typ check, so an unknown typ or an empty result still
            // leaves this connection with no stale rows. ConnID keeps parallel runs on the same
            // Mandant apart.
            var strdel = "delete from abaTmpChargenPreisNextLevel where Mandant = @Mandant and ConnID = @connId";

            mandant.MainDevice.Execute(strdel, new { Mandant = mandant.Id, connId = connId });

            /* 4100 = Einkauf Wareneingang
             * 7 = Fertigungsauftrag
             */

            string query = "";

            if (typ == 4100)// Bei IN mit Bel.Typ aus der Belpos
            {
                // Returns only positions of document types whose GGGeliefert is -1 and
                // GGGeliefertWirkung is 1, with a non-zero base quantity. The inner join on
                // ELBELORChargen drops batches that have no batch master record.
                query = @"select distinct bp.Artikelnummer, bp.AuspraegungId, bpc.Charge" +
                    @" from KHKEKBelegePositionen bp with (readuncommitted) " +
                    @" inner join KHKEKBelegePositionenChargen bpc with (readuncommitted) on bpc.Mandant = bp.Mandant and bpc.BelPosId = bp.BelPosId" +
                    @" inner join KHKEKBelege b with (readuncommitted) on b.Mandant = bp.Mandant and b.BelID = bp.BelID" +
                    @" inner join KHKEKBelegarten ba with (readuncommitted) on ba.Kennzeichen = b.Belegkennzeichen" +
                    @" inner join ELBELORChargen c with (readuncommitted) on c.Mandant = bp.Mandant and c.Artikel = bp.Artikelnummer and c.AuspraegungID = bp.AuspraegungID and c.Charge = bpc.Charge" +
                    @" where bp.Mandant = @Mandant " +
                    @" and ba.GGGeliefert = -1 " +
                    @" and ba.GGGeliefertWirkung = 1 " +
                    @" and bp.MengeBasis != 0 " +
                    @" and bp.Artikelnummer = @artikelnummer and bp.AuspraegungId = @auspraegungId " +
                    @" and bp.Liefertermin >= @starttermin and bp.Liefertermin <= @endtermin";
            }
            else if (typ == 7)// Bei FA vom RFT entnommene Chargen holen
            {
                // Reads type 6 feedback rows with a non-zero quantity and their batch rows, joined
                // on RueckmeldungId and BatchID. As in the purchase case, batches without a master
                // record are dropped.
                query = @"select distinct bp.Artikelnummer, bp.AuspraegungId, bpc.Charge" +
                    @" from ELBELORPpsRueckmeldungen bp with (readuncommitted) " +
                    @" inner join ELBELORPpsRueckmeldungenChargen bpc with (readuncommitted) on bpc.Mandant = bp.Mandant and bpc.RueckmeldungId = bp.RueckmeldungId and bpc.BatchID = bp.BatchID "+
                    @" inner join ELBELORChargen c with (readuncommitted) on c.Mandant = bp.Mandant and c.Artikel = bp.Artikelnummer and c.AuspraegungID = bp.AuspraegungID and c.Charge = bpc.Charge " +
                    @" where bp.Mandant = @Mandant " +
                    @" and bp.Typ = 6 and bp.Menge != 0 " +
                    @" and bp.Artikelnummer = @artikelnummer and bp.AuspraegungId = @auspraegungId " +
                    @" and bp.DatumZeitStart >= @starttermin and bp.DatumZeitStart <= @endtermin";
            }

            // This return is reached when typ is neither 4100 nor 7.
            if (string.IsNullOrWhiteSpace(query))
                return;

            var entries = mandant.MainDevice.Query<ChargenEintrag>(query, new
            {
                Mandant = mandant.Id,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                starttermin = starttermin,
                endtermin = endtermin,
            }, true);
           
            if (!entries.Any())
                return;

            // A batch can appear in several rows, for example with a different position or
            // feedback, so duplicates are removed. The result is the list passed to both insert
            // calls.
            var chargen = entries.Select(c => c.Charge).Distinct().ToArray();

            // The type 6 pass looks for other feedback on the same order (BelId) that has type 2
            // rows for these batches. The type 2 pass does the reverse. Both passes insert into
            // the same table and do not depend on each other's rows.
            InitChargenPreisNextLevelRueckmeldungen(mandant, connId, artikelnummer, auspraegungId, starttermin, chargen, 6);

            InitChargenPreisNextLevelRueckmeldungen(mandant, connId, artikelnummer, auspraegungId, starttermin, chargen, 2);
        }

        /// <summary>
        /// Inserts one row per order, feedback type, article, variant and batch of rueckmeldungTyp,
        /// taken from feedback that starts on or after starttermin, with no upper date bound. A row
        /// is inserted only when the same BelId has feedback of the opposite type (6 or 2) for the
        /// source article and variant, with a batch in chargen. Missing batch costs count as 0.
        /// </summary>
        private static void InitChargenPreisNextLevelRueckmeldungen(Mandant mandant, int connId, string artikelnummer, int auspraegungId, DateTime starttermin, string[] chargen, int rueckmeldungTyp)
        {
            // Quantities are summed per group, and each total is the unit cost times that sum. For
            // example, USER_EK 2.5 with batch rows of 4 and 6 gives Menge 10 and EkPreisGesamt 25.
            // Any rueckmeldungTyp other than 6 makes the subquery look for type 6.
            var sqlInsertTmp = "insert into abaTmpChargenPreisNextLevel " +
                    "(Mandant, ArtikelnummerSource, AuspraegungIdSource, ConnID, BelID, RueckmeldungTyp, Artikelnummer, AuspraegungID, Matchcode, Artikelgruppe, Charge, EkPreis, MaKosten, ApKosten, MaKostenGesamt, ApKostenGesamt, Menge, EkPreisGesamt) " +
                    "select r.Mandant, @artikelnummer as ArtikelnummerSource, @auspraegungId as AuspraegungIdSource, @connId as ConnId, r.Belid, r.Typ, r.Artikelnummer, r.AuspraegungID, a.Matchcode, a.Artikelgruppe, c.Charge as Charge, " +
                    "isnull(c.USER_EK, 0) as EkPreis, isnull(c.USER_KostenMaterial, 0) as MaKosten, isnull(c.USER_KostenArbeitsplatz, 0) as ApKosten, " +
                    "isnull(c.USER_KostenMaterial, 0) * sum(rc.Menge), isnull(c.USER_KostenArbeitsplatz, 0) * sum(rc.Menge), sum(rc.Menge) as Menge, isnull(c.USER_EK, 0) * sum(rc.Menge) " +
                    "from ELBELORPpsRueckmeldungen r " +
                    "inner join ELBELORPpsRueckmeldungenChargen rc on rc.Mandant = r.Mandant and rc.RueckmeldungID = r.RueckmeldungID and rc.BatchID = r.BatchID " +
                    "inner join ELBELORChargen c on c.Mandant = r.Mandant and c.Artikel = r.Artikelnummer and c.AuspraegungID = r.AuspraegungID and c.Charge = rc.Charge " +
                    "inner join ELBELORArtikel a on a.Mandant = r.Mandant and a.Artikelnummer = r.Artikelnummer " +
                    "where r.Mandant = @Mandant and r.typ = @rueckmeldungTyp and r.DatumZeitStart >= @starttermin " +
                    "and exists (select 1 from ELBELORPpsRueckmeldungen rma " +
                    "inner join ELBELORPpsRueckmeldungenChargen rcma on rcma.Mandant = rma.Mandant and rcma.RueckmeldungID = rma.RueckmeldungID and rcma.BatchID = rma.BatchID " +
                    "where rma.Mandant = r.Mandant and rma.BelId = r.BelId" +
                    string.Format("              and rma.typ = {0} and rma.Mandant = @Mandant and rma.Artikelnummer = @artikelnummer and rma.AuspraegungID = @auspraegungId and rcma.Charge in @chargen", rueckmeldungTyp == 6 ? 2 : 6) +
                    @") group by r.Mandant, r.Belid, r.Typ, r.Artikelnummer, r.AuspraegungID, a.Matchcode, a.Artikelgruppe, c.Charge, isnull(c.USER_EK, 0), isnull(c.USER_KostenMaterial, 0), isnull(c.USER_KostenArbeitsplatz, 0) " +
                    "order by r.Artikelnummer, r.AuspraegungID, a.Matchcode";

            mandant.MainDevice.Execute(sqlInsertTmp, new
            {
                Mandant = mandant.Id,
                connId = connId,
                Artikelnummer = artikelnummer,
                AuspraegungId = auspraegungId,
                chargen = chargen,
                starttermin = starttermin,
                rueckmeldungTyp = rueckmeldungTyp,
            });
        }
    }

    /// <summary>
    /// Options for a batch cost recalculation. The Einkauf group filters purchase or sales
    /// documents, and the Pps group filters production orders. Null or non-positive bounds add no
    /// condition.
    /// </summary>
    public class RecalcOptions
    {
        public bool NurChargenMitBestand;
        public bool RecalcChargenkostenEinkauf;
        public DateTime? BelegdatumVon;
        public DateTime? BelegdatumBis;
        public int? BelIdVon;
        public int? BelIdBis;
        public int? BelegnummerVon;
        public int? BelegnummerBis;
        public short? BelegjahrVon;
        public short? BelegjahrBis;
        public string BelegartKennzeichen;

        public bool RecalcChargenkostenPps;
        public bool NichtBeendeteFertigungsauftraege;
        public int? FertigungsauftragVon;
        public int? FertigungsauftragBis;
        public DateTime? IstStartterminVon;
        public DateTime? IstStartterminBis;
        public DateTime? BeendetDatumVon;
        public DateTime? BeendetDatumBis;

        /// <summary>
        /// Builds filters on the document table: KHKEKBelege for Erfassungsart.WE, otherwise
        /// KHKVKBelege. tableChargen defaults to ELBELORChargen. The returned string is empty when
        /// no filter is set, and otherwise starts with " AND ".
        /// </summary>
        public string ToFilterClauseAbf(Erfassungsart erfassungsart, string tableChargen = null)
        {
            var table = "KHKVKBelege";
            if (erfassungsart == Erfassungsart.WE)
                table = "KHKEKBelege";

            if (string.IsNullOrWhiteSpace(tableChargen))
                tableChargen = "ELBELORChargen";

           

            var filter = "";
            // A blank Kennzeichen or "*" means all document types.
            if (string.IsNullOrWhiteSpace(BelegartKennzeichen) == false && string.Equals(BelegartKennzeichen, "*") == false)
                filter += " AND " + table + ".Belegkennzeichen = @Belegkennzeichen";

            // Limits the result to batches listed in abaVwChargenBestandForKosten for the Mandant.
            // The caller must pass @Mandant as well.
            if (NurChargenMitBestand) {
                filter += " AND " + tableChargen + ".abaArtikelCharge IN " +
                    "( SELECT ArtCharge FROM abaVwChargenBestandForKosten WHERE (Mandant = @Mandant))";
            }

            if (BelegdatumVon.GetValueOrDefault(). IsValidDate()) filter += " AND " + table + ".Belegdatum >= @BelegdatumVon";
            if (BelegdatumBis.GetValueOrDefault(). IsValidDate()) filter += " AND " + table + ".Belegdatum <= @BelegdatumBis";
            // Each bound is added on its own. For example, BelegnummerVon 100 with BelegnummerBis
            // null yields only " AND KHKEKBelege.Belegnummer >= @BelegnummerVon" for a WE query.
            if (BelegjahrVon.GetValueOrDefault() > 0) filter += " AND " + table + ".Belegjahr >= @BelegjahrVon";
            if (BelegjahrBis.GetValueOrDefault() > 0) filter += " AND " + table + ".Belegjahr <= @BelegjahrBis";
            if (BelegnummerVon.GetValueOrDefault() > 0) filter += " AND " + table + ".Belegnummer >= @BelegnummerVon";
            if (BelegnummerBis.GetValueOrDefault() > 0) filter += " AND " + table + ".Belegnummer <= @BelegnummerBis";
            if (BelIdVon.GetValueOrDefault() > 0) filter += " AND " + table + ".BelID >= @BelIdVon";
            if (BelIdBis.GetValueOrDefault() > 0) filter += " AND " + table + ".BelID <= @BelIdBis";

            return filter;
        }

        /// <summary>
        /// Builds the same kind of fragment for production orders. Table names default to
        /// ELBELORPpsFaBelege and ELBELORChargen.
        /// </summary>
        public string ToFilterClausePps(string tableFaBelege = null, string tableChargen = null)
        {
            if (string.IsNullOrWhiteSpace(tableFaBelege))
                tableFaBelege = "ELBELORPpsFaBelege";

            if (string.IsNullOrWhiteSpace(tableChargen))
                tableChargen = "ELBELORChargen";

            var filter = "";

            if (NurChargenMitBestand) {
                filter += " AND " + tableChargen + ".abaArtikelCharge IN " +
                    "( SELECT ArtCharge FROM abaVwChargenBestandForKosten WHERE (Mandant = @Mandant))";
            }

            // If the flag is false, only orders with IstBeendet equal to -1 pass, and a null
            // IstBeendet counts as 0, so those orders are excluded. Setting the flag drops this
            // condition.
            if (NichtBeendeteFertigungsauftraege == false)
                filter += " AND ISNULL(" + tableFaBelege + ".IstBeendet, 0) = -1";
            if (FertigungsauftragVon.GetValueOrDefault() > 0) filter += " AND " + tableFaBelege + ".BelID >= @BelIDVon";
            if (FertigungsauftragBis.GetValueOrDefault() > 0) filter += " AND " + tableFaBelege + ".BelID <= @BelIDBis";
            if (IstStartterminVon.IsValidDate()) filter += " AND " + tableFaBelege + ".IstStarttermin >= @IstStartterminVon";
            if (IstStartterminBis.IsValidDate()) filter += " AND " + tableFaBelege + ".IstStarttermin <= @IstStartterminBis";
            if (BeendetDatumVon.GetValueOrDefault().IsValidDateTime()) filter += " AND " + tableFaBelege + ".Istendtermin >= @IstendterminVon";
            if (BeendetDatumBis.GetValueOrDefault().IsValidDateTime()) filter += " AND " + tableFaBelege + ".Istendtermin <= @IstendterminBis";

        
            return filter;
        }
        }
}
