/*
 * Recomputes one disposition line's quantity-dependent totals after its quantity, or for the
 * frame-order area also its unit price, changes, and folds that change into the user's total
 * record. The public entry picks one of two private routines by area code. Both routines follow
 * the same steps: load the line and the user's total record through the main device's connection
 * and transaction, snapshot the line, apply the new values, then recompute price, weight, volume
 * and three value totals. Each user total is rebuilt as the sum over the user's changed lines,
 * minus this line's old value plus its new one. No save is issued here; both objects go back to
 * the caller through out parameters.
 */
using System;
using System.Linq;
using belnetor.Disposition;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.Basic;

namespace belnetor.Sage100.Wawi.Disposition.Helpers
{
    public static class DispoCalculator
    {
        /// <summary>
        /// Returns false when the line or its total record is not found, or when an EK quantity
        /// stays null. Any area other than "EK" or "RAV" returns true with both out values null.
        /// ravEinzelpreisNeu is passed only to the RAV routine.
        /// </summary>
        public static Boolean RecalculateDisponieren(Mandant man, Int32 recordId, String bereich, String field, Decimal disponierenNeu, out DisArtikelStatistikBenutzer statistikBenutzerItem, out TDisArtikelStatistikBenutzer tStatistikBenutzerItem, Decimal? ravEinzelpreisNeu)
        {
            tStatistikBenutzerItem = null;
            statistikBenutzerItem = null;

            // The string match is exact and case-sensitive, so "ek" falls through to the default
            // branch.
            switch (bereich)
            {
                case "EK":
                    return RecalculateDisponierenEK(man, recordId, disponierenNeu, out statistikBenutzerItem, out tStatistikBenutzerItem, field);
                case "RAV":
                    return RecalculateDisponierenRAV(man, recordId, disponierenNeu, out statistikBenutzerItem, out tStatistikBenutzerItem, ravEinzelpreisNeu, field);
                default:
                    return true;
            }
        }

        private static Boolean RecalculateDisponierenEK(Mandant man, Int32 recordId, Decimal disponierenNeu, out DisArtikelStatistikBenutzer statistikBenutzerItem,  out TDisArtikelStatistikBenutzer tStatistikBenutzerItem, String field = "Disponieren")
        {
            // Divisor applied to the article volume when the total volume is computed below.
            var grundMengeFaktor = 1000000;
            tStatistikBenutzerItem = null;

            statistikBenutzerItem = DisArtikelStatistikBenutzerData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), recordId);
            if (statistikBenutzerItem == null) return false;

