/*
 * Computes suggested base quantities (MengeBasis) for three cases: a time booking on one
 * production order, a batch of orders, and a single document position. The Belegart's
 * MengenVorschlagModus flags choose the sources. Each handler starts from a -1 marker recorded as
 * the Manuell suggestion and then runs the enabled sources in a fixed order. Each source's value
 * goes into MengeBasisSuggestions and becomes current when it is not larger than the running
 * value, so the smallest candidate wins. A positive MaxMenge finally caps the result. The position
 * handler draws its sources from the helper methods below, which read scanned pallets, Soll or FA
 * positions and online bin stock.
 */
using System;
using System.Linq;
using System.Threading.Tasks;
using belnetor.Extensions.Data.FromSage;
using belnetor.Mde.Next.Builders;
using belnetor.Mde.Next.Data;
using belnetor.Mde.Next.Data.Services;
using belnetor.Mde.Next.DataProviders;
using belnetor.Mde.Next.Services;
using Microsoft.Extensions.DependencyInjection;

namespace belnetor.Mde.Next
{
    /// <summary>
    /// Quantity suggestion for time bookings against the single production order held in the
    /// builder's FaBeleg.
    /// </summary>
    public static class MengeVorschlagHandlerZeitPps
    {
        /// <summary>
        /// True when any suggestion mode flag is set; mode 0 means no suggestion.
        /// </summary>
        public static bool MengeSuggestionOn(MdeBuilderPpsZeit mdeBuilder)
        {
            var modus = (MengeVorschlagMode) mdeBuilder.MdeBelegart.MengenVorschlagModus;
            return modus != 0;
        }

        public static Task<decimal> SuggestMenge(MdeBuilderPpsZeit mdeBuilder)
        {
            // The -1 marks that no value exists yet; each source below tests for exactly this
            // value to decide whether it seeds the running suggestion.
            var vorschlag_default = new MengePosition {MengeBasis = -1};
            mdeBuilder.FaBeleg.MengeBasisSuggestions.Add(MengeVorschlagMode.Manuell, vorschlag_default.MengeBasis);
            mdeBuilder.FaBeleg.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Manuell);

            var modus = (MengeVorschlagMode) mdeBuilder.MdeBelegart.MengenVorschlagModus;

            if ((modus & MengeVorschlagMode.Restmenge) != 0)
            {
                // Ermittle Restmenge aus FA Menge
                var restmenge =
                    mdeBuilder.FaBeleg.Fertigungmenge - mdeBuilder.FaBeleg.Istmenge;
                var sollPos = new MengePosition {MengeBasis = restmenge};
                // On first use the default object itself is overwritten, so FA_Menge and Restmenge
                // receive the same number and the test below picks Restmenge. Example:
                // Fertigungmenge 100 and Istmenge 40 give 60 for both keys, with Restmenge
                // current. No clamp to zero is applied here.
                if (vorschlag_default.MengeBasis == -1) vorschlag_default.MengeBasis = sollPos.MengeBasis;
                mdeBuilder.FaBeleg.MengeBasisSuggestions.Add(MengeVorschlagMode.FA_Menge, vorschlag_default.MengeBasis);
                mdeBuilder.FaBeleg.MengeBasisSuggestions.Add(MengeVorschlagMode.Restmenge, sollPos.MengeBasis);
                // Ties go to the later source because the test is <=.
                if (sollPos.MengeBasis <= vorschlag_default.MengeBasis)
                {
                    vorschlag_default = sollPos;
                    mdeBuilder.FaBeleg.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Restmenge);
                }
            }

