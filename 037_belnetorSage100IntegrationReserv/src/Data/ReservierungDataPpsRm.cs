/*
 * Manages the reservations that a production feedback (Rueckmeldung) posts against the batch
 * reservations of its production order position. Get loads them and caches them on the feedback,
 * and Delete removes those of one feedback. Save turns the batches of a good feedback into
 * negative reservations, each capped by what the production reservations still leave free.
 * SetAutoChargen fills a batch-managed feedback that has no batches with stock of the batches
 * still reserved for the position, which gives Save batches to work with. Delete, Save and
 * SetAutoChargen handle only feedbacks of type PSRueckmeldungsTyp.Rueckmeldung.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using static belnetor.Sage100.Integration.Reservierung.Const.Enums;
using belnetor.Sage100.Integration.Reservierung.Helper;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Integration.Reservierung.Data
{
    using Reservierung = belnetor.Sage100.Integration.Reservierung.Items.Reservierung;
    public static class ReservierungDataPpsRm
    {
        /// <summary>
        /// Returns the list cached on the feedback when there is one. Otherwise it loads the
        /// PpsRueckmeldung reservations keyed by document, position and feedback handle and caches
        /// them. Later calls for the same feedback then skip the load.
        /// </summary>
        public static ReservierungenList Get(Mandant man, Rueckmeldung rm)
        {
            if (rm.HatReservierungenPps())
            {
                return rm.GetReservierungenPps();
            }

            ReservierungenList ret = ReservierungData.GetList(man,
                                                              DispositionsTyp.PpsRueckmeldung,
                                                              rm.BelegHandle,
                                                              rm.BelegPositionsHandle,
                                                              rm.RueckmeldungsHandle,
                                                              0);
            rm.SetReservierungenPps(ret);
            return ret;
        }

        /// <summary>
        /// Deletes the PpsRueckmeldung reservations keyed by this feedback's handle. Feedbacks of
        /// any other type return without deleting.
        /// </summary>
        public static void Delete(Mandant man, Rueckmeldung rm)
        {
            if (rm.RueckmeldungTyp != PSRueckmeldungsTyp.Rueckmeldung)
            {
                return;
            }

            ReservierungData.Delete(man,
                                    DispositionsTyp.PpsRueckmeldung,
                                    rm.BelegHandle,
                                    rm.BelegPositionsHandle,
                                    rm.RueckmeldungsHandle);
        }

        /// <summary>
        /// Creates one negative reservation per reported batch that still has free
        /// production-reserved quantity. It returns early for non-good feedbacks and for positions
        /// without production reservations.
        /// </summary>
        public static void Save(Mandant man, Rueckmeldung rm)
        {
            // bei Gutmeldung Reservierungen für die Chargen anlegen
            if (rm.RueckmeldungTyp != PSRueckmeldungsTyp.Rueckmeldung)
            {
                return;
            }

            // Reservierungen zur Fertigungsposition prüfen
            ReservierungenList availableReservierungen =
                ReservierungData.GetList(man,
                                         DispositionsTyp.Fertigung,
                                         rm.BelegHandle,
                                         rm.BelegPositionsHandle);

            // Without production reservations for the position there is nothing to cap against, so
            // no feedback reservations are created.
            if (availableReservierungen.Count == 0)
            {
                return;
            }

            // Gebuchte Reservierungen holen
            ReservierungenList reservUsed = ReservierungData.GetList(man,
                                                                     DispositionsTyp.PpsRueckmeldung,
                                                                     rm.BelegHandle,
                                                                     rm.BelegPositionsHandle);

            // The used list above is requested by document and position only, without the feedback
            // handle. reservRueck collects the new reservations. The batches below are grouped
            // across all storage places by exact Charge, with their quantities summed. Places
            // without a batch collection contribute nothing.
            ReservierungenList reservRueck = new ReservierungenList();

            // Chargen der Rückmeldung gruppieren
            List<ChargePositionItem> chargen =
                rm.Lagerplaetze
                    .SelectMany(l => l.ChargenCollection ?? new ChargenEintragCollection())
                    .GroupBy(c => c.Charge)
                    .Select(group => new ChargePositionItem
                    {
                        Charge = group.Key,
                        Menge = group.Sum(x => x.Menge)
                    })
                    .ToList();

            foreach (ChargePositionItem ch in chargen)
            {
                decimal freeResMenge = 0;
                // Production reservations and used feedback reservations are matched to the batch
                // ignoring case. Missing base quantities count as zero.
                var reservationen = availableReservierungen.Where(r => r.Charge.ToLower() == ch.Charge.ToLower());
                decimal used = reservUsed
                                .Where(r => r.Charge.ToLower() == ch.Charge.ToLower())
                                .Sum(r => r.MengeBasis ?? 0);

                // nur die nicht gebuchten anzeigen bzw. verechnen
                if (reservationen != null)
                {
                    // The free quantity is everything reserved for the batch minus what was
                    // already used. For example, reservations of 10 and 5 with 12 used leave 3. It
                    // can be zero or negative when more was used than reserved.
                    freeResMenge += reservationen.Sum(f => f.MengeBasis ?? 0) - used;
                }

                // Wenn keine freie Menge mehr vorhanden ist, wird keine Reservierung angelegt
                if (freeResMenge > 0)
                {
                    // Each new reservation is negative and expires at the date
                    // ExpirationCalculator derives from now. It carries this feedback's handle as
                    // BelPosStId, the same key Get and Delete use.
                    Reservierung res = new(man)
                    {
                        Mandant = man.Id,
                        Ablaufdatum = ExpirationCalculator.GetExpirationDate(man, DateTime.Now),
                        Artikelnummer = rm.Artikelnummer,
                        AuspraegungId = rm.AuspraegungsHandle,
                        BelId = rm.BelegHandle,
                        BelPosId = rm.BelegPositionsHandle,
                        BelPosStId = rm.RueckmeldungsHandle,
                        Charge = ch.Charge,
                        ReservierungWirkung = ReservierungWirkung.Negativ,
                        Type = DispositionsTyp.PpsRueckmeldung,
                        StatusBenutzer = man.Benutzer.Name,
                        StatusDatum = DateTime.Now,
                        Liefertermin = rm.DatumZeitStart,
                    };

                    // The quantity is the smaller of the batch's reported quantity and the free
                    // quantity. With 3 free and 5 reported it is 3; with 2 reported it is 2. Equal
                    // values take the else branch with the same result.
                    if (freeResMenge > ch.Menge)
                    {
                        res.MengeBasis = ch.Menge;
                        res.MengeLager = ch.Menge;
                    }
                    else
                    {
                        res.MengeBasis = freeResMenge;
                        res.MengeLager = freeResMenge;
                    }

                    reservRueck.Add(res);
                }

                // speichern der Reservierungen für die gebuchten Chargen
                ReservierungData.Save(man, reservRueck);
            }
        }

        /// <summary>
        /// Assigns batches and quantities to a good feedback automatically, drawing on stock of
        /// batches that still have production-reserved quantity. It leaves the feedback unchanged
        /// whenever one of the checks below fails.
        /// </summary>
        public static void SetAutoChargen(Mandant man, Rueckmeldung rm)
        {
            // nur Gutmeldungen werden berücksichtigt
            if (rm.RueckmeldungTyp != PSRueckmeldungsTyp.Rueckmeldung)
            {
                return;
            }

            // wenn der Artikel keine Chargenverwaltung hat wird hier aufgehört
            ArtikelItem artikelItem = ArtikelData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, rm.Artikelnummer, true);

            // Only an article known to have no batch obligation stops here. A null article passes
            // on to the stock and quantity calls below.
            if (artikelItem != null && artikelItem.Chargenpflicht == (int)belnetor.Shared.FromSage.ArtikelChargenPflicht.KeinePflicht)
            {
                return;
            }

            // The collection must exist because it is queried, cleared and refilled below.
            if (rm.Lagerplaetze == null)
            {
                rm.Lagerplaetze = new LagerPositionCollection();
            }

            // wenn der Chargenartikel bereits Chargen hat aufhören
            if (rm.Lagerplaetze.Any(lp => lp.ChargenCollection?.Count > 0))
            {
                // Batches already entered on any place are kept; automatic assignment only fills a
                // feedback with none.
                return;
            }

            // Reservierungen zur Fertigungsposition prüfen
            ReservierungenList availableReservierungen = ReservierungData.GetList(man, DispositionsTyp.Fertigung, rm.BelegHandle, rm.BelegPositionsHandle);

            // No production reservations means no candidate batches.
            if (availableReservierungen.Count == 0)
            {
                return;
            }

            // die Menge die schon für die PPS Rueckmeldung verbraucht ist aus anderen Rueckmeldungeen abziehen
            ReservierungenList reservUsed = ReservierungData.GetList(man, DispositionsTyp.PpsRueckmeldung, rm.BelegHandle, rm.BelegPositionsHandle);
            availableReservierungen.ForEach(res =>
            {
                // All used reservations per batch are subtracted, and Charge is compared
                // exactly. The change is made in the loaded list, so batches with nothing left
                // drop out below.
                Reservierung resUsed = reservUsed.Find(r => r.Charge == res.Charge);
                if (resUsed != null)
                {
                    res.MengeBasis = res.MengeBasis - reservUsed.Where(r => r.Charge == res.Charge).Sum(r => r.MengeBasis ?? 0);
                }
            });

            // Only batches with base quantity left after the subtraction become candidates. A
            // batch with several reservations can appear more than once.
            string[] chargen = availableReservierungen
                               .Where(r => r.MengeBasis > 0)
                               .Select(r => r.Charge)
                               .ToArray();

            if (chargen.Any() == false)
            {
                return;
            }

            int[] lagerplaetze = rm.Lagerplaetze.Select(p => p.PlatzHandle).ToArray();

            // The stock search is limited to the feedback's storage places, or to its single
            // LagerplatzHandle when it has none.
            if (lagerplaetze.Any() == false) lagerplaetze = new int[] { rm.LagerplatzHandle };

            // A company property selects storage-place stock or shipping-unit stock. The same
            // choice applies to the fallback query below.
            ReservierungDatenherkunftBestand resHerkunft =
                (ReservierungDatenherkunftBestand)man.PropertyManager.GetValue(250209339).ToInt16();

            MengePositionItemCollection bestaende = resHerkunft == ReservierungDatenherkunftBestand.Lagerplatzbestand ?
                    LagerbestandData.GetChargeBestand(man, artikelItem, rm.AuspraegungsHandle, chargen, lagerplaetze, null, false) :
                    LagerbestandData.GetVersandeinheitenChargeBestand(man, artikelItem, rm.AuspraegungsHandle, chargen, lagerplaetze, null, false);

            // Funktionalität Lagerplatzbestand auf Standardlagerplatzbestand zurrück
            if (bestaende.Count == 0)
            {
                // When the chosen places hold none of the candidate batches, the query is repeated
                // without a place filter.
                bestaende = resHerkunft == ReservierungDatenherkunftBestand.Lagerplatzbestand ?
                    LagerbestandData.GetChargeBestand(man, artikelItem, rm.AuspraegungsHandle, chargen, null, null, false) :
                    LagerbestandData.GetVersandeinheitenChargeBestand(man, artikelItem, rm.AuspraegungsHandle, chargen, null, null, false);
            }

            MengenCalculator mc = new(artikelItem);
            // The feedback quantity is converted from entry unit to base unit so it can be
            // compared with the stock's base quantities.
            decimal RueckmeldungMengeBasis = mc.GetMengeBasis(rm.Menge, belnetor.Shared.FromSage.ArtikelMengenart.Erfassung, false);

            // Wenn der Lagerplatzbestand unter der Gutmenege ist wird hier aufgehört, damit die restlichen Positions bestände aus dem Standardlagerplatz bestand genutzt werden können
            if (bestaende.Sum(b => b.MengeBasis) < RueckmeldungMengeBasis)
            {
                // If all found stock cannot cover the quantity, the feedback's places stay as they
                // were.
                return;
            }

            // The existing places hold no batches at this point. They are replaced by one position
            // per stock entry drawn.
            rm.Lagerplaetze.Clear();

            foreach (MengePositionItem chargenBestand in bestaende)
            {
                if (RueckmeldungMengeBasis == 0) break;

                // Each stock entry supplies the smaller of its base quantity and what is still
                // needed. For example, 12 needed from stocks of 5 and 10 gives positions of 5 and
                // 7, and the loop then stops at zero.
                LagerPosition lp = RueckmeldungMengeBasis > chargenBestand.MengeBasis ?
                                    chargenBestand.Pull(chargenBestand.MengeBasis).ToLagerPosition() :
                                    chargenBestand.Pull(RueckmeldungMengeBasis).ToLagerPosition();

                // The position's entry-unit quantity is recalculated from the base quantity
                // pulled, with the same calculator used for the feedback quantity.
                lp.Menge = mc.GetMenge(lp.MengeBasis, belnetor.Shared.FromSage.ArtikelMengenart.Erfassung, false);

                rm.Lagerplaetze.Add(lp);

                // The remaining need drops by exactly what was pulled, so it reaches zero once
                // enough stock is assigned.
                RueckmeldungMengeBasis = RueckmeldungMengeBasis - lp.MengeBasis;
            }
        }
    }
}
