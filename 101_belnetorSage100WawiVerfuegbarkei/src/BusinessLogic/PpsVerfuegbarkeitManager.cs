/*
 * Checks and books the availability of a document's material positions against cached article
 * stock, and covers shortfalls with producible quantity from production orders.
 * PrepareVerfuegbarkeit takes each dirty position and first gives back what it had reserved
 * (HandleZugang), then reserves what it now needs (HandleAbgang). Available stock is taken first,
 * then producible quantity, and extra demand is recorded on a new or existing production order in
 * _fasList. ExecuteVerfuegbarkeit then links those orders to the document and synchronizes them
 * again, so it relies on an earlier Prepare call on the same instance. GetArtikelBestandCollection
 * builds a stock view for a single position from the same article cache.
 */
using Renlarex.Core.Data;
using System;
using System.Linq;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Feiertage.BusinessLogic;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Bestand;
using belnetor.Sage100.Wawi.Verfuegbarkeit.DataAccess;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Entities;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Extensions;
using belnetor.Sage100.Wawi.Verfuegbarkeit.Helpers;
using Newtonsoft.Json;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Verfuegbarkeit.BusinessLogic
{
    public class PpsVerfuegbarkeitManager : PpsVerfuegbarkeitManagerBase
    {
        /// <summary>
        /// Production orders collected by PrepareVerfuegbarkeit, looked up by order id and replaced
        /// on every Prepare call. While it is still null, ExecuteVerfuegbarkeit does nothing.
        /// </summary>
        [JsonIgnore] private FaBelegeCache _fasList;

        public PpsVerfuegbarkeitManager()
        {
        }

        /// <summary>
        /// After the base setup, production orders are registered for every saved material
        /// position. A failure there is logged and propagates out of the constructor.
        /// </summary>
        public PpsVerfuegbarkeitManager(Mandant man, Beleg beleg) : base(man, beleg)
        {
            EinlastenFertigungsAuftraege(man, beleg);
        }

        public override ArtikelBestandCollection GetArtikelBestandCollection(Mandant man, Beleg beleg, BelegPosition belPos)
        {
            // Positions of type "MA" or material kind "IT" get an empty collection and take no
            // part in the stock calculation.
            if (belPos.RessourceTyp == "MA" || belPos.Materialteileart == "IT")
            {
                return new ArtikelBestandCollection();
            }

            ResetCache(man, beleg);

            // BestandCollection vom Artikel im Lager holen. Kann mit vorhandenen Daten im Verfügbarkeitssatz nciht sein 
            // der das kennt evtl. die produzierbaren Mengen nicht.
            // Man muss den Zugriff auf die BestandCollection ohne Datensatz tätigen. => Artikel-Methode!
            var artikelStr = ArtikelStructure(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle,
                                                 belPos.Variante, beleg.Standort(),
                                                 belPos.Bedarfstermin
                                            );

            // The cached stock is cloned before quantities are pulled from it in the loop below.
            var bestList = _artikelBestandCacheLoaded.GetBestand(man, artikelStr).Clone();

            // Only positions with the same article number and the same characteristic touch this
            // stock. Of those, only unsaved ones (handle 0) have their production quantity pulled
            // at their due date. A saved belPos never matches itself because its handle is
            // non-zero; an unsaved belPos is skipped by comparing UUIDs case-insensitively.
            foreach (var bestPos in beleg.PositionenMaterial()
                                         .Where(x => x.RessourceNummer == artikelStr.ArtikelItem.Artikelnummer
                                                  && x.AuspraegungsHandle == artikelStr.AuspraegungId))
            {
                // Alle Dispoelemente die nicht selbst sind, bzw. eine andere UUID haben.
                if (bestPos.BelegPositionsHandle == 0 && (bestPos.BelegPositionsHandle != belPos.BelegPositionsHandle ||  !string.Equals(bestPos.BelPosUuid(), belPos.BelPosUuid(), StringComparison.InvariantCultureIgnoreCase)))
                    bestList.PullMenge(bestPos.FertigungmengeBasis(man), bestPos.BedarfsterminLoaded(man));
            }

            // An unsaved position has no production-order causers yet, so the view ends after the
            // pulls.
            if (belPos.BelegPositionsHandle == 0)
                return bestList;

            // A missing causer set is replaced by an empty one, so the sums below become 0 instead
            // of failing.
            var verursacher = PpsData.GetPpsVerursacher(man, belPos.BelegPositionsHandle, DispositionBedarfsverursacher.FaBelegeMaterial) ?? new PpsFaBelegeBedarfVerursacherSet();
            // The quantity already linked to production orders counts as producible. Example: open
            // quantity 10 with causers summing to 4 gives producible 4 and, if the position has
            // planning effect, available 10 − 4 = 6.
            bestList.PushProducibleMenge(belPos.RessourceNummer, belPos.AuspraegungsHandle, verursacher.Sum(x => x.MengeBasisValue), belPos.BedarfsterminLoaded(man));

            if (belPos.MitDispoWirkung(man))
                bestList.PushAvailableBestand(belPos.RessourceNummer, belPos.AuspraegungsHandle, belPos.FertigungmengeOffen(man) - verursacher.Sum(x => x.MengeBasisValue), belPos.BedarfsterminLoaded(man));

            return bestList;
        }

        /// <summary>
        /// Errors and the order cache are reset on every call, so results of an earlier run are
        /// dropped. The method returns early if the licence check fails or if no position is dirty.
        /// </summary>
        public override void PrepareVerfuegbarkeit(Mandant man, Beleg beleg)
        {
            Errors.Clear();
            _fasList = new FaBelegeCache();

            if (!BasicFunctions.Lizenzpruefung(man, null, true, Errors))
            {
                TraceLog.LogError(Errors.GetDescriptionSummary());
                return;
            }

            var dirtyPositionen = beleg.GetDirtyVerfuegbarkeitPositionen().ToList();
            if (dirtyPositionen.Count == 0)
                return;

            ResetCache(man, beleg);

            foreach (var belPos in dirtyPositionen)
            {
                // Number format for error messages; it becomes, for example, "N3" once the
                // article's base precision of 3 is known. If ArtikelStructure throws, it stays
                // plain "N".
                var errFormatMenge = "N";
                try
                {
                    var artikelStr = ArtikelStructure(man, belPos.ArtikelItem(man), belPos.AuspraegungsHandle, PpsData.GetPpsVariante(man, belPos), beleg.Standort(), belPos.Bedarfstermin);
                    errFormatMenge = $"{errFormatMenge}{artikelStr.BasisNks}";
                    var bestList = _artikelBestandCacheLoaded.GetBestand(man, artikelStr);

                    // A failure for one position is turned into error 25020 with that position's
                    // data, and the loop carries on with the next position.
                    HandleMenge(man, beleg, belPos, bestList, PpsData.GetPpsVerursacher(man, belPos.BelegPositionsHandle, DispositionBedarfsverursacher.FaBelegeMaterial), _fasList, errFormatMenge);
                }
                catch (Exception ex)
                {
                    string err = string.Format(Properties.Resources.ErrBelegPositionMengeNichtVerfuegbarPps, belPos.Artikelnummer, belPos.PositionExtern, belPos.RessourceNummer, belPos.FertigungmengeBasisRest(man).ToString(errFormatMenge), ex.Message);
                    Errors.AppendError(25020, err);
                }
            }

            try
            {
                // Runs even when some positions failed, so orders changed by successful positions
                // are still synchronized. Errors here are recorded rather than thrown.
                PpsHelper.SynchFertigungsAuftraege(_fasList, true);
            }
            catch (Exception e)
            {
                Errors.AppendError(25020,
                                   string.Format(Properties.Resources.ErrFertigungsauftragErzeugenLoeschenAendern, e.Message));
            }
        }

        public override void ExecuteVerfuegbarkeit(Mandant man, Beleg beleg)
        {
            // Nothing to do unless Prepare has filled the order cache.
            if (_fasList == null || !_fasList.Any())
                return;

            // Each collected order's causers are synchronized with this document before the orders
            // themselves are synchronized.
            _fasList.Values.ForEach(fa => PpsHelper.SynchBelegVerursacher(fa, beleg));

            try
            {
                PpsHelper.SynchFertigungsAuftraege(_fasList, false);
            }
            catch (Exception e)
            {
                Errors.AppendError(25020,
                                   string.Format(Properties.Resources.ErrFertigungsauftragErzeugenLoeschenAendern, e.Message));
            }
        }

        internal void EinlastenFertigungsAuftraege(Mandant man, Beleg beleg)
        {
            try
            {
                // Only saved positions (handle > 0) can have production orders loaded for them.
                foreach (var belPos in beleg.PositionenMaterial().Where(x => x.BelegPositionsHandle > 0))
                    PpsHelper.EinlastenFertigungsAuftraege(man, belPos.BelegPositionsHandle, belPos.PositionExternAnzeige, DispositionBedarfsverursacher.FaBelegeMaterial, Errors);
            }
            catch (Exception e)
            {
                // Logged here, then rethrown unchanged to the caller.
                TraceLog.LogException(e);
                throw;
            }
        }

        private void HandleMenge(Mandant man, Beleg beleg, BelegPosition belPos, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher, FaBelegeCache fasList, string errFormatMenge)
        {
            // The old reservation is released first, so that the stock and producible quantity it
            // frees are available when the new quantity is reserved.
            HandleZugang(man, belPos, belPos.MengeReservedByVerfuegbarkeit(man, beleg), bestList, verursacher, fasList);
            HandleAbgang(man, beleg, belPos, belPos.Menge2ReserveByVerfuegbarkeit(man), bestList, verursacher, fasList, errFormatMenge);
        }

        private void HandleAbgang(Mandant man, Beleg beleg, BelegPosition belPos, decimal menge, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher, FaBelegeCache fasList, string errFormatMenge)
        {
            try
            {
                // Works on the absolute quantity, so a negative input is treated like a positive
                // one.
                menge = Math.Abs(menge);
                decimal availableBestand = bestList.GetAvailableBestand(belPos.Bedarfstermin);
                if (availableBestand >= menge)
                {
                    bestList.PullAvailableBestand(menge, belPos.Bedarfstermin);
                    return;
                }

                // The available stock only partly covers the demand. All of it is consumed, and
                // the rest must come from production. Example: demand 10, available 4 leaves 6.
                bestList.PullAvailableBestand(availableBestand, belPos.Bedarfstermin);
                menge -= availableBestand;

                var prodMenge = bestList.GetProducibleMenge(belPos.Bedarfstermin);
                // Not enough producible quantity. No order is changed; whether this is an error
                // depends on the replenishment date and the check mode.
                if (prodMenge < menge)
                {
                    // Wenn ProdMenge nicht reicht, dann schauen, ob alles in der Zukunft liegt.
                    var wbz = belPos.ArtikelVariant(man).Wiederbeschaffungszeit ?? 0;
                    // An invalid due date falls back to the document's planned start date.
                    var checkDate = DateTimeHelper.IsValidDate(belPos.Bedarfstermin.Date) ? belPos.Bedarfstermin : beleg.SollStarttermin;

                    // The check date is moved back by the replenishment time in working days and
                    // then adjusted by the holiday calendar. Example: due date in 5 working days
                    // with a replenishment time of 8 lands 3 working days in the past and throws.
                    checkDate = new FeiertagManager(man)
                                .GetValidDatum(checkDate.AddWorkingDays(man, wbz * -1), (int) wbz);

                    // Wenn der Wiederbeschaffungszeit-Termin in der Vergangenheit wäre, dann Lauffehler.
                    if (checkDate < DateTime.Now.Date || _modusPruefungVerfuegbarkeit == Enums.PruefModusVerfuegbarkeitPps.FehlerBeiNichtVerfuegbarerMenge)
                        throw new OfficeLineException(string.Format(Properties.Resources.ErrMengeProduzierbarX0ArtikelX1NichtAusreichendX2, prodMenge, belPos.RessourceNummer, menge.ToString(errFormatMenge)));

                    // The shortfall is tolerated silently: no order is created and nothing is
                    // pulled.
                    return;
                }

                // Converts base quantities into the storage unit with its decimal places; order
                // and causer quantities are kept in that unit.
                var calculator = new ArtikelCalculator(belPos.GetMengenCalculator(man).MengeLagerUmrechnung, belPos.GetMengenCalculator(man).MengeLagerNks);
                if (verursacher == null || verursacher.Count == 0)
                {
                    // Without an existing causer, demand goes onto an order obtained from the
                    // cache for the position's standard variant, with a new causer entry carrying
                    // both quantities and the position's UUID.
                    var fa = fasList.GetNewFaStandardVariante(man, belPos);
                    if (fa.VerursacherCollection == null)
                        fa.VerursacherCollection = new BelegVerursacherCollection();

                    var verSet = new BelegVerursacherMitUid
                                 {
                                     MengeBasis = menge,
                                     Menge = calculator.CalculateMenge(menge),
                                     VerursacherHandle = belPos.BelegPositionsHandle,
                                     ReferenzHandle = beleg.StrukturHandle,
                                     VerursacherTyp = DispositionBedarfsverursacher.FaBelegeMaterial,
                                     Uuid = belPos.BelPosUuid(),
                                 };
                    fa.VerursacherCollection.Add(verSet);

                    fa.Fertigungsmenge += calculator.CalculateMenge(menge);
                    fa.Sollmenge += calculator.CalculateMenge(menge);
                    // The planned end date is the due date shifted by the article's grace days;
                    // the scheduling type is reset to 0.
                    fa.SollEndtermin = belPos.Bedarfstermin.AddKarenzDays(man, belPos.Artikelnummer, true);
                    fa.TerminierungsArt = (byte) 0;
                }
                else
                {
                    // Only the first causer's order receives the extra demand. First throws if
                    // that order has no matching causer entry, and the error surfaces as a
                    // position error in Prepare.
                    var verItem = verursacher[0];
                    var fa = fasList.GetFa(man, verItem.BelID);

                    var verSet = fa.VerursacherCollection.First(x =>
                                                                    x.VerursacherHandle == verItem.VerursacherID &&
                                                                    x.VerursacherTyp == DispositionBedarfsverursacher.FaBelegeMaterial);
                    verSet.MengeBasis += menge;
                    verSet.Menge += calculator.CalculateMenge(menge);
                    fa.Fertigungsmenge += calculator.CalculateMenge(menge);
                    fa.Sollmenge += calculator.CalculateMenge(menge);
                }

                // The covered shortfall is pulled from producible quantity at the due date.
                bestList.PullProducibleMenge(menge, belPos.Bedarfstermin);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        private void HandleZugang(Mandant man, BelegPosition belPos, decimal menge, ArtikelBestandCollection bestList, PpsFaBelegeBedarfVerursacherSet verursacher, FaBelegeCache fasList)
        {
            try
            {
                menge = Math.Abs(menge);
                // Without production-order causers, the whole released quantity goes back as
                // available stock.
                if (verursacher == null || !verursacher.Any())
                {
                    // Nicht verfügbare Menge kann nicht aufgrund einer anderen Position hinzu gekommen sein, 
                    // daher ist die Verfügbarkeit abhängig von dieser Position
                    bestList.PushAvailableBestand(belPos.RessourceNummer, belPos.AuspraegungsHandle, menge, belPos.Bedarfstermin);
                    return;
                }

                // Orders are reduced one after another until the released quantity is used up.
                // Example: release 10 from orders holding 4 and 8: the first drops by 4, leaving
                // 6; the second drops by 6, and the loop stops.
                foreach (var verItem in verursacher)
                {
                    var fa = fasList.GetFa(man, verItem.BelID);
                    var verSet = fa.VerursacherCollection.First(x => x.VerursacherHandle == verItem.VerursacherID && x.VerursacherTyp == DispositionBedarfsverursacher.FaBelegeMaterial);

                    // The released quantity is converted here. In the else branch, the causer's
                    // own storage-unit quantity is subtracted directly.
                    if (verItem.MengeBasisValue >= menge)
                    {
                        // Es genügt ein FA, um die benötigte Menge komplett einzubuchen                        
                        var calculator = new ArtikelCalculator(belPos.GetMengenCalculator(man).MengeLagerUmrechnung, belPos.GetMengenCalculator(man).MengeLagerNks);
                        fa.Fertigungsmenge -= calculator.CalculateMenge(menge);
                        fa.Sollmenge -= calculator.CalculateMenge(menge);
                        verSet.Menge -= calculator.CalculateMenge(menge);
                        verSet.MengeBasis -= menge;

                        bestList.PushProducibleMenge(belPos.RessourceNummer, belPos.AuspraegungsHandle, menge, belPos.Bedarfstermin);
                        menge = 0;
                    }
                    else
                    {
                        // FA enthält zu wenig Menge um den Bedarf voll zu decken => aufaddieren zum nächsten FA
                        fa.Fertigungsmenge -= verItem.MengeLagerValue;
                        // The whole causer quantity is taken out of this order, and the rest
                        // carries on to the next causer.
                        fa.Sollmenge -= verItem.MengeLagerValue;
                        verSet.Menge -= verItem.MengeLagerValue;
                        verSet.MengeBasis -= verItem.MengeBasisValue;
                        bestList.PushProducibleMenge(belPos.RessourceNummer, belPos.AuspraegungsHandle, verItem.MengeBasisValue, belPos.Bedarfstermin);
                        menge -= verItem.MengeBasisValue;
                    }

                    // Any quantity still left after all orders (for example, release 10 from
                    // orders holding 4 and 3 leaves 3) is pushed back as available stock below.
                    if (menge == 0)
                        break; // Schleife beenden, da Bedarf gedeckt
                }

                // Block erst ausführen wenn alle FAs bedient würden, aber noch zuviel Menge besteht
                if (menge > 0)
                    bestList.PushAvailableBestand(belPos.RessourceNummer, belPos.AuspraegungsHandle, menge, belPos.Bedarfstermin);
            }
            catch (Exception e)
            {
                // Logged and rethrown, so Prepare reports it as an error for this position.
                TraceLog.LogException(e);
                throw;
            }
        }
    }
}
