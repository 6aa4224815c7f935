/*
 * Execute selects the keys of all pallets bound to a production order that still wait for
 * processing and passes each key to ProcessPalette. ProcessPalette reloads the pallet and turns
 * every position into a feedback linked back to that position and to the pallet's storage place.
 * It then sets the processing flags, saves the feedbacks and lets the pallet manager prepare and
 * execute. A failing pallet is recorded in Errors and flagged in abaPaletten, so later Execute
 * runs skip it, while the loop carries on with the next key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.RENROZO.Verarbeitung
{
    /// <summary>
    /// Books shipping units of production orders that are not yet in stock: each position of a
    /// unit becomes a completion feedback (type 6) of the unit's production order, carrying the
    /// unit onto its storage place. ModeVerarbeitung 1 ("FM") counts the unit as completed
    /// (IstVerarbeitet2Fertigmeldung); a failure is stored on the unit (IstScanVerarbeitetFehler).
    /// </summary>
    public class VerarbeitenPps
    {
        public Mandant Mandant { get; }
        /// <summary>
        /// Only 1 is tested below; the default 2 and any other value leave
        /// IstVerarbeitet2Fertigmeldung false.
        /// </summary>
        public short ModeVerarbeitung { get; set; } = 2;
        public bool MitUnterbaugruppen { get; set; }
        public ApplicationStateInfo Errors { get; } = new ApplicationStateInfo();

        public VerarbeitenPps(Mandant man)
        {
            Mandant = man;
        }

        /// <summary>All scanned units of production orders that are neither in stock nor processed nor failed.</summary>
        public void Execute()
        {
            // isnull treats missing flags as 0; ToList reads all keys before any pallet is
            // processed, so the per-pallet writes never run against an open reader.
            var keys = Mandant.MainDevice.Query<PaletteKey>(
                "select Mandant, Versandeinheit, Belegjahr from abaPaletten where Mandant = @Mandant and isnull(ProdAuftragNr, 0) > 0 " +
                "and isnull(IstInBestand, 0) = 0 and isnull(IstScanVerarbeitet, 0) = 0 and isnull(IstScanVerarbeitetFehler, 0) = 0",
                new { Mandant = Mandant.Id }).ToList();
            foreach (var key in keys) ProcessPalette(key);
        }

        public void ProcessPalette(PaletteKey key)
        {
            // A new manager per call keeps one pallet's pending changes out of the next.
            var palettenManager = new PalettenManager(Mandant, new BehaviorConfig(), string.Empty, TrackingEventType.RueckmeldungArtikel);
            PaletteItem pal = palettenManager.GetPaletteStamm(key.Versandeinheit, key.Belegjahr);
            // Checked again on the loaded pallet, because ProcessPalette is public and the row may
            // have changed since the query; such a pallet is skipped without an error flag.
            if (pal == null || pal.IstInBestand || pal.ProdAuftragNr.GetValueOrDefault() == 0) return;
            try
            {
                var rueckmeldungen = new List<Rueckmeldung>();
                foreach (PalettePosItem pos in pal.Positionen)
                {
                    ArtikelItem artikel = ArtikelData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, pos.Artikelnummer, true);
                    // A missing article or variant falls back to an empty item, and a null
                    // AuspraegungID is matched as 0, so every position still yields a feedback.
                    ArtikelVariantItem variante = artikel?.Varianten.FirstOrDefault(v => v.AuspraegungID == pos.AuspraegungID.GetValueOrDefault()) ?? new ArtikelVariantItem();
                    Rueckmeldung rm = RueckmeldungProvider.CreateRueckmeldung(Mandant, pal.ProdAuftragNr.Value, 6, artikel ?? new ArtikelItem(), variante, pos.ToMengePosition());
                    palettenManager.AddPalPosReference2PpsRm(pos.ToPalPosReference(), rm, null, pal.LagerplatzID, false);
                    rm.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
                    rueckmeldungen.Add(rm);
                }
                pal.IstScanVerarbeitet = true;
                pal.IstVerarbeitet2Fertigmeldung = ModeVerarbeitung == 1;
                pal.GescanntDatum = DateTime.Now;
                RueckmeldungProvider.SaveRueckmeldungen(Mandant, rueckmeldungen);
                palettenManager.Prepare();
                palettenManager.Execute();
            }
            catch (Exception ex)
            {
                // The exception is not rethrown: it is collected and written to the row as a -1
                // flag together with its message.
                Errors.AppendException(ex);
                Mandant.MainDevice.Execute(
                    "update abaPaletten set IstScanVerarbeitetFehler = -1, ScanVerarbeitetMeldung = @Meldung where Mandant = @Mandant and Versandeinheit = @Versandeinheit and Belegjahr = @Belegjahr",
                    new { Meldung = ex.Message, Mandant = Mandant.Id, key.Versandeinheit, key.Belegjahr });
            }
        }
    }
}