            // Only the first total record for this client and the line's user is used; any further
            // matches are ignored.
            tStatistikBenutzerItem = TDisArtikelStatistikBenutzerData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Benutzer).FirstOrDefault();
            if (tStatistikBenutzerItem == null) return false;

            // The snapshot holds the line's values before any change, so the sums below can remove
            // its old contribution before adding the new one.
            var backup = statistikBenutzerItem.Clone();

            var artikel = DisArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Artikelnummer, statistikBenutzerItem.AuspraegungID);

            // A zero argument means "keep the current quantity", so this path cannot set the
            // quantity to zero.
            if (disponierenNeu != decimal.Zero) statistikBenutzerItem.Disponieren = disponierenNeu;

            // This false is returned after both out values have been set and the line may already
            // be changed.
            if (statistikBenutzerItem.Disponieren == null) return false;

            var wertE = statistikBenutzerItem.EinzelpreisBasisME.GetValueOrDefault();
            var wertR = statistikBenutzerItem.Rabatt.GetValueOrDefault();
            var wertP = statistikBenutzerItem.PreiseinheitEK.GetValueOrDefault();
            decimal wertM;
            // For any field other than "Disponieren", the quantity is divided by the purchase
            // conversion factor and rounded up. For example, 25 / 12 = 2.083 becomes 3. A zero or
            // missing factor leaves the quantity unchanged.
            if (field != "Disponieren")
            {
                wertM = statistikBenutzerItem.UmrechnungsfaktorEK.GetValueOrDefault() != decimal.Zero
                    ? Math.Ceiling(statistikBenutzerItem.Disponieren.Value / statistikBenutzerItem.UmrechnungsfaktorEK.GetValueOrDefault())
                    : statistikBenutzerItem.Disponieren.Value;
            }
            else
            {
                wertM = statistikBenutzerItem.Disponieren.Value;
            }

            // The price lookup uses quantity wertM and may overwrite price, discount and price
            // unit through ref. If it returns false, the values read from the line are used for
            // the total and the stored unit prices are left as they were.
            if (Preise.GetEKEinzelpreis(man, statistikBenutzerItem.Artikelnummer, statistikBenutzerItem.AuspraegungID, statistikBenutzerItem.Lieferant, wertM, ref wertE, ref wertR, ref wertP))
            {
                // When the purchase unit equals the article's base unit, the looked-up price is
                // stored as the base price and scaled up for the purchase price. Otherwise,
                // including when no article is found, it is stored as the purchase price and
                // divided down for the base price.
                if (artikel != null && statistikBenutzerItem.Einkaufsmengeneinheit == artikel.Basismengeneinheit)
                {
                    statistikBenutzerItem.EinzelpreisBasisME = wertE;
                    statistikBenutzerItem.EinzelpreisEKME = wertE * statistikBenutzerItem.UmrechnungsfaktorEK;
                }
                else
                {
                    statistikBenutzerItem.EinzelpreisBasisME = wertE / statistikBenutzerItem.UmrechnungsfaktorEK;
                    statistikBenutzerItem.EinzelpreisEKME = wertE;
                }
            }

            // The total is the amount minus a discount given in percent. For example, quantity 10,
            // price 5, price unit 1 and discount 20 give 50 − 10 = 40. It uses wertM, while the
            // value, weight and volume totals below use the unconverted quantity.
            statistikBenutzerItem.Gesamtpreis = wertM * wertE / wertP - wertM * wertE / wertP * wertR / 100.0M;
                    
            if (artikel != null)
            {
                // If no statistics row exists for article, variant and location, the three value
                // totals keep their previous values, so they add nothing net to the sums below.
                var statistik = DisArtikelStatistikData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Artikelnummer, statistikBenutzerItem.AuspraegungID, statistikBenutzerItem.Standort);
                if (statistik != null)
                {
                    statistikBenutzerItem.GesamtWertMEK = statistikBenutzerItem.Disponieren * statistik.MEKBasisME;
                    statistikBenutzerItem.GesamtWertKEK = statistikBenutzerItem.Disponieren * statistik.KEKBasisME;
                    statistikBenutzerItem.GesamtWertLEK = statistikBenutzerItem.Disponieren * statistik.LEKBasisME;
                }

                // Nullable arithmetic: if any operand is null, the weight or volume total becomes
                // null and counts as zero in the sums.
                statistikBenutzerItem.GesamtGewicht = statistikBenutzerItem.Disponieren * artikel.GewichtLME / artikel.UmrechnungsFaktorLME;
                statistikBenutzerItem.GesamtVolumen = statistikBenutzerItem.Disponieren * artikel.Volumen / grundMengeFaktor;
            }

            // The list is read from the database, so it holds this line's stored values, not the
            // changes made above. Subtracting the snapshot balances only if this line is among the
            // returned rows.
            var gesamtStatistikBenutzerItems = DisArtikelStatistikBenutzerData.GetGeaendertBenutzer(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Benutzer, statistikBenutzerItem.Standort).ToList();
                    
            // Example: changed lines sum to 300, including this line's old 40, and its new total
            // is 55, giving 300 − 40 + 55 = 315.
            var summeOld = gesamtStatistikBenutzerItems.Sum(a => a.Gesamtpreis.GetValueOrDefault()) - backup.Gesamtpreis.GetValueOrDefault() + statistikBenutzerItem.Gesamtpreis.GetValueOrDefault();
            var summeWOld = gesamtStatistikBenutzerItems.Sum(a => a.GesamtGewicht.GetValueOrDefault()) - backup.GesamtGewicht.GetValueOrDefault() + statistikBenutzerItem.GesamtGewicht.GetValueOrDefault();
            var summeVOld = gesamtStatistikBenutzerItems.Sum(a => a.GesamtVolumen.GetValueOrDefault()) - backup.GesamtVolumen.GetValueOrDefault() + statistikBenutzerItem.GesamtVolumen.GetValueOrDefault();
            var summeGMEK = gesamtStatistikBenutzerItems.Sum(a => a.GesamtWertMEK.GetValueOrDefault()) - backup.GesamtWertMEK.GetValueOrDefault() + statistikBenutzerItem.GesamtWertMEK.GetValueOrDefault();
            var summeGKEK = gesamtStatistikBenutzerItems.Sum(a => a.GesamtWertKEK.GetValueOrDefault()) - backup.GesamtWertKEK.GetValueOrDefault() + statistikBenutzerItem.GesamtWertKEK.GetValueOrDefault();
            var summeGLEK = gesamtStatistikBenutzerItems.Sum(a => a.GesamtWertLEK.GetValueOrDefault()) - backup.GesamtWertLEK.GetValueOrDefault() + statistikBenutzerItem.GesamtWertLEK.GetValueOrDefault();
                    
            // The user totals are replaced with the recomputed sums, not incremented.
            tStatistikBenutzerItem.Gesamtpreis = summeOld;
            tStatistikBenutzerItem.GesamtGewicht = summeWOld;
            tStatistikBenutzerItem.GesamtVolumen = summeVOld;
            tStatistikBenutzerItem.GesamtWertMEK = summeGMEK;
            tStatistikBenutzerItem.GesamtWertKEK = summeGKEK;
            tStatistikBenutzerItem.GesamtWertLEK = summeGLEK;

            return true;
        }

        private static Boolean RecalculateDisponierenRAV(Mandant man, Int32 recordId, Decimal disponierenNeu, out DisArtikelStatistikBenutzer statistikBenutzerItem,  out TDisArtikelStatistikBenutzer tStatistikBenutzerItem, Decimal? ravEinzelpreisNeu, String field)
        {
            // Turns the discount percentage into a fraction, like the 100.0M divisor in the EK
            // routine.
            var einheitsFaktor = 100;
            var grundMengeFaktor = 1000000;
            tStatistikBenutzerItem = null;

            statistikBenutzerItem = DisArtikelStatistikBenutzerData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), recordId);
            if (statistikBenutzerItem == null) return false;

            tStatistikBenutzerItem = TDisArtikelStatistikBenutzerData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Benutzer).FirstOrDefault();
            if (tStatistikBenutzerItem == null) return false;

            var backup = statistikBenutzerItem.Clone();

            var artikel = DisArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Artikelnummer, statistikBenutzerItem.AuspraegungID);

            // As in the EK routine, zero keeps the stored frame quantity. A null or zero price on
            // the next line keeps the stored frame unit price.
            if (disponierenNeu != decimal.Zero) statistikBenutzerItem.DisponierenRahmen = disponierenNeu;
            if (ravEinzelpreisNeu.HasValue && ravEinzelpreisNeu != 0.0m) statistikBenutzerItem.RAVEinzelpreis = ravEinzelpreisNeu;

            // No price lookup is made here; the stored price unit and discount are used. A null
            // operand makes the frame total null, which the sums treat as zero.
            statistikBenutzerItem.GesamtpreisRAV = statistikBenutzerItem.DisponierenRahmen * statistikBenutzerItem.RAVEinzelpreis / statistikBenutzerItem.PreiseinheitEK - statistikBenutzerItem.DisponierenRahmen * statistikBenutzerItem.RAVEinzelpreis / statistikBenutzerItem.PreiseinheitEK * statistikBenutzerItem.Rabatt / einheitsFaktor;
                    
            // The frame totals depend on the article and statistics rows in the same way as in the
            // EK routine, using the frame quantity in place of the EK quantity.
            if (artikel != null)
            {
                var statistik = DisArtikelStatistikData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Artikelnummer, statistikBenutzerItem.AuspraegungID, statistikBenutzerItem.Standort);
                if (statistik != null)
                {
                    statistikBenutzerItem.GesamtWertMEKRAV = statistikBenutzerItem.DisponierenRahmen * statistik.MEKBasisME;
                    statistikBenutzerItem.GesamtWertKEKRAV = statistikBenutzerItem.DisponierenRahmen * statistik.KEKBasisME;
                    statistikBenutzerItem.GesamtWertLEKRAV = statistikBenutzerItem.DisponierenRahmen * statistik.LEKBasisME;
                }

                statistikBenutzerItem.GesamtGewichtRAV = statistikBenutzerItem.DisponierenRahmen * artikel.GewichtLME / artikel.UmrechnungsFaktorLME;
                statistikBenutzerItem.GesamtVolumenRAV = statistikBenutzerItem.DisponierenRahmen * artikel.Volumen / grundMengeFaktor;
            }

            var gesamtStatistikBenutzerItems = DisArtikelStatistikBenutzerData.GetGeaendertBenutzer(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, statistikBenutzerItem.Benutzer, statistikBenutzerItem.Standort).ToList();
                    
            var summeOld = gesamtStatistikBenutzerItems.Sum(a => a.GesamtpreisRAV.GetValueOrDefault()) - backup.GesamtpreisRAV.GetValueOrDefault() + statistikBenutzerItem.GesamtpreisRAV.GetValueOrDefault();
            var summeWOld = gesamtStatistikBenutzerItems.Sum(a => a.GesamtGewichtRAV.GetValueOrDefault()) - backup.GesamtGewichtRAV.GetValueOrDefault() + statistikBenutzerItem.GesamtGewichtRAV.GetValueOrDefault();
            var summeVOld = gesamtStatistikBenutzerItems.Sum(a => a.GesamtVolumenRAV.GetValueOrDefault()) - backup.GesamtVolumenRAV.GetValueOrDefault() + statistikBenutzerItem.GesamtVolumenRAV.GetValueOrDefault();
            var summeGMEK = gesamtStatistikBenutzerItems.Sum(a => a.GesamtWertMEKRAV.GetValueOrDefault()) - backup.GesamtWertMEKRAV.GetValueOrDefault() + statistikBenutzerItem.GesamtWertMEKRAV.GetValueOrDefault();
            var summeGKEK = gesamtStatistikBenutzerItems.Sum(a => a.GesamtWertKEKRAV.GetValueOrDefault()) - backup.GesamtWertKEKRAV.GetValueOrDefault() + statistikBenutzerItem.GesamtWertKEKRAV.GetValueOrDefault();
            var summeGLEK = gesamtStatistikBenutzerItems.Sum(a => a.GesamtWertLEKRAV.GetValueOrDefault()) - backup.GesamtWertLEKRAV.GetValueOrDefault() + statistikBenutzerItem.GesamtWertLEKRAV.GetValueOrDefault();

            // The frame-order sums go into the same total fields the EK routine fills. The total
            // record therefore reflects whichever area was recalculated last.
            tStatistikBenutzerItem.Gesamtpreis = summeOld;
            tStatistikBenutzerItem.GesamtGewicht = summeWOld;
            tStatistikBenutzerItem.GesamtVolumen = summeVOld;
            tStatistikBenutzerItem.GesamtWertMEK = summeGMEK;
            tStatistikBenutzerItem.GesamtWertKEK = summeGKEK;
            tStatistikBenutzerItem.GesamtWertLEK = summeGLEK;

            return true;
        }
    }
}
