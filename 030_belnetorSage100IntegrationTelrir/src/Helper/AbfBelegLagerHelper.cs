/*
 * Temporarily raises stock at the storage places of a saved purchase Beleg so that its own stock
 * bookings do not fail for lack of stock, and can later delete those extra bookings. The
 * constructor stores the helper in the Beleg's GarritixProperties under
 * "belnetorAbfBelegLagerHelper", so other code can find it again through GetAbfBelegLagerHelper.
 * ReplenishInventoryTemporarily checks the preconditions in Validate and compares each storage
 * place's current stock, read by two SQL lookups, with the required quantity. It queues a "ZM"
 * booking for each place that falls short and saves the whole queue under one LagerJob. The
 * Lagerbuchungen list and LagerJob are the state shared between that call and the later
 * ReplenishInventoryTemporarilyDelete, which deletes every queued booking.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;

using belnetor.Shared;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;

using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Integration.Telrirel.Helper
{
    /// <summary>
    /// hilsklasse für die Verabreitung von Belegen mit Beeinflussung der Lagerplätze
    /// </summary>
    public class AbfBelegLagerHelper
    {
        public Mandant Mandant { get; }
        
        public Beleg Beleg { get; }
        
        public LagerJob LagerJob { get; internal set; }
        
        public static AbfBelegLagerHelper GetAbfBelegLagerHelper(Beleg beleg)
        {
            // Returns null when no helper has been constructed for this Beleg, so callers must
            // check for null.
            if (!beleg.GarritixProperties.ExistParameter("belnetorAbfBelegLagerHelper")) return null;
            return (AbfBelegLagerHelper)beleg.GarritixProperties.ObjectValues["belnetorAbfBelegLagerHelper"];
        }
        
        public List<LagerplatzBuchungContainer> Lagerbuchungen { get; } = new List<LagerplatzBuchungContainer>();
        
        #region Konstruktoren

        public AbfBelegLagerHelper(Mandant mandant, Beleg beleg)
        {
            Mandant = mandant;
            
            Beleg = beleg;
            
            // Registers this instance on the Beleg itself, which is the only link
            // GetAbfBelegLagerHelper uses to find it later.
            Beleg.GarritixProperties.ObjectValues["belnetorAbfBelegLagerHelper"] = this;
        }

        #endregion 

        #region Methoden 

        /// <summary>
        /// Methode, die temporär den Bestand für die angegebenen Lagerplätze künstlich erhöht,
        /// damit die Buchungen das Hintergrunddokument ohne Bestandsfehler erhalten werden kann
        /// </summary>
        /// <param name="mandant"></param>
        public void ReplenishInventoryTemporarily(Mandant mandant)
        {
            // When the preconditions fail, nothing is queued and no LagerJob is created.
            if (!Validate()) return;
            
            // Only article positions with stock keeping and at least one storage place assignment
            // are looked at.
            foreach (var belegPosition in Beleg.Positionen.Where(b => b.Positionstyp == Positionstyp.Artikel && b.HatLagerfuehrung && b.Lagerplatz != null))
            {
                // An exception in one position is logged and the loop goes on with the next
                // position. Bookings already queued for earlier places of the failing position
                // stay in the list.
                try
                {
                    foreach (var lagerPos in belegPosition.Lagerplatz)
                    {
                        //Bestand wird immer auf Lagermenge geprüft
                        decimal menge = new MengenCalculator(belegPosition.ArtikelItem(mandant)).GetMenge(lagerPos.MengeBasis, ArtikelMengenart.Lagermenge, false);
                        // The place is skipped when its stock already covers the quantity. For
                        // example, stock 5 against a quantity of 5 is skipped, while stock 3
                        // against 5 queues a booking.
                        if (ValidateBestand(belegPosition.Handle, lagerPos.PlatzHandle, menge)) continue;
                        //Lagerbuchungen stapeln
                        PrepareLagerbuchung(belegPosition, lagerPos);
                    }
                }
                catch (Exception ex)
                {
                    TraceLog.LogException(ex);
                }
            }
            // Runs even when nothing was queued. ExecuteLagerbuchung then returns at once.
            ExecuteLagerbuchung();
        }

        /// <summary>
        /// Löscht die abgelegten temporären Lagerbuchungen.
        /// </summary>
        public void ReplenishInventoryTemporarilyDelete()
        {
            // Without queued bookings there is nothing to undo, and no LagerJob is created.
            if (!Lagerbuchungen.Any()) return;
            
            if (LagerJob == null)
            {
                // A job is only created when ReplenishInventoryTemporarily did not already set
                // one.
                LagerJob = LagerbuchungProvider.CreateLagerJob(Mandant, Mandant.GetMitarbeiternummer(Beleg.Bearbeiter));
                LagerJob.Standardtext = "Belegkorrektur " + Beleg.BelegnummerFormatiert;
            }

            foreach (var lagerbuchung in Lagerbuchungen)
            {
                try
                {
                    // A failed delete is turned into an exception and caught right away, so the
                    // error is logged and the remaining bookings are still deleted.
                    if (!lagerbuchung.Delete()) throw new OfficeLineException(25020, lagerbuchung.Errors.GetDescriptionSummary());
                }
                catch (Exception exception)
                {
                    TraceLog.LogException(exception);
                }
            }
        }

        #endregion 

        #region interne Methoden
        
        /// <summary>
        /// Bereitet eine temporäre Lagerbuchung vor, damit der Bestand für die realen Buchungen reicht.
        /// Legt die Buchung im Hilfsobject ab
        /// </summary>
        /// <param name="belegPosition"></param>
        /// <param name="lagerPos"></param>
        private void PrepareLagerbuchung(BelegPosition belegPosition, LagerPosition lagerPos)
        {
            // The booking uses the full quantity of the place assignment, not only the missing
            // difference to the current stock, and it is posted with the Mandant property rather
            // than the mandant passed to ReplenishInventoryTemporarily.
            var buchung = LagerbuchungProvider.CreateLagerbuchung(Mandant
                                                                     ,"ZM"
                                                                     ,belegPosition.ArtikelItem(Mandant)
                                                                     ,belegPosition.ArtikelVariant(Mandant)
                                                                     ,lagerPos.ToMengePositionItem()
                                                                     ,lagerPos.PlatzHandle
                                                                     );
            // When no booking could be created, the place is left without a temporary booking.
            if (buchung == null) return;
            // The cost price is taken from the position's internal total price. A null Beleg
            // number becomes an empty reference.
            buchung.Einstandspreis = belegPosition.GesamtpreisInternEW;
            buchung.Referenz = Beleg.BelegnummerFormatiert ?? string.Empty;
            Lagerbuchungen.Add(buchung);
        }
        
        /// <summary>
        /// Führt alle Lagerbuchungen aus.
        /// Fehler beim Speichern werden protokolliert, ohne den Ablauf abzubrechen.
        /// </summary>
        private void ExecuteLagerbuchung()
        {
            if (!Lagerbuchungen.Any()) return;
            
            var ai = new ApplicationStateInfo();
            
            // Each call creates a new job and replaces any LagerJob set before.
            LagerJob = LagerbuchungProvider.CreateLagerJob(Mandant, Mandant.GetMitarbeiternummer(Beleg.Bearbeiter));
            LagerJob.Standardtext = "Belegkorrektur " + Beleg.BelegnummerFormatiert;
            
            // All queued bookings are saved in one call. Problems are counted in okCounter and
            // errorCounter and collected in ai instead of being thrown.
            LagerbuchungProvider.SaveLagerbuchungen(Mandant, Lagerbuchungen, LagerJob, true, ai, out var okCounter, out var errorCounter);
            
            TraceLog.LogVerbose($"Belegkorrektur {Beleg.BelegnummerFormatiert} (Lagerbuchungen): OK: {okCounter}; Fehler: {errorCounter}");
            
            // Messages collected during saving are written as one error summary, and the flow goes
            // on.
            if (ai.Any()) TraceLog.LogError(ai.GetDescriptionSummary());
        }

        /// <summary>
        /// gültig nur bei gespeicherten Einkaufsbelegen mit Lagerzugang
        /// </summary>
        /// <returns></returns>
        private bool Validate()
        {
            // The first check reads a boolean setting of the Mandant. Next come the Erfassungsart,
            // then the Belegart's stock booking settings, and last the saved state, because stock
            // can only be looked up for positions that exist in the database.
            if (!ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250204306))) return false;
            if (Beleg.Erfassungsart != Erfassungsart.EK) return false;
            if (!Beleg.Belegart.Lagerbuchung || Beleg.Belegart.LagerbuchungWirkung != 1) return false;
            if (Beleg.Handle == 0 || Beleg.Speichermode != BelegSpeicherstatus.Gespeichert) return false;
            return true;
        }
        
        /// <summary>
        /// evaluiert den aktuellen tatsächlichen Bestand am angegebenen Lagerplatz
        /// </summary>
        /// <param name="belPosId"></param>
        /// <param name="platzId"></param>
        private bool ValidateBestand(int belPosId , int platzId , decimal menge)
        {
            var bestandsid = GetBestandsId(belPosId , platzId);
            var bestand    = GetBestand(bestandsid);
            // Equal stock counts as enough, so a booking is only needed when the stock is strictly
            // lower than the quantity.
            return bestand >= menge;
        }
        
        /// <summary>
        /// evaluiert die BestandsId zur angegebenen Lagerbuchung
        /// </summary>
        /// <param name="belPosId"></param>
        /// <param name="platzId"></param>
        private int GetBestandsId(int belPosId , int platzId)
        {
            // Follows the position's storage place entry to its stock booking to find the stock
            // record. The readuncommitted hint lets the lookup see rows not yet committed by other
            // transactions.
            string query = "select lb.BestandsID " +
                           "from KHKEKBelegePositionenLager bpl with (readuncommitted) " +
                           " inner join ELBELORLagerplatzbuchungen lb with (readuncommitted) on bpl.Mandant = lb.Mandant and bpl.LagerbuchungID = lb.BuchungsID " +
                           "where bpl.Mandant = @Mandant and bpl.BelPosID = @belPosId and bpl.PlatzID = @platzId";
            return Mandant.MainDevice.ExecuteScalar<int>(query, new { Mandant = Mandant.Id, belPosId, platzId});
        }

        /// <summary>
        /// evaluiert den aktuellen Bestsand zur angegebenen BestandsId
        /// </summary>
        /// <param name="bestandsId"></param>
        private decimal GetBestand(int bestandsId)
        {
            string query = "select b.Bestand from ELBELORLagerplatzbestaende b with (readuncommitted) " +
                           "where b.Mandant = @Mandant and b.BestandsId = @bestandsId";
            return Mandant.MainDevice.ExecuteScalar<decimal>(query, new { Mandant = Mandant.Id, bestandsId});
        }
        
        #endregion
    }
}
