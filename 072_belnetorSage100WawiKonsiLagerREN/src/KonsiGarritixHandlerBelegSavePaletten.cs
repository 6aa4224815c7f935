/*
 * Adds pallet handling to the save booking handler. While the base handler prepares each stock
 * booking, PreparePosRefPalettenBelegSave finds the pallets of the position or component and
 * attaches their position references to the booking as pallet movements. Initialize has to run
 * first, since it sets MitPaletten and creates the PalettenManager used by everything else.
 * Executing runs the base booking, then the manager's correction bookings and its movements.
 * Executed copies the pallets stored for each booking into the pallet data under that booking's
 * handle.
 */
using belnetor.OfficeLine.Integration.Paletten;
using belnetor.OfficeLine.Wawi.RENROZO.Paletten;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.KonsiLager.GarritixHandler;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using PalettenManager = belnetor.Sage100.Wawi.RENROZO.Paletten.PalettenManager;
using ChargeItem = belnetor.Shared.Data.ChargeItem;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;

namespace belnetor.Sage100.Wawi.KonsiLager.RENROZO.GarritixHandler
{
    public class KonsiGarritixHandlerBelegSavePaletten : KonsiGarritixHandlerBelegSave, IKonsiGarritixHandlerEnginePaletten, IKonsiGarritixHandlerEngine, IDisposable
    {
        private bool _disposedValue;

        /// <summary>
        /// Maps a pallet collection key to the place ID the pallet had before an outgoing booking
        /// took it from another place; only the first entry per key is kept.
        /// </summary>
        protected IDictionary<string, int> PalettenKorrekturUmbuchungenUndo { get; } = new Dictionary<string, int>();

        public KonsiGarritixHandlerBelegSavePaletten()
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
            {
                PalettenManager.Prepare((IEnumerable<ChargeItem>)null);
                PreparePalettenKorrekturUmbuchungenReverse();
            }
            base.Prepared();
        }

        protected override void Executing()
        {
            base.Executing();
            if (MitPaletten)
            {
                // The correction bookings are tied to the handler's current stock job and run
                // before the manager's own Execute; this handler does not create a job when
                // LagerJob is null.
                PalettenManager.LagerJobKorrekturbuchungen = LagerJob;
                PalettenManager.ExecuteKorrekturLagerbuchungen();
                PalettenManager.Execute();
            }
        }

