/*
 * Adds the pallet switch and the pallet manager to the handler engine contract, so the shared
 * pallet helper can set both on any handler that implements it.
 */
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;

namespace belnetor.Sage100.Wawi.KonsiLager.RENROZO.GarritixHandler
{
    public interface IKonsiGarritixHandlerEnginePaletten : IKonsiGarritixHandlerEngine, IDisposable
    {
        bool MitPaletten { get; set; }

        PalettenManager PalettenManager { get; set; }

        /// <summary>The company the handler works in (set by Initialize).</summary>
        Mandant Mandant { get; }
    }
}
