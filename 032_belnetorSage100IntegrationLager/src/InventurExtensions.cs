/*
 * Extension methods that keep an inventory count line (an IVBelegePositionenItem) in step with
 * counted quantities. AddMenge and SubstructMenge add or remove a quantity, converted to the stock
 * unit, together with its batch and serial rows, and ResetMenge sets the count to zero. Batch and
 * serial rows are found or created through GetCharge and GetSerienNummer, which match on trimmed,
 * case-insensitive text. After each change Differenz is recomputed as the percent deviation of
 * Istbestand from Buchbestand. CreateSeriennummernKorrekturUmbuchung builds a stock booking whose
 * reference carries the count list's name.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Linq;

namespace belnetor.Sage100.Integration.Lager
{
    public static class InventurExtensions
    {
        /// <summary>
        /// Looks up the batch row of this line by a trimmed, culture-invariant, case-insensitive
        /// comparison, so " ABC" and "abc" match. With createIfNotExists a new row with a zero
        /// count is added to the related collection and returned; otherwise null is returned when
        /// nothing matches.
        /// </summary>
        public static IVBelegePositionenChargenItem GetCharge(this IVBelegePositionenItem ivPos, string charge, bool createIfNotExists = false)
        {
            var r = ivPos.RelatedIVBelegePositionenChargen.FirstOrDefault(c =>
                c.Charge.Trim().Equals(charge.Trim(), StringComparison.InvariantCultureIgnoreCase));
            if (r != null)
                return r;
            if (!createIfNotExists)
                return null;

            // The new row takes the count list and client from the line, its stock IDs stay 0, and
            // the batch text is stored untrimmed, exactly as passed in.
            r = ivPos.RelatedIVBelegePositionenChargen.AddNew();
            r.ZaehllisteID = ivPos.ZaehllisteID;
            r.Mandant = ivPos.Mandant;
            r.IVBestandsID = 0;
            r.BestandsID = 0;
            r.Charge = charge;
            r.Gezaehlt = 0M;
            return r;
        }

        /// <summary>
        /// Same lookup-or-create as GetCharge, applied to serial number rows.
        /// </summary>
        public static IVBelegePositionenSerienNrItem GetSerienNummer(this IVBelegePositionenItem ivPos, string serienNr, bool createIfNotExists = false)
        {
            var r = ivPos.RelatedIVBelegePositionenSerienNr.FirstOrDefault(sn =>
                sn.Seriennummer.Trim().Equals(serienNr.Trim(), StringComparison.InvariantCultureIgnoreCase));
            if (r != null)
                return r;
            if (!createIfNotExists)
                return null;

            r = ivPos.RelatedIVBelegePositionenSerienNr.AddNew();
            r.ZaehllisteID = ivPos.ZaehllisteID;
            r.Mandant = ivPos.Mandant;
            r.IVBestandsID = 0;
            r.BestandsID = 0;
            r.Seriennummer = serienNr;
            r.Gezaehlt = 0M;
            return r;            
        }

        /// <summary>
        /// Text that identifies the line by count list, article, variant and location; it is used
        /// only in the error messages of SubstructMenge.
        /// </summary>
        private static string StringKey(this IVBelegePositionenItem ivPos)
        {
            return $"Zaehlliste: {ivPos.ZaehllisteID} Artikel: {ivPos.Artikelnummer}:{ivPos.AuspraegungID} LagerplatzId {ivPos.LagerkennungValue}";
        }
        /// <summary>
        /// Sets the counted quantity of the line and of all its batch and serial rows to zero and
        /// marks the line as edited.
        /// </summary>
        public static void ResetMenge(this IVBelegePositionenItem ivPos)
        {
            ivPos.Istbestand = 0M;
            // With Istbestand now 0, a positive Buchbestand always gives -100; for example,
            // Buchbestand 5 gives (100 - 0) * -1 = -100. A negative Buchbestand gives 100 and a
            // zero Buchbestand gives 0.
            if (ivPos.Buchbestand.GetValueOrDefault() > 0)
                ivPos.Differenz = (100M - (ivPos.Istbestand.GetValueOrDefault() * 100M / ivPos.Buchbestand.GetValueOrDefault()))* -1;
            else
                ivPos.Differenz = ivPos.Buchbestand.GetValueOrDefault() != 0 ? 100M : 0M;

            ivPos.EditFlag = true;
            if (ivPos.Chargenpflichtig)
            {
                foreach (var c in ivPos.GetRelatedIVBelegePositionenChargen())
                    c.Gezaehlt = 0M;
            }

            if (ivPos.Seriennrpflichtig)
            {
                foreach (var sn in ivPos.GetRelatedIVBelegePositionenSerienNr())
                    sn.Gezaehlt = 0M;
            }
        }

        /// <summary>
        /// Adds a counted quantity to the line. Istbestand grows by the quantity in stock units and
        /// each batch count grows by its batch quantity. Each serial number is marked counted once,
        /// and its stock flag is read from the database.
        /// </summary>
        public static void AddMenge(this IVBelegePositionenItem ivPos, Mandant man, MengePositionItem menge, MengenCalculator calc)
        {
            var defaultChange = 100;

            // The quantity is taken in the unit the stock is kept in (the base unit) before adding;
            // Istbestand is in that unit.
            decimal basis = calc.GetMenge(menge.MengeBasis, ArtikelMengenart.Bestandseinheit);
            // A line that has not been counted yet has no Istbestand; starting from 0 keeps the
            // addition from yielding null.
            if (!ivPos.Istbestand.HasValue)
                ivPos.Istbestand = 0M;
            ivPos.Istbestand += basis;
            // Differenz is the deviation in percent: Buchbestand 10 with Istbestand 8 gives (100 -
            // 80) * -1 = -20, and Istbestand 12 gives 20. Without a positive Buchbestand it is set
            // to 100.
            if (ivPos.Buchbestand.GetValueOrDefault() > 0)
                ivPos.Differenz = (100M - (ivPos.Istbestand.GetValueOrDefault() * 100M / ivPos.Buchbestand.GetValueOrDefault())) * -1;
            else
                ivPos.Differenz = defaultChange;

            ivPos.EditFlag = true;
            if (ivPos.Chargenpflichtig)
            {
                foreach (var ch in menge.Chargen)
                {
                    // Missing batch rows are created here, so a counted batch that has no book
                    // stock is still recorded.
                    var chRow = ivPos.GetCharge(ch.Charge, true);
                    chRow.Gezaehlt += ch.Menge;
                }
            }

            if (ivPos.Seriennrpflichtig)
            {
                const int StandardInventurWert = 1;
                foreach (var sn in menge.Seriennummern)
                {
                    var snRow = ivPos.GetSerienNummer(sn.Seriennummer, true);
                    // A serial number may be counted only once per line; a second count throws,
                    // naming the article, serial number and count list in the message.
                    if (snRow.GezaehltValue > 0)
                        throw new OfficeLineException(
                            string.Format(Properties.Resources.ErrorInventurSerienNrVorhanden, ivPos.Artikelnummer + "::" + sn.Seriennummer, ivPos.ZaehllisteID));

                    snRow.Gezaehlt = StandardInventurWert;
                    // The article is loaded again for every serial number. If it is not found the
                    // method throws, but by then the serial row has already been marked counted.
                    var art = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, ivPos.ArtikelnummerValue, true);
                    if (art == null)
                        throw new OfficeLineException("Artikel " + ivPos.ArtikelnummerValue + " nicht gefunden.");
                    var sned = LagerbestandData.GetSeriennummerBestand(man, art, ivPos.AuspraegungIDValue, new[] { snRow.Seriennummer }, new[] { ivPos.PlatzID });
                    // Lagerbestand becomes 1 when the stock query finds the serial number for this
                    // variant at the line's location, and 0 otherwise.
                    snRow.Lagerbestand = sned != null && sned.Any() ? 1 : 0;
                }
            }
        }

        /// <summary>
        /// Reverses AddMenge. With reduceIstBestand the quantity in stock units is removed from
        /// Istbestand, batch and serial counts fall for each removed entry, and reduceBuchbestand
        /// also lowers Buchbestand by one per serial number. Every value is clamped at 0.
        /// </summary>
        public static void SubstructMenge(this IVBelegePositionenItem ivPos, MengePositionItem menge, MengenCalculator calc, bool reduceBuchbestand, bool reduceIstBestand)
        {
            var decIncBy = 1;
            var defaultChange = 100M;
            if (reduceIstBestand)
            {
                decimal basis = calc.GetMenge(menge.MengeBasis, ArtikelMengenart.Bestandseinheit);
                // If Istbestand has no value, the lifted subtraction leaves it without a value and
                // the clamp below does not apply.
                ivPos.Istbestand -= basis;
                if (ivPos.Istbestand < 0)
                    ivPos.Istbestand = 0;
            }
            if (ivPos.Chargenpflichtig)
            {
                foreach (var ch in menge.Chargen)
                {
                    // Unlike AddMenge, no rows are created here, so removing a batch or serial
                    // number that was never counted throws ArgumentOutOfRangeException.
                    var invCharge = ivPos.GetCharge(ch.Charge, false);
                    if (invCharge == null)
                        throw new ArgumentOutOfRangeException("Inventur-Position '" + ivPos.StringKey() + "': zu entfernende Charge " + ch.Charge + " nicht gefunden.");
                    invCharge.Gezaehlt -= ch.Menge;
                    if (invCharge.GezaehltValue < 0)
                        invCharge.Gezaehlt = 0;
                }
            }

            if (ivPos.Seriennrpflichtig)
            {                
                foreach (var sn in menge.Seriennummern)
                {
                    var invSerien = ivPos.GetSerienNummer(sn.Seriennummer, false);
                    if (invSerien == null)
                        throw new ArgumentOutOfRangeException("Inventur-Position '" + ivPos.StringKey() + "': zu entfernende Seriennummer " + sn.Seriennummer + " nicht gefunden.");
                    // Each serial number stands for one piece, so its count, its stock flag and,
                    // optionally, Buchbestand each change by exactly 1.
                    invSerien.Gezaehlt -= decIncBy;
                    if (invSerien.GezaehltValue < 0)
                        invSerien.Gezaehlt = 0;
                    invSerien.Lagerbestand -= decIncBy;
                    if (invSerien.LagerbestandValue < 0)
                        invSerien.Lagerbestand = 0;
                    if (reduceBuchbestand)
                    {
                        ivPos.Buchbestand -= decIncBy;
                        if (ivPos.BuchbestandValue < 0)
                            ivPos.Buchbestand = 0;
                    }
                }
            }

            // Differenz is computed once, after all changes, so it reflects the reduced
            // Buchbestand; for example, Buchbestand 4 with Istbestand 3 gives (100 - 75) * -1 =
            // -25.
            if (ivPos.Buchbestand.GetValueOrDefault() > 0)
                ivPos.Differenz = (100M - (ivPos.Istbestand.GetValueOrDefault() * 100M / ivPos.Buchbestand.GetValueOrDefault())) * -1;
            else
                ivPos.Differenz = defaultChange;
        }

        /// <summary>
        /// Erstellt einen LagerplatzBuchungContainer zur Korrektur der Seriennummern einer Inventur-Position
        /// </summary>
        public static LagerplatzBuchungContainer CreateSeriennummernKorrekturUmbuchung(this IVBelegePositionenItem ivPos, Mandant mandant, MengePositionItem menge, int zielLagerplatzId)
        {
            // The booking type is "IV", and the variant whose AuspraegungID matches the line is
            // passed, or null if the article has no variant with that ID.
            var art = ArtikelData.Get(mandant.MainDevice.RealConnection(), mandant.MainDevice.RealTransaction(), mandant.Id, ivPos.ArtikelnummerValue, true);
            var luContainer = LagerbuchungProvider.CreateLagerbuchung(mandant, "IV", art, art.Varianten.FirstOrDefault(v => v.AuspraegungID == ivPos.AuspraegungIDValue), menge, zielLagerplatzId);
            // When no booking container is created there is nothing to correct, and the caller
            // gets null.
            if (luContainer == null)
                return null;
            // The count list's name is read by client and count list ID and goes into the booking
            // reference as "Inv.: " followed by that name.
            var sql = "select Zaehlliste from KHKIVBelege where Mandant = @Mandant and ZaehllisteId = @ZaehllisteId";
            var zaehlListe = mandant.MainDevice.QueryFirstOrDefault<string>(sql, new { Mandant = mandant.Id, ZaehllisteId = ivPos.ZaehllisteID });

            luContainer.Referenz = "Inv.: " + zaehlListe;
            return luContainer;
        }
    }
}
