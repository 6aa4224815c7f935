/*
 * Finds expected batch receipts and later moves reservations from their placeholder labels onto
 * real batches. GetExpectedChargenEk and GetExpectedChargenPps query open purchase order positions
 * and unfinished production orders due by a date. Each returns one MengePositionItem whose Chargen
 * are labelled 'EK: year-number' or 'PPS: id'. When goods arrive, UpdateReservierungenAbf
 * (purchase receipt positions) and UpdateReservierungenPps (production feedback) rebuild that
 * label and load the matching reservations. They pass each real batch to UpdateReservierungen,
 * which spreads the quantity over the reservations and saves the result. All queries read with
 * readuncommitted, so they can see uncommitted rows.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Const;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared;
using belnetor.Shared.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Security;

namespace belnetor.Sage100.Integration.Reservierung.Data
{
    public static class ZukunftigerLagerBestandData
    {
        #region GetExpectedChargen
        /// <summary>
        /// Expected receipts from purchase orders: the ordered minus delivered quantity of
        /// batch-managed positions (Chargenpflicht 3) for the item and variant, one labelled row
        /// per order document.
        /// </summary>
        public static List<MengePositionItem> GetExpectedChargenEk(
            Mandant man, ArtikelItem artikel, int auspraegungId, DateTime liefertermin)
        {
            // When the company switch for future receipts is off, the caller gets an empty list,
            // not a list holding one zero item.
            if (!ConversionHelper.ToBoolean(man.PropertyManager.GetValue(ReservierungKonstanten.MandantenEigenschaften.AnzeigeZukuenftigerZugaenge)))
                return new List<MengePositionItem>();

            int anzahlKarenztage = ConversionHelper.ToInt32(man.PropertyManager.GetValue(ReservierungKonstanten.MandantenEigenschaften.AnzahlKarenztage));
            // Only unfulfilled positions of unfulfilled transactions count, and only on document
            // types that raise the ordered quantity and leave the delivered quantity unchanged.
            string sql = $@"select 'EK: ' + cast(b.Belegjahr as varchar(4)) + '-' + cast(b.Belegnummer as varchar(max)) Charge,
SUM(vp.GGBestellt - vp.GGGeliefert) Menge
from KHKEKBelege b with (readuncommitted)
inner join KHKEKBelegePositionen bp with (readuncommitted)
  on b.Mandant = bp.Mandant
 and b.BelID = bp.BelID
inner join KHKEKBelegarten ba with (readuncommitted)
  on b.Belegkennzeichen = ba.Kennzeichen
inner join KHKEKVorgaengePositionen vp with (readuncommitted)
  on bp.Mandant = vp.Mandant
  and bp.VorPosID = vp.VorPosID
inner join KHKEKVorgaenge v with (readuncommitted)
  on v.Mandant = vp.Mandant
  and v.VorID = vp.VorID
where vp.GGErfuellt = 0
and v.GGErfuellt = 0
and ba.GGGeliefertWirkung = 0
and ba.GGBestelltWirkung = 1
and bp.Chargenpflicht = 3
and b.Mandant = @Mandant
and bp.Artikelnummer = @Artikelnummer
and bp.AuspraegungId = @AuspraegungId";

            // If the database function abaAddWorkingDays exists, the delivery date goes through it
            // with the grace-day count before the comparison. Otherwise the raw delivery date must
            // lie on or before the requested date.
            if (man.MainDevice.RealConnection().ObjectExists(man.MainDevice.RealTransaction(), "abaAddWorkingDays"))
                sql += " and dbo.abaAddWorkingDays(@Mandant, bp.Liefertermin, @days) <= @Liefertermin";
            else
                sql += " and bp.Liefertermin <= @Liefertermin";

            // Grouping by the label merges all positions of one order, and HAVING drops orders
            // whose open quantity sums to zero or less. For example, positions with 5 and 3 open
            // on one order give a single row with Menge 8.
            sql += " group by  'EK: ' + cast(b.Belegjahr as varchar(4)) + '-' + cast(b.Belegnummer as varchar(max)) having sum(vp.GGBestellt - vp.GGGeliefert) > 0";

            var chargen = man.MainDevice.Query<ChargePositionItem>(sql,
                new
                {
                    Mandant = man.Id,
                    auspraegungId = auspraegungId,
                    Liefertermin = liefertermin,
                    days = anzahlKarenztage,
                    Artikelnummer = artikel.Artikelnummer
                });

            // Every row goes into a single MengePositionItem, which is returned even when no row
            // matched. With rows of 8 and 2, MengeBasis grows by 10 and Chargen holds both labels.
            var mengePosList = new List<MengePositionItem>();
            var mengePos = new MengePositionItem();
            mengePosList.Add(mengePos);
            foreach (var chargePositionItem in chargen)
            {
                mengePos.MengeBasis += chargePositionItem.Menge;
                mengePos.Chargen.Add(chargePositionItem);
            }

            return mengePosList;
        }

        /// <summary>
        /// Expected receipts from production orders of batch-managed items. Orders count only if
        /// scheduled (IstEingelastet -1), unfinished, and with target minus actual quantity above
        /// zero. Each order gives one row labelled 'PPS: ' plus its BelID, without grouping.
        /// Sollendtermin is the due date, filtered as in the purchase variant.
        /// </summary>
        public static List<MengePositionItem> GetExpectedChargenPps(
            Mandant man, ArtikelItem artikel, int auspraegungId, DateTime liefertermin)
        {
            if (!ConversionHelper.ToBoolean(man.PropertyManager.GetValue(ReservierungKonstanten.MandantenEigenschaften.AnzeigeZukuenftigerZugaenge)))
                return new List<MengePositionItem>();

            int anzahlKarenztage = ConversionHelper.ToInt32(man.PropertyManager.GetValue(ReservierungKonstanten.MandantenEigenschaften.AnzahlKarenztage));
            string sql = $@"select 'PPS: ' + cast(BelID as varchar(50)) Charge,
b.Sollmenge - b.istMenge Menge
from ELBELORPpsFaBelege b with (readuncommitted)
inner join ELBELORArtikel a with (readuncommitted)
  on b.Mandant = a.Mandant
 and b.Artikelnummer = a.Artikelnummer
where a.Chargenpflicht = 3
and b.Sollmenge - b.istMenge > 0
and b.IstEingelastet = -1
and b.IstBeendet = 0
and b.Artikelnummer = @Artikelnummer
and b.AuspraegungID = @AuspraegungID
and b.Mandant = @Mandant";

            if (man.MainDevice.RealConnection().ObjectExists(man.MainDevice.RealTransaction(), "abaAddWorkingDays"))
                sql += " and dbo.abaAddWorkingDays(@Mandant, b.Sollendtermin, @days) <= @Liefertermin";
            else
                sql += " and b.Sollendtermin <= @Liefertermin";

            var mengePosList = new List<MengePositionItem>();

            var chargen = man.MainDevice.Query<ChargePositionItem>(sql,
                new
                {
                    Mandant = man.Id,
                    auspraegungId = auspraegungId,
                    Liefertermin = liefertermin,
                    days = anzahlKarenztage,
                    Artikelnummer = artikel.Artikelnummer
                });

            // As in the purchase variant, one item collects all rows and is returned even when
            // empty.
            var mengePos = new MengePositionItem();
            mengePosList.Add(mengePos);
            foreach (var chargePositionItem in chargen)
            {
                mengePos.MengeBasis += chargePositionItem.Menge;
                mengePos.Chargen.Add(chargePositionItem);
            }

            return mengePosList;
        }
        #endregion

        #region UpdateReservierungen
        /// <summary>
        /// Moves reservations onto the real batch chargeReal until menge is used up, then saves
        /// only the reservations that ReplaceCharge produced.
        /// </summary>
        public static void UpdateReservierungen(
            Mandant man,
            string artikel,
            int auspraegungId,
            ReservierungenList reservierungen,
            string chargeReal,
            decimal? menge)
        {
            // A null or zero quantity leaves the reservations unchanged.
            if (menge.GetValueOrDefault() == 0)
                return;

            var newReservierungen = new ReservierungenList();
            // The earliest delivery date comes first, then document and position id. The oldest
            // reservations get the real batch first, and reservations with equal dates keep a
            // stable order.
            foreach (var reservierung in
            reservierungen.OrderBy(b => b.Liefertermin).ThenBy(b => b.BelId).ThenBy(b => b.BelPosId))
            {
                // Each call receives the whole remaining quantity and returns the reservations
                // that now carry the real batch.
                var newReservierungenTmp =
                    reservierung.ReplaceCharge(
                        new ChargePositionItem { Charge = chargeReal, Menge = menge.GetValueOrDefault() }, man);

                newReservierungen.AddRange(newReservierungenTmp);

                // For example, with menge 10 the first call returns 6, so the next reservation is
                // offered 4. Once the returned totals reach 10 the loop stops. Reservations after
                // the break are neither changed nor saved here.
                menge = menge - newReservierungenTmp.Sum(r => r.MengeBasis);

                if (menge <= 0)
                    break;
            }

            // The stock quantities of the new reservations are recomputed with a MengenCalculator
            // built from the loaded item before the save.
            var artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, true);
            var cal = new MengenCalculator(artikelItem);
            newReservierungen.ForEach(r => r.RefreshMengeLager(cal));
            ReservierungData.Save(man, newReservierungen);
        }

        /// <summary>
        /// For a purchase receipt position, rebuilds the 'EK:' label of its reference document and
        /// moves the reservations held under that label onto each batch booked on the position's
        /// storage places.
        /// </summary>
        public static void UpdateReservierungenAbf(Mandant man, BelegPosition belPos)
        {
            if (belPos.Lagerplatz == null)
                return;

            if (!belPos.Lagerplatz.Any())
                return;

            // A null ChargenCollection on the first place does not return here, because
            // null?.Count does not equal 0. The loop below skips such places.
            if (belPos.Lagerplatz[0].ChargenCollection?.Count == 0)
                return;

            // The label is empty when there is no reference document. A null query result is
            // caught by the same blank check.
            string chargeRemark = GetChargePlaceHoderAbf(man, belPos);
            if (string.IsNullOrWhiteSpace(chargeRemark))
                return;

            // The reservations are loaded for this item, variant and label with the stock origin
            // Versandeinheiten.
            ReservierungenList reservierungen = ReservierungData.GetList(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, chargeRemark, (short)Enums.ReservierungDatenherkunftBestand.Versandeinheiten);
            if (reservierungen.Count == 0)
                return;

            foreach (var lagerPos in belPos.Lagerplatz)
            {
                if (lagerPos.ChargenCollection == null)
                    continue;
                foreach (var chargenEintrag in lagerPos.ChargenCollection)
                {
                    // Every batch entry is matched against the same loaded list, each with its own
                    // quantity.
                    UpdateReservierungen(man, belPos.Artikelnummer, belPos.AuspraegungsHandle, reservierungen, chargenEintrag.Charge, chargenEintrag.Menge);
                }
            }
        }

        /// <summary>
        /// Runs the per-position update for every position that has a non-blank item number.
        /// </summary>
        public static void UpdateReservierungenAbf(Mandant man, Beleg beleg)
        {
            foreach (BelegPosition belPos in beleg.Positionen.Where(p => !string.IsNullOrWhiteSpace(p.Artikelnummer)))
            {
                UpdateReservierungenAbf(man, belPos);
            }
        }

        /// <summary>
        /// For production feedback, builds the 'PPS: ' label from the feedback's document handle in
        /// the same format GetExpectedChargenPps uses. Each reported batch then replaces that label
        /// in the loaded reservations.
        /// </summary>
        public static void UpdateReservierungenPps(Mandant man, Rueckmeldung rm)
        {
            // Any other feedback type leaves the reservations untouched.
            if (rm.RueckmeldungTyp != 6)
                return;

            if (rm.Lagerplaetze == null)
                return;

            if (!rm.Lagerplaetze.Any())
                return;

            if (rm.Lagerplaetze[0].ChargenCollection?.Count == 0)
                return;

            string chargeRemark = $@"PPS: {rm.BelegHandle}";
            ReservierungenList reservierungen = ReservierungData.GetList(man, rm.Artikelnummer, rm.AuspraegungsHandle, chargeRemark, (short)Enums.ReservierungDatenherkunftBestand.Versandeinheiten);
            if (reservierungen.Count == 0)
                return;

            foreach (var lagerPos in rm.Lagerplaetze)
            {
                if (lagerPos.ChargenCollection == null)
                    continue;
                foreach (var chargenEintrag in lagerPos.ChargenCollection)
                {
                    UpdateReservierungen(man, rm.Artikelnummer, rm.AuspraegungsHandle, reservierungen, chargenEintrag.Charge, chargenEintrag.Menge);
                }
            }
        }
        #endregion

        /// <summary>
        /// Reads the reference document of the position's parent and formats its year and number as
        /// 'EK: year-number', the batch label format GetExpectedChargenEk produces.
        /// </summary>
        static string GetChargePlaceHoderAbf(Mandant man, BelegPosition belPos)
        {
            // Ohne Beleginformationen können wir den Text nicht aufbauen
            if (belPos.Parent.HandleReferenzbeleg == 0)
                return "";
            string sql = $@"SELECT 'EK: ' + CAST(b.Belegjahr AS varchar(4)) + '-' + CAST(b.Belegnummer AS varchar(10)) Charge FROM KHKEKBelege b with (readuncommitted) WHERE Mandant = @Mandant AND BelId = @BelId";
            return man.MainDevice.ExecuteScalar<string>(sql, new { Mandant = man.Id, belId = belPos.Parent.HandleReferenzbeleg });
        }
    }
}