            if ((modus & MengeVorschlagMode.MengeArtikeliste) != 0)
            {
                //Ermittle Menge aus Artikelliste in aktuellem Arbeitsplatz mit Priotität für Artikel + Auspräg
                var artikelItem = mdeBuilder.MdeBelegart.Artikeln
                    .Find(a => a.Artikelnummer.ToLower() == mdeBuilder.FaBeleg.Artikelnummer.ToLower() &&
                               a.AuspraegungID == mdeBuilder.FaBeleg.AuspraegungId);
                // No exact article-and-variant row exists, so fall back to a catch-all row whose
                // article number is empty or "*" and whose AuspraegungID is 0.
                if (artikelItem == null)
                {
                    artikelItem = mdeBuilder.MdeBelegart.Artikeln.Find(a =>
                        (a.Artikelnummer.ToLower() == "" || a.Artikelnummer.ToLower() == "*") &&
                        a.AuspraegungID == 0);
                }

                // The whitespace check rejects a fallback row with an empty article number, so
                // only the "*" row can act as catch-all here. Rows without a Mengenvorschlag are
                // ignored.
                if (artikelItem != null && !string.IsNullOrWhiteSpace(artikelItem.Artikelnummer) &&
                    artikelItem.Mengenvorschlag.HasValue)
                {
                    var artikelMenge = new MengePosition {MengeBasis = artikelItem.Mengenvorschlag.GetValueOrDefault()};
                    if (vorschlag_default.MengeBasis == -1) vorschlag_default = artikelMenge;
                    mdeBuilder.FaBeleg.MengeBasisSuggestions.Add(MengeVorschlagMode.Artikel, artikelMenge.MengeBasis);
                    // The article quantity replaces the running value only when it is not larger.
                    // With Restmenge 60 and Mengenvorschlag 50 the result is 50 and Artikel
                    // becomes current; with 80 it stays 60.
                    if (artikelMenge.MengeBasis <= vorschlag_default.MengeBasis)
                    {
                        vorschlag_default = artikelMenge;
                        mdeBuilder.FaBeleg.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Artikel);
                    }
                }
            }

            // MaxMenge für den Artikel
            if (mdeBuilder.MdeBelegart.MaxMenge > 0)
            {
                var max = mdeBuilder.MdeBelegart.MaxMenge;
                mdeBuilder.FaBeleg.MengeBasisSuggestions.Add(MengeVorschlagMode.Mengenwert, max);
                // The cap changes MengeBasis on whichever object is current. If no source ran, -1
                // is below any positive max and is returned unchanged.
                if (vorschlag_default.MengeBasis > max)
                {
                    vorschlag_default.MengeBasis = max;
                    mdeBuilder.FaBeleg.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Mengenwert);
                }
            }

            return Task.FromResult(vorschlag_default.MengeBasis);
        }
    }

    /// <summary>
    /// Batch variant: walks all production orders of the batch and returns one shared suggestion
    /// for the whole batch.
    /// </summary>
    public static class MengeVorschlagHandlerZeitBatchPps
    {
        
        public static Task<decimal> SuggestMenge(MdeBuilderPpsZeitBatch mdeBuilder, System.Collections.Generic.IEnumerable<FaBelegItem> fabelege)
        {
            // One running value is shared across all orders, so each iteration compares against
            // what earlier orders left behind; only the first order sees -1.
            var veraenderung_default = new MengePosition {MengeBasis = -1};

            foreach (var fa in fabelege)
            {
                // Manuell records the shared running value at this point, which is -1 only for the
                // first order.
                fa.MengeBasisSuggestions.Add(MengeVorschlagMode.Manuell, veraenderung_default.MengeBasis);
                fa.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Manuell);

                var modus = (MengeVorschlagMode) mdeBuilder.MdeBelegart.MengenVorschlagModus;
                if ((modus & MengeVorschlagMode.Restmenge) != 0)
                {
                    // Ermittle Restmenge aus FA Menge (gesamtmenge batch)
                    var restmenge =
                        fabelege.Sum(a=> (a.Fertigungmenge - a.Istmenge));
                    // Restmenge is the open quantity summed over the whole batch and is the same
                    // for every order. Example: orders with 100-40 and 50-10 give 100.
                    var sollPos = new MengePosition {MengeBasis = restmenge};
                    // Same seeding as the single-order case: the first time, the shared default
                    // takes the batch total, so FA_Menge and Restmenge match.
                    if (veraenderung_default.MengeBasis == -1) veraenderung_default.MengeBasis = sollPos.MengeBasis;
                    fa.MengeBasisSuggestions.Add(MengeVorschlagMode.FA_Menge, veraenderung_default.MengeBasis);
                    fa.MengeBasisSuggestions.Add(MengeVorschlagMode.Restmenge, sollPos.MengeBasis);
                    if (sollPos.MengeBasis <= veraenderung_default.MengeBasis)
                    {
                        veraenderung_default = sollPos;
                        fa.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Restmenge);
                    }
                }

                if ((modus & MengeVorschlagMode.MengeArtikeliste) != 0)
                {
                    // Starts at 0; an order with no matching article row or quantity offers no
                    // Artikel candidate.
                    var vorschlagFA = new MengePosition();
                    var artikelItem= mdeBuilder.MdeBelegart.Artikeln
                        .Find(a => a.Artikelnummer.ToLower() == fa.Artikelnummer.ToLower() &&
                                   a.AuspraegungID == fa.AuspraegungId);
                if (artikelItem == null)
                {
                    artikelItem = mdeBuilder.MdeBelegart.Artikeln.Find(a =>
                        (a.Artikelnummer.ToLower() == "" || a.Artikelnummer.ToLower() == "*") &&
                        a.AuspraegungID == 0);
                }

                if (artikelItem != null && !string.IsNullOrWhiteSpace(artikelItem.Artikelnummer) &&
                    artikelItem.Mengenvorschlag.HasValue)
                {
                        // Adding to the 0 start makes the candidate equal to this order's
                        // Mengenvorschlag.
                        vorschlagFA.MengeBasis += artikelItem.Mengenvorschlag.GetValueOrDefault();
                    if (veraenderung_default.MengeBasis == -1) veraenderung_default = vorschlagFA;
                    fa.MengeBasisSuggestions.Add(MengeVorschlagMode.Artikel, vorschlagFA.MengeBasis);
                    // The smaller of the batch rest and this order's article quantity wins. For
                    // example, a batch rest of 100 and a Mengenvorschlag of 25 make 25 the running
                    // value that later orders must undercut.
                    if (vorschlagFA.MengeBasis <= veraenderung_default.MengeBasis)
                    {
                        veraenderung_default = vorschlagFA;
                        fa.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Artikel);
                    }
                }
                }

                // MaxMenge für den Artikel
                if (mdeBuilder.MdeBelegart.MaxMenge > 0)
                {
                    var max = mdeBuilder.MdeBelegart.MaxMenge;
                    fa.MengeBasisSuggestions.Add(MengeVorschlagMode.Mengenwert, max);
                    // The cap runs inside the loop, once per order, and records Mengenwert for
                    // each order even when no clamping happens.
                    if (veraenderung_default.MengeBasis > max)
                    {
                        veraenderung_default.MengeBasis = max;
                        fa.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Mengenwert);
                    }
                }
            }

            // Only the single shared value is returned; per-order detail stays in each order's
            // MengeBasisSuggestions.
            return Task.FromResult(veraenderung_default.MengeBasis);
        }
    }

    /// <summary>
    /// Quantity suggestion for a single document position, combining scan, Soll/FA open quantity,
    /// bin stock and article list sources.
    /// </summary>
    public static class MengenVorschlagHandlerPps
    {
        public static async Task<MengePosition> SuggestMenge(MdeBelegBuilderBase mdeBuilder, MdeBelegPosition mdePos)
        {
            // Neue Logik für die Vorschlagsmenge
            var modus = (MengeVorschlagMode) mdeBuilder.MdeBelegart.MengenVorschlagModus;
            // With no mode flag set there is no suggestion at all, signalled by null rather than
            // by a -1 value.
            if (modus == 0)
            {
                return null;
            }

            // The null check comes after the mode test, so with mode 0 a null position returns
            // null without throwing.
            if (mdePos == null) throw new ArgumentNullException(nameof(mdePos));
            // Only article positions get suggestions; other position types return null.
            if (mdePos.PosType != MdePositionsType.Artikel)
            {
                return null;
            }

            // An article position without an article number is rejected; the article list lookup
            // below calls ToLower on it.
            if (string.IsNullOrWhiteSpace(mdePos.Artikelnummer)) throw new ArgumentNullException(nameof(mdePos.Artikelnummer));

            var vorschlag_default = new MengePosition {MengeBasis = -1};
            mdePos.MengeBasisSuggestions.Add(MengeVorschlagMode.Manuell, vorschlag_default.MengeBasis);
            mdePos.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Manuell);

            if ((modus & MengeVorschlagMode.Scann) != 0)
            {
                var scannPosition = await GetMengeFromScann(mdePos);
                if (scannPosition != null)
                {
                    // Scan is the first source, so when present it always seeds the default and
                    // becomes current. Negative scanned quantities are first floored to 0.
                    if (scannPosition.MengeBasis < 0) scannPosition.MengeBasis = 0;
                    if (vorschlag_default.MengeBasis == -1) vorschlag_default = scannPosition;
                    // At this point the default is the scan object itself, so the Scann entry
                    // holds the scanned value.
                    mdePos.MengeBasisSuggestions.Add(MengeVorschlagMode.Scann, vorschlag_default.MengeBasis);
                    if (scannPosition.MengeBasis <= vorschlag_default.MengeBasis)
                    {
                        vorschlag_default = scannPosition;
                        mdePos.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Scann);
                    }
                }
            }

            if ((modus & MengeVorschlagMode.Restmenge) != 0)
            {
                // Ermittle Restmenge aus Sollposition
                var restmengePosition = await GetMengeFromSoll(mdeBuilder, mdePos);
                // If no scan value exists, the default takes the Restmenge value in place, and
                // that number is logged under the FA_Menge key.
                if (vorschlag_default.MengeBasis == -1) vorschlag_default.MengeBasis = restmengePosition.MengeBasis;
                // When a scan seeded the default, FA_Menge records the scanned value instead of
                // the Restmenge.
                mdePos.MengeBasisSuggestions.Add(MengeVorschlagMode.FA_Menge, vorschlag_default.MengeBasis);
                mdePos.MengeBasisSuggestions.Add(MengeVorschlagMode.Restmenge, restmengePosition.MengeBasis);
                // GetMengeFromSoll never returns null or a negative value, so no checks are
                // needed. A scan of 30 against an open 20 makes Restmenge current with 20.
                if (restmengePosition.MengeBasis <= vorschlag_default.MengeBasis)
                {
                    vorschlag_default = restmengePosition;
                    mdePos.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Restmenge);
                }
            }

            // Singel + Platz + Artikel online -> Platzbestand prüfen
            if ((modus & MengeVorschlagMode.Platzbestand) != 0 && Startup.ServiceProvider.GetService<ISettingsService>().Online && mdePos.ArtikelItem.LagerfuehrungBool)
            {
                // The stock lookup runs only with the Platzbestand flag, the online setting from
                // the global service provider and a stock-managed article.
                var lagerplatzMenge = await GetMengeFromLagerbestand(mdeBuilder, mdePos);
                // A bin of 0 discards the result, matching the empty MengePosition the helper
                // returns in that case.
                if (lagerplatzMenge != null && mdePos.LagerPlatzID != 0)
                {
                    if (lagerplatzMenge.MengeBasis < 0)
                        lagerplatzMenge.MengeBasis = 0;
                    if (vorschlag_default.MengeBasis == -1) vorschlag_default = lagerplatzMenge;
                    // Unlike Scann, this records the stock value itself even when an earlier
                    // source set the running value.
                    mdePos.MengeBasisSuggestions.Add(MengeVorschlagMode.Platzbestand, lagerplatzMenge.MengeBasis);
                    if (lagerplatzMenge.MengeBasis <= vorschlag_default.MengeBasis)
                    {
                        vorschlag_default = lagerplatzMenge;
                        mdePos.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Platzbestand);
                    }
                }
            }

            if ((modus &  MengeVorschlagMode.MengeArtikeliste) != 0)
            {
                //Ermittle Menge aus Artikelliste in aktuellem Arbeitsplatz mit Priotität für Artikel + Auspräg
                var artikelItem = mdeBuilder.MdeBelegart.Artikeln
                    .Find(a => a.Artikelnummer?.ToLower() == mdePos.Artikelnummer.ToLower() &&
                               a.AuspraegungID == mdePos.AuspraegungID);
                // This fallback treats null, empty or whitespace article numbers as catch-all too,
                // but the check below still rejects those, leaving "*" as the usable catch-all.
                if (artikelItem == null)
                {
                    artikelItem = mdeBuilder.MdeBelegart.Artikeln.Find(a =>
                        (string.IsNullOrWhiteSpace(a.Artikelnummer) || a.Artikelnummer.ToLower() == "*") &&
                        a.AuspraegungID == 0);
                }

                if (artikelItem != null && !string.IsNullOrWhiteSpace(artikelItem.Artikelnummer) &&
                    artikelItem.Mengenvorschlag.HasValue)
                {
                    var artikelMenge = new MengePosition {MengeBasis = artikelItem.Mengenvorschlag.GetValueOrDefault()};
                    if (vorschlag_default.MengeBasis == -1) vorschlag_default = artikelMenge;
                    mdePos.MengeBasisSuggestions.Add(MengeVorschlagMode.Artikel, artikelMenge.MengeBasis);
                    if (artikelMenge.MengeBasis <= vorschlag_default.MengeBasis)
                    {
                        vorschlag_default = artikelMenge;
                        mdePos.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Artikel);
                    }
                }
            }

            // MaxMenge für den Artikel
            if (mdeBuilder.MdeBelegart.MaxMenge > 0)
            {
                // MaxMenge goes through the position's MengenCalculator with its MengeArt (the
                // default when unset), the same conversion GetMengeFromSoll applies to its result.
                var max = mdePos.MengenCalculator.GetMengeBasis(mdeBuilder.MdeBelegart.MaxMenge, mdePos.MengeArt.GetValueOrDefault());
                mdePos.MengeBasisSuggestions.Add(MengeVorschlagMode.Mengenwert, max);
                if (vorschlag_default.MengeBasis > max)
                {
                    vorschlag_default.MengeBasis = max;
                    mdePos.MengeBasisSuggestions.SetCurrentSuggestion(MengeVorschlagMode.Mengenwert);
                }
            }

            // Serial numbers and batches are cleared on the returned object, which may be the
            // scanned pallet quantity or the stock result, so only the quantity is passed on.
            vorschlag_default.SerienNrn.Clear();
            vorschlag_default.Chargen.Clear();

            // MengeBasis is -1 when modes are set but none produced a value.
            return vorschlag_default;
        }


        public static async Task<MengePosition> GetMengeFromScann(MdeBelegPosition mdePos)
        {
            // Only the first reference and its first pallet are considered. A missing reference,
            // pallet or pallet item yields null, which the caller skips.
            var mdeRef = mdePos.Referenzen.FirstOrDefault();
            if (mdeRef == null) return null;
            var mdePal = mdeRef.Paletten.FirstOrDefault();
            if (mdePal == null) return null;
            return await Task.FromResult(mdePal.PalettePosItem?.ToMenge());
        }

        public static async Task<MengePosition> GetMengeFromSoll(MdeBelegBuilderBase mdeBuilder,MdeBelegPosition mdePos)
        {
            var menge = new MengePosition();
            decimal vorschlag = default;
            // Sources are tried in order: the Soll position, then the FA position, then the
            // document's own FA when the Belegart affects stock and the article and variant match.
            // Otherwise the suggestion stays 0.
            if (mdePos.SollBelegPosition != null)
                vorschlag = mdePos.SollBelegPosition.Menge.GetValueOrDefault() -
                            mdePos.SollBelegPosition.MengeVerarbeitet.GetValueOrDefault();
            else if (mdePos.FaBelegPosition != null)
                vorschlag = mdePos.FaBelegPosition.Fertigungmenge.GetValueOrDefault() -
                            await GetFaPositionIstMenge(mdePos.FaBelegPosition);
            else if (mdeBuilder.MdeBelegart.Bestandswirkung>0 && 
                     mdeBuilder.FaBeleg!=null &&
                     mdePos.Artikelnummer==mdeBuilder.FaBeleg.Artikelnummer && 
                     mdePos.AuspraegungID== mdeBuilder.FaBeleg.AuspraegungId)
            {
                // wenn bei artikel + auspräg zu FA diese als Vorschlag 
                var erfMenge = mdeBuilder.MdeBeleg.Positionen
                    .Where(a=>a.Artikelnummer == mdeBuilder.FaBeleg.Artikelnummer &&
                              a.AuspraegungID == mdeBuilder.FaBeleg.AuspraegungId).Sum(a=>a.Menge.GetValueOrDefault());
                // Quantities of the same article already entered in this document are deducted.
                // Fertigungmenge 100, Istmenge 30 and positions of 20 and 15 give 35. The article
                // comparison here is case-sensitive, unlike the list lookups.
                vorschlag = mdeBuilder.FaBeleg.Fertigungmenge - mdeBuilder.FaBeleg.Istmenge -erfMenge;
            }

            // Negative open quantities become 0, so the value handed to the conversion is never
            // below 0.
            vorschlag = Math.Max(vorschlag, 0);
            menge.MengeBasis = mdePos.MengenCalculator.GetMengeBasis(vorschlag, mdePos.MengeArt.GetValueOrDefault());
            return menge;
        }

        public static async Task<MengePosition> GetMengeFromLagerbestand(MdeBelegBuilderBase mdeBuilder,
            MdeBelegPosition mdePos)
        {
            // With no article or no bin, this returns an empty MengePosition rather than null; the
            // caller above skips it when no bin is selected.
            if (mdePos == null || string.IsNullOrEmpty(mdePos.Artikelnummer) || mdePos.LagerPlatzID == 0 )
                return new MengePosition();
            // Platzmenge ermitteln via Online erst
            var provBestandArtikel = new ArtikelBestandDataProvider(null);
            // Passes the document's workplace, the bin, article and variant, with no Mengenart, to
            // the online stock provider; its result, possibly null, is returned as is.
            var menge = await provBestandArtikel.GetArtikelLagerplatzBestand(
                mdeBuilder.MdeBeleg.Arbeitsplatz, mdePos.LagerPlatzID, mdePos.Artikelnummer,
                mdePos.AuspraegungID, default(ArtikelMengenart?));
            return menge;
        }
        
        public static async Task<decimal> GetFaPositionIstMenge(FaBelegPositionItem faBelegPosition)
        {
            // A null position counts as 0 delivered.
            if (faBelegPosition == null) return default;
            // Istmenge minus der Istmenge der Verschnitte 
            var mengeVerschnitt = await new PpsRueckmeldungenService(null).GetGemeldeteMenge(faBelegPosition.BelID, faBelegPosition.BelPosID, faBelegPosition.RessourceNummer, faBelegPosition.AuspraegungID.GetValueOrDefault(), 7);
            var istMenge = faBelegPosition.Istmenge.GetValueOrDefault() - mengeVerschnitt;
            // Floored at 0: Istmenge 10 with 12 reported gives 0, so GetMengeFromSoll then
            // suggests the full Fertigungmenge.
            if (istMenge < 0)
            {
                istMenge = default;
            }

            return istMenge;
        }

    }
}
