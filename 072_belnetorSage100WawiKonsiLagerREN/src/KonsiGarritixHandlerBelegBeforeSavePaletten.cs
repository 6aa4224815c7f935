/*
 * Extends the before-save booking handler with pallet handling, which is active only when
 * Initialize finds that the document's address handles pallets. Initialize must run first, because
 * it sets MitPaletten and creates the PalettenManager that the other overrides call. Prepared
 * readies the manager. PreparePosRefPaletten pulls the stored pallet references off each stock
 * booking, in the same way as the delete handler. Executing runs the correction bookings before
 * the base work, then the manager, and then rewrites the stored pallet data of each booking.
 */
using belnetor.OfficeLine.Integration.Paletten;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using ChargeItem = belnetor.Shared.Data.ChargeItem;

namespace belnetor.Sage100.Wawi.KonsiLager.RENROZO.GarritixHandler
{
    public class KonsiGarritixHandlerBelegBeforeSavePaletten : KonsiGarritixHandlerBelegBeforeSave, IKonsiGarritixHandlerEnginePaletten, IKonsiGarritixHandlerEngine, IDisposable
    {
        private bool _disposedValue;

        public KonsiGarritixHandlerBelegBeforeSavePaletten()
        {
            TraceLog.Logger.Information("KonsiLager: Neue BuildEngine-Instanz ('" + GetType().Name + "')");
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
                // Correction bookings run before base.Executing; the helper first creates and
                // saves a stock job when LagerJob is still null, and does nothing when there are
                // no bookings.
                KonsiGarritixHandlerPalettenHelper.ExecutingEkVkBelegDeletePaletten(this, this);
            }
            base.Executing();
            if (MitPaletten)
            {
                PalettenManager.Execute();
                // Runs after PalettenManager.Execute; for each booking, the pallet storage data
                // held under its handle is deleted and then inserted again from that booking.
                Lagerbuchungen.ForEach(b =>
                {
                    PalettenDataLager.Delete(Mandant, b.BuchungsHandle);
                    PalettenDataLager.Insert(Mandant, b);
                });
            }
        }

        protected override void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck, LagerPosition lagerPosition, LagerplatzBuchungContainer buchung)
        {
            // The pallet step runs before the base call, and the helper marks the booking with the
            // ignore flag only when it found stored pallet references for it.
            if (MitPaletten)
                KonsiGarritixHandlerPalettenHelper.PreparePosRefPalettenBelegDelete(this, position, stueck, buchung);
            base.PreparePosRefPaletten(position, stueck, lagerPosition, buchung);
        }

        protected override void Dispose(bool disposing)
        {
            // Base disposal runs first; the flag makes a repeated call do nothing here, and the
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
