/*
 * Extends the delete booking handler with pallet handling, which is active only when Initialize
 * finds that the document's address handles pallets. Initialize must run before the other
 * overrides, because it sets MitPaletten and creates the PalettenManager they call. Prepared
 * readies the manager, and PreparePosRefPaletten extracts the stored pallet references from each
 * stock booking. Executing runs the correction bookings, the base delete and the manager in that
 * order, and then removes the stored pallet data of every booking.
 */
using belnetor.OfficeLine.Wawi.RENROZO.Paletten;
using static belnetor.OfficeLine.Wawi.RENROZO.Paletten.abaEnumPal;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.KonsiLager.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using PalettenManager = belnetor.Sage100.Wawi.RENROZO.Paletten.PalettenManager;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;

namespace belnetor.Sage100.Wawi.KonsiLager.RENROZO.GarritixHandler
{
    public class KonsiGarritixHandlerBelegDeletePaletten : KonsiGarritixHandlerBelegDelete, IKonsiGarritixHandlerEnginePaletten, IKonsiGarritixHandlerEngine, IDisposable
    {
        private bool _disposedValue;

        public KonsiGarritixHandlerBelegDeletePaletten()
        {
            TraceLog.Logger.Information("KonsiLager: Neue BuildEngine-Instanz ('" + GetType().Name + "')");
        }

        /// <summary>
        /// Unlike the parameterless constructor, this one writes no log line; it passes the single
        /// position to delete to the base handler.
        /// </summary>
        public KonsiGarritixHandlerBelegDeletePaletten(BelegPosition positionToDelete) : base(positionToDelete)
        {
        }

        public bool MitPaletten { get; set; }

        public PalettenManager PalettenManager { get; set; }

        public override void Initialize(Mandant man, Beleg beleg, ApplicationStateInfo errors, bool silent, bool garritixSupportsCancel)
        {
            base.Initialize(man, beleg, errors, silent, garritixSupportsCancel);
            KonsiGarritixHandlerPalettenHelper.Initialize(this, man, beleg, errors, silent, garritixSupportsCancel);
        }

        protected override void Prepared()
        {
            if (MitPaletten)
                PalettenManager.Prepare((IEnumerable<ChargeItem>)null);
            base.Prepared();
        }

        protected override void Executing()
        {
            if (MitPaletten)
            {
                // Correction bookings run before the base delete; when LagerJob is null and
                // bookings exist, the helper creates and saves a job first.
                KonsiGarritixHandlerPalettenHelper.ExecutingEkVkBelegDeletePaletten(this, this);
            }
            base.Executing();
            if (MitPaletten)
            {
                PalettenManager.Execute();
                // After the manager has run, the pallet storage data under each booking handle is
                // only deleted, with nothing written back, unlike the before-save handler.
                Lagerbuchungen.ForEach(b => PalettenDataLager.Delete(Mandant, b.BuchungsHandle));
            }
        }

        protected override void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck, LagerPosition lagerPosition, LagerplatzBuchungContainer buchung)
        {
            // The pallet references are taken out of the booking before the base handler prepares
            // it, and the booking is flagged to be ignored only if references were found.
            if (MitPaletten)
                KonsiGarritixHandlerPalettenHelper.PreparePosRefPalettenBelegDelete(this, position, stueck, buchung);
            base.PreparePosRefPaletten(position, stueck, lagerPosition, buchung);
        }

        protected override void Dispose(bool disposing)
        {
            // Base disposal runs first; the flag makes a second call do nothing here, and the
            // manager reference is cleared only when disposing is true.
            base.Dispose(disposing);
            if (!_disposedValue)
            {
                if (disposing)
                {
                    PalettenManager = null;
                }
                _disposedValue = true;
            }
        }

        public override void Dispose()
        {
            Dispose(true);
        }
    }
}