        protected override void Executed()
        {
            base.Executed();
            if (MitPaletten)
            {
                // Runs after base.Executed. Bookings whose storage data holds no pallets are
                // skipped, and the rest are inserted through the main device's connection and
                // transaction, keyed by Mandant.Id and the booking handle.
                Lagerbuchungen.ForEach(buchung =>
                {
                    PaletteItemCollection paletten = PalettenDataLager.GetPaletten(Mandant, buchung);
                    if (paletten.Any())
                    {
                        PaletteDataLager.Insert(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), Mandant.Id, buchung.BuchungsHandle, paletten);
                    }
                });
            }
        }

        protected override void PreparePosRefPaletten(BelegPosition position, BelegStueckliste stueck, LagerPosition lagerPosition, LagerplatzBuchungContainer buchung)
        {
            if (MitPaletten)
            {
                PreparePosRefPalettenBelegSave(position, stueck, buchung);
            }
            base.PreparePosRefPaletten(position, stueck, lagerPosition, buchung);
        }

        /// <summary>
        /// Only two kinds of line are looked at: component lines that are not sales bills of
        /// materials, and positions without a component, in both cases with a non-zero base
        /// quantity and stock keeping. Anything else leaves paletten null and returns without
        /// marking the booking; any exception is logged and rethrown.
        /// </summary>
        private void PreparePosRefPalettenBelegSave(BelegPosition position, BelegStueckliste stueck, LagerplatzBuchungContainer buchung)
        {
            try
            {
                PaletteItemCollection paletten = null;
                if (stueck != null)
                {
                    if (stueck.Stuecklistentyp != Stuecklistentyp.Verkaufsstueckliste && stueck.MengeBasis != decimal.Zero && stueck.HatLagerfuehrung)
                        paletten = PalettenDataAbf.GetPaletten(Mandant, stueck);
                }
                else if (position.MengeBasis != decimal.Zero && position.HatLagerfuehrung)
                {
                    paletten = PalettenDataAbf.GetPaletten(Mandant, position);
                    // When no pallets are found for the position, the older pallet records are
                    // converted. Each is looked up by its Versandeinheit parsed as a long (a
                    // non-numeric value throws FormatException) and its year, then cloned and
                    // given the old place. It is then filled with the old positions' quantities,
                    // charges and serial numbers.
                    if (!paletten.Any())
                    {
                        PalettenCollection palettenAlt = PalettenDataProvider.GetPaletten(Mandant, position);
                        foreach (IPalette paletteAlt in palettenAlt)
                        {
                            PaletteItem palette = PalettenManager.GetPalette(long.Parse(paletteAlt.Versandeinheit), paletteAlt.Belegjahr);
                            PaletteItem paletteNeu = palette.Clone(false);
                            paletteNeu.LagerplatzID = paletteAlt.LagerplatzID;
                            foreach (IPalettePosition palPosOld in paletteAlt.Positionen)
                            {
                                // First throws InvalidOperationException when the looked-up pallet
                                // has no position with the old position's StID, which aborts the
                                // whole preparation after logging.
                                PalettePosItem palPos = palette.Positionen.First(pp => pp.StID == palPosOld.StID);
                                LagerPosition lagerPosition = palPosOld.ToLagerPosition();
                                MengePositionItem menge = new MengePositionItem
                                {
                                    MengeBasis = lagerPosition.MengeBasis,
                                    LagerPlatzId = lagerPosition.PlatzHandle,
                                    Chargen = new ChargePositionItemCollection(),
                                    Seriennummern = new SeriennummerPositionItemCollection()
                                };
                                foreach (ChargenEintrag charge in lagerPosition.ChargenCollection)
                                    menge.Chargen.Add(new ChargePositionItem { Charge = charge.Charge, Menge = charge.Menge });
                                foreach (SeriennummernEintrag seriennummer in lagerPosition.SeriennummernEintraege)
                                    menge.Seriennummern.Add(new SeriennummerPositionItem { Seriennummer = seriennummer.Seriennummer });
                                palPos.SetMenge(menge);
                                // The position object taken from the looked-up pallet gets the old
                                // quantity and is then added to the clone.
                                paletteNeu.Positionen.Add(palPos);
                            }
                            paletten.Add(paletteNeu);
                        }
                    }
                }

                // Lines without pallets return here, so only bookings that got pallet references
                // are marked with the ignore flag below.
                if (paletten == null || !paletten.Any())
                    return;

                // Key of the position and component; for example, position handle 17 without a
                // component gives "17::0". Each new movement is tagged with it, so a repeated call
                // for the same line does not attach the same pallet position twice.
                string bewegungKey = string.Format("{0}::{1}", position.HandleNew, stueck != null ? stueck.HandleNew : 0);
                List<PalPosReferenceItem> palPosReferences = paletten.ToPalPosReferences();
                foreach (PalPosReferenceItem palPosRef in palPosReferences)
                {
                    bool vorhanden = false;
                    // A reference counts as present when a movement has the same Versandeinheit,
                    // Belegjahr and StID and carries this key, compared case-insensitively; the
                    // scan continues after a match.
                    foreach (PaletteBewegung bewegung in PalettenManager.PalettenBewegungen)
                    {
                        if (bewegung.PalPosRef.Versandeinheit == palPosRef.Versandeinheit && bewegung.PalPosRef.Belegjahr == palPosRef.Belegjahr && bewegung.PalPosRef.StID == palPosRef.StID)
                        {
                            if (bewegung.GarritixProperties.ExistParameter("belnetorKonsiBewegung") && bewegung.GarritixProperties.StringValues["belnetorKonsiBewegung"].ToLower() == bewegungKey.ToLower())
                            {
                                vorhanden = true;
                            }
                        }
                    }
                    if (vorhanden)
                        continue;

                    // Passes the booking's source and target place handles, or null for a place
                    // the booking does not have.
                    PaletteBewegung neueBewegung = PalettenManager.AddPalPosReference2Lagerbuchung(palPosRef, buchung, buchung.HerkunftsLagerplatz?.PlatzHandle, buchung.ZielLagerplatz?.PlatzHandle, false);
                    neueBewegung.GarritixProperties.StringValues["belnetorKonsiBewegung"] = bewegungKey;

                    // Only outgoing bookings (negative effect and marked as Abgang) with a source
                    // place on both the booking and the new movement qualify; a missing place
                    // makes the lifted comparison false.
                    bool abgangMitQuellplatz = buchung.Lagerbewegungsart.Wirkung < 0
                        && buchung.Lagerbewegungsart.IstAbgang
                        && buchung.HerkunftsLagerplatz?.PlatzHandle > 0
                        && neueBewegung.QuellLagerplatz > 0;
                    // The ContainsKey check keeps the first recorded place per pallet and stops
                    // Dictionary.Add from throwing on a repeat.
                    if (abgangMitQuellplatz && !PalettenKorrekturUmbuchungenUndo.ContainsKey(palPosRef.PaletteCollectionKey))
                    {
                        PaletteItem palette = paletten[palPosRef.PaletteCollectionKey];
                        bool andererPlatz = palette.LagerplatzID > 0
                            && neueBewegung.QuellLagerplatz > 0
                            && palette.LagerplatzID != neueBewegung.QuellLagerplatz;
                        // Example: a pallet stored at place 5 with booking and movement source 8
                        // differs on both checks, so its key maps to 5; a pallet already at place
                        // 8 records nothing.
                        if (andererPlatz
                            && buchung.HerkunftsLagerplatz?.PlatzHandle > 0
                            && buchung.HerkunftsLagerplatz.PlatzHandle != palette.LagerplatzID.GetValueOrDefault())
                        {
                            PalettenKorrekturUmbuchungenUndo.Add(palPosRef.PaletteCollectionKey, palette.LagerplatzID.GetValueOrDefault());
                        }
                    }
                }
                // Marks the booking with -1 in belnetorRENROZOIgnoreGARRITIX after the pallet
                // references were attached here.
                buchung.GarritixProperties.ShortValues["belnetorRENROZOIgnoreGARRITIX"] = -1;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        private void PreparePalettenKorrekturUmbuchungenReverse()
        {
            try
            {
                if (!PalettenKorrekturUmbuchungenUndo.Any())
                    return;
                foreach (KeyValuePair<string, int> korrektur in PalettenKorrekturUmbuchungenUndo)
                {
                    TraceLog.Logger.Warning(string.Format("Konsi-Lager: TODO VE '{0}' Korrektur-Umbuchung wieder rückgägig machen. (Vorher war PlatzID = {1})", korrektur.Key, korrektur.Value));
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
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
