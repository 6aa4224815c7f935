/*
 * Extends the transform booking handler so that, before the base preparation, the parent document
 * of the position being transformed gets a defined pallet place handling. Initialize sets
 * MitPaletten and creates the PalettenManager as in the other handlers. Preparing calls the helper
 * whatever value MitPaletten holds.
 */
using belnetor.OfficeLine.Wawi.RENROZO.Paletten;
using static belnetor.OfficeLine.Wawi.RENROZO.Paletten.abaEnumPal;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.KonsiLager.Data;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using PalettenManager = belnetor.Sage100.Wawi.RENROZO.Paletten.PalettenManager;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;

namespace belnetor.Sage100.Wawi.KonsiLager.RENROZO.GarritixHandler
{
    public class KonsiGarritixHandlerBelegTransformPaletten : KonsiGarritixHandlerBelegTransform, IKonsiGarritixHandlerEnginePaletten, IKonsiGarritixHandlerEngine, IDisposable
    {
        private bool _disposedValue;

        public KonsiGarritixHandlerBelegTransformPaletten()
        {
            TraceLog.Logger.Information("KonsiLager: Neue BuildEngine-Instanz ('" + GetType().Name + "')");
        }

        /// <summary>
        /// Unlike the parameterless constructor, this one writes no log line; it passes the
        /// position to transform to the base handler.
        /// </summary>
        public KonsiGarritixHandlerBelegTransformPaletten(BelegPosition positionToTransform) : base(positionToTransform)
        {
        }

        public bool MitPaletten { get; set; }

        public PalettenManager PalettenManager { get; set; }

        public override void Initialize(Mandant man, Beleg beleg, ApplicationStateInfo errors, bool silent, bool garritixSupportsCancel)
        {
            base.Initialize(man, beleg, errors, silent, garritixSupportsCancel);
            KonsiGarritixHandlerPalettenHelper.Initialize(this, man, beleg, errors, silent, garritixSupportsCancel);
        }

        protected override void Preparing()
        {
            // Runs before base.Preparing, so the base preparation works with the handling already
            // set to Standard wherever it was undefined.
            KonsiGarritixHandlerPalettenHelper.PrepareBelegPositionTransform(this, BelegPositionToTransform);
            base.Preparing();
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
