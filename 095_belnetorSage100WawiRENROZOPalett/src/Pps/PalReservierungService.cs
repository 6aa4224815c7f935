/*
 * Assigns pallet-bound reservations of a production order to requested quantities, and nets the
 * reservations that other documents hold on a pallet position. AssignPalettenReservations takes
 * the cached reservation list from GetReservierungenFa. It checks each candidate against its
 * pallet position through SyncWithPalettePosition, then subtracts the assigned part from both the
 * reservation and the cached pallet position. Both caches live as long as the service instance, so
 * later calls on the same instance see quantities that earlier calls already consumed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Dapper;
using NLog;
using Renlarex.OfficeLine.Engine;
using ReservierungWirkung = belnetor.Sage100.Integration.Reservierung.Const.Enums.ReservierungWirkung;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Pps
{
    internal class PalReservierungService
    {
        private readonly ILogger logger = LogManager.GetCurrentClassLogger();
        /// <summary>
        /// Reservation lists per order, article and variant key; AssignPalettenReservations changes
        /// these lists in place, so they hold remaining quantities rather than database values.
        /// </summary>
        private readonly Dictionary<string, ReservierungenList> _cache = new Dictionary<string, ReservierungenList>();
        /// <summary>
        /// Pallets loaded so far, keyed by PaletteItem.GetCollectionKey; their positions are
        /// reduced through SubstractMenge as reservations are assigned.
        /// </summary>
        private readonly PaletteItemCollection loadedPaletten = new PaletteItemCollection();

        /// <summary>
        /// Loads a pallet through palMgr only on the first request for its shipping unit and year,
        /// and answers every later request, for any stId, from the cached pallet. Returns null when
        /// palMgr finds no position, or when the cached pallet has no position with that StID.
        /// </summary>
        private PalettePosItem GetPalettePosition(PalettenManager palMgr, long versandeinheit, short belegjahr, int stId)
        {
            var key = PaletteItem.GetCollectionKey(versandeinheit, belegjahr);

            if (!this.loadedPaletten.Contains(key))
            {
                var palPos = palMgr.GetPalettePos(versandeinheit, belegjahr, stId);
                if (palPos == null)
                    return null;

                // The whole parent pallet is cached, so other positions of the same pallet need no
                // further palMgr call.
                this.loadedPaletten.Add(palPos.ParentPalette);
            }

            return this.loadedPaletten[key].Positionen.FirstOrDefault(pp => pp.StID == stId);
        }

        /// <summary>
        /// Clamps res.MengeBasis to what the cached pallet still holds and sets it to 0 when the
        /// pallet or charge is unusable. The caller subtracts the assigned part from the cached
        /// position. Example: position 10, reservation 4 gives a returned reference of 4; assigning
        /// all 4 leaves 6 for the next reservation.
        /// </summary>
        private PalPosReferenceItem SyncWithPalettePosition(Reservierung res, PalettenManager palMgr, bool ignoreLagerplatzId, int[] platzIds = null)
        {
            var palPos = GetPalettePosition(palMgr, res.Versandeinheit.GetValueOrDefault(), res.Belegjahr.GetValueOrDefault(), res.StId.GetValueOrDefault());

            if (palPos == null)
            {
                logger.Warn($"ReservierungId: {res.ReservierungsId}. PalettePosition not found");
                res.MengeBasis = default(decimal);
                return null;
            }

            if (!palPos.ParentPalette.IstInBestand)
            {
                logger.Warn($"ReservierungId: {res.ReservierungsId}. Palette not in Bestand");
                res.MengeBasis = default(decimal);
                return null;
            }

            // Example: reserved 8 while the position holds 5 gives MengeBasis 5.
            if (palPos.MengeBasis <= res.MengeBasis)
            {
                logger.Warn($"ReservierungId: {res.ReservierungsId}. PalettePosition Menge less than expected. Reserved {res.MengeBasis}, InBestand {palPos.MengeBasis}");

                res.MengeBasis = palPos.MengeBasis;
            }

            if (!string.IsNullOrEmpty(res.Charge))
            {
                // Charges are compared case-insensitively via ToLower.
                var pChg = palPos.Chargen.FirstOrDefault(ch => ch.Charge.ToLower() == res.Charge.ToLower());


                if (pChg == null)
                {
                    logger.Warn($"ReservierungId: {res.ReservierungsId}. PalettePosition Charge not in Bestand");

                    res.MengeBasis = default(decimal);
                    return null;
                }

                if (pChg.Menge < res.MengeBasis)
                {
                    logger.Warn($"ReservierungId: {res.ReservierungsId}. PalettePosition Charge Menge less than expected. Reserved {res.MengeBasis}, InBestand {pChg.Menge}");

                    res.MengeBasis = pChg.Menge;
                }
            }

            // When a place filter is given and the pallet is on none of those places, the
            // reservation is skipped without a warning.
            if (platzIds != null
                && platzIds.Any()
                && !platzIds.Any(l => l == palPos.ParentPalette.LagerplatzID))
                return null;

            // A pallet on a different place than the reservation is accepted only when it is on a
            // listed place or ignoreLagerplatzId is set; the caller sets that flag when the
            // requested quantity has PlatzId 0.
            if (res.PlatzID != palPos.ParentPalette.LagerplatzID
                && (platzIds == null || !platzIds.Any(l => l == palPos.ParentPalette.LagerplatzID))
                && !ignoreLagerplatzId)
            {
                logger.Warn($"ReservierungId: {res.ReservierungsId}. Palette is on another lagerplatz");

                return null;
            }

            // The reservation takes over the pallet's current place, so the result carries where
            // the goods actually are.
            res.PlatzID = palPos.ParentPalette.LagerplatzID;

            var clonePalPos = palPos.Clone(false);
            // SetMenge is applied to the clone with the clamped reservation quantity; palPos
            // itself is reduced only later, by the caller.
            clonePalPos.SetMenge(res.ToMengePositionItem());

            return clonePalPos.ToPalPosReference();
        }

        public ReservierungenList GetReservierungenFa(Mandant man, int faBelId, string artikelnummer, int auspraegungId)
        {
            // Example key: order 4711, article A-1, variant 0 gives "4711:A-1:0".
            var key = $"{faBelId}:{artikelnummer}:{auspraegungId}";

            if (!_cache.ContainsKey(key))
                _cache.Add(key, ReservierungData.GetVersandeinheitReservierungenForFertigungMitBestand(man, faBelId, artikelnummer, auspraegungId));

            return _cache[key];
        }

        /// <summary>
        /// Returns clones of the reservations that carry only the assigned quantities. The cached
        /// reservations and pallet positions keep the remainders, and the Menge of each mengenSoll
        /// entry drops to the part that could not be covered.
        /// </summary>
        public List<Reservierung> AssignPalettenReservations(Mandant man, PalettenManager palManager, int faBelId, ArtikelItem artikel, int auspraegungId, ChargeLpCol mengenSoll,
            int[] platzIds = null)
        {
            var returnList = new List<Reservierung>();

            var reservierungen = GetReservierungenFa(man, faBelId, artikel.Artikelnummer, auspraegungId);

            // With a descending sort, entries that have a charge come before those with a null or
            // empty charge. Within a charge, a positive PlatzId comes before PlatzId 0, so
            // specific requests take reservations before wildcard ones.
            foreach (var menge in mengenSoll.Values.Where(v => v.Menge > 0)
                                         .OrderByDescending(v => v.Charge)
                                         .ThenByDescending(v => v.PlatzId))
            {
                // This lazy query is re-evaluated for each requested quantity, so reservations
                // used up by earlier entries (MengeBasis 0) drop out.
                var passend = reservierungen.Where(r => r.MengeBasis > 0);

                // Without a requested charge, reservations of every charge qualify.
                if (!string.IsNullOrWhiteSpace(menge.Charge))
                    passend = passend.Where(r => r.Charge?.ToLower() == menge.Charge.ToLower());

                foreach (var item in passend)
                {
                    var palPos = SyncWithPalettePosition(item, palManager, menge.PlatzId == 0, platzIds);

                    // Sync can cut MengeBasis to 0 and still return a reference, for example when
                    // the pallet position holds nothing.
                    if (palPos == null || item.MengeBasis == 0)
                        continue;

                    var result = item.Clone(false);

                    // Example: reservation 10 and request 4 give result 4, reservation 6 and
                    // request 0. Reservation 3 and request 5 give result 3, reservation 0, and
                    // request 2 left for the next candidate.
                    if (item.MengeBasis >= menge.Menge)
                    {
                        item.MengeBasis -= menge.Menge;
                        result.MengeBasis = menge.Menge;
                        menge.Menge = 0;
                    }
                    else
                    {
                        menge.Menge -= item.MengeBasis.GetValueOrDefault();
                        result.MengeBasis = item.MengeBasis.GetValueOrDefault();
                        item.MengeBasis = 0;
                    }

                    // Removes the assigned part from the cached pallet position, so later
                    // reservations on it see less stock; the lookup finds the same cached position
                    // that Sync just returned non-null for.
                    GetPalettePosition(palManager, item.Versandeinheit.GetValueOrDefault(), item.Belegjahr.GetValueOrDefault(), item.StId.GetValueOrDefault())
                        .SubstractMenge(result.ToMengePositionItem(), false);

                    returnList.Add(result);

                    // Stops scanning once the request is covered; the remaining reservations stay
                    // available for later requests.
                    if (menge.Menge == 0)
                        break;
                }
            }
            
            return returnList;
        }

        /// <summary>
        /// Nets the reservations that other documents (BelId other than ignoreId) hold on one
        /// pallet position: positive ones are added, negative ones subtracted, and those with Keine
        /// skipped. Without such rows, the newly created MengePositionItem is returned unchanged.
        /// </summary>
        public MengePositionItem GetVersandeinheitReservierung(Mandant man, long versandeinheit, short belegJahr, int stId, int ignoreId)
        {
            const string sql = @"select * from abaReservierungen where Mandant = @mandant and Versandeinheit = @versandeinheit and BelegJahr = @belegJahr and StId = @stId and BelId != @belId and IstGeloescht = 0";

            var reservierungen = man.MainDevice.Query<Reservierung>(sql, new { mandant = man.Id, versandeinheit, belegJahr, stId, belId = ignoreId }, true);

            var list = new MengePositionItem();

            // Deleted rows are already excluded by the SQL. The descending sort by effect fixes
            // the order in which additions and subtractions are applied.
            foreach (var item in reservierungen.Where(r => !r.IstGeloescht).OrderByDescending(r => r.ReservierungWirkung))
            {
                if (item.ReservierungWirkung == ReservierungWirkung.Keine)
                {
                    continue;
                }

                if (item.ReservierungWirkung == ReservierungWirkung.Positiv)
                    list.Add(item.ToMengePositionItem());

                if (item.ReservierungWirkung == ReservierungWirkung.Negativ)
                    list.Substract(item.ToMengePositionItem(), true);
            }

            return list;
        }
    }
}
