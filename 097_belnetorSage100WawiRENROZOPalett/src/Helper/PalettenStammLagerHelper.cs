/*
 * Creates stock bookings for every position of a pallet being set inactive and records that change
 * through the pallet manager. The constructor fixes the mandant, pallet and manager. Prepare
 * builds one booking per stock-kept position into Lagerbuchungen. Execute then creates the
 * LagerJob and saves the bookings. It also queues a tracking event, runs the manager's Prepare and
 * Execute on the mandant's connection and transaction, and finally inserts each booking via
 * PalettenDataLager. Prepare must run before Execute, otherwise Lagerbuchungen is empty and
 * nothing is booked; warnings and errors are collected in Errors.
 */
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Lager;
using belnetor.Shared;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    /// <summary>
    /// Helper für Lagerbuchungen beim Entfernen einer Palette aus dem Lager
    /// </summary>
    public class PalettenStammLagerHelper
    {
        public LagerJob LagerJob { get; protected set; }
        public LagerFunctions LagerFunctions { get; set; }
        public List<LagerplatzBuchungContainer> Lagerbuchungen { get; set; } = new List<LagerplatzBuchungContainer>();

        /// <summary>
        /// Receives the warnings from Prepare and any manager errors copied in by Execute, so
        /// callers inspect it after Execute.
        /// </summary>
        public ApplicationStateInfo Errors { get; set; }

        private Mandant _mandant;
        private PaletteItem _palette;

        private PalettenManager _palettenManager;

        public PalettenStammLagerHelper(Mandant mandant, PaletteItem palette, PalettenManager palettenManager)
        {
            _mandant = mandant;
            _palette = palette;
            _palettenManager = palettenManager;

            LagerFunctions = new LagerFunctions(_mandant, DateFunctions.AppDate, DateFunctions.ManJahr);
            Errors = new ApplicationStateInfo();
        }

        protected LagerJob GetLagerJob()
        {
            // The job is tied to the current user's employee number. Each Expression.SetParameter
            // call returns the updated memo, which must be assigned back, or that parameter is
            // lost.
            LagerJob lagerjob = LagerbuchungProvider.CreateLagerJob(_mandant, _mandant.GetMitarbeiternummer(_mandant.Benutzer.Name));
            lagerjob.Erfassungsdatum = DateTime.Now;
            lagerjob.Benutzer = _mandant.Benutzer.Name;
            lagerjob.Standardtext = "Palette Inaktiv setzen";
            lagerjob.Memo = "Vorgang:=Palette inaktiv setzen";
            lagerjob.Memo = Expression.SetParameter(lagerjob.Memo, "Versandeinheit", ConversionHelper.ToString(_palette.Versandeinheit));
            lagerjob.Memo = Expression.SetParameter(lagerjob.Memo, "Belegjahr", ConversionHelper.ToString(_palette.Belegjahr));
            lagerjob.Memo = Expression.SetParameter(lagerjob.Memo, "Palette", ConversionHelper.ToString(_palette.VersandeinheitFormatiert));
            lagerjob.Memo = Expression.SetParameter(lagerjob.Memo, "SchichtID", ConversionHelper.ToString(_palette.SchichtID));
            lagerjob.Memo = Expression.SetParameter(lagerjob.Memo, "SchichtNummer", ConversionHelper.ToString(_palette.Schichtnummer));
            lagerjob.Memo = Expression.SetParameter(lagerjob.Memo, "IstSperrgrund", ConversionHelper.ToString(_palette.Sperrgrund));

            return lagerjob;
        }

        private void GetLagerplatzBuchung(PalettePosItem palPos)
        {
            // Every booking uses the pallet's storage place, and a null LagerplatzID becomes 0
            // through GetValueOrDefault.
            MengePositionItem mengePosItem = new MengePositionItem() { LagerPlatzId = _palette.LagerplatzID.GetValueOrDefault() };
            mengePosItem.Add(palPos.ToMengePosition());

            // dazu den Artikel holen:
            // die Varianten muss man auch noch haben:
            var artikelItem = ArtikelData.Get(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction(), _mandant.Id, palPos.Artikelnummer, true);
            // The variant is matched by AuspraegungID with null treated as 0; if none matches,
            // Find yields null and that null is passed on to CreateLagerbuchung.
            var artikelVariante = artikelItem.Varianten.Find(p => p.AuspraegungID == palPos.AuspraegungID.GetValueOrDefault());

            // Articles without stock keeping get warning 25020 and no booking, and Prepare carries
            // on with the next position.
            if (!artikelItem.Lagerfuehrung)
            {
                Errors.Add(new ApplicationStateInfoItem(25020, string.Format("Lagerbuchung für Artikel {0}:{1} nicht erforderlich, da keine Lagerführung.", palPos.Artikelnummer, palPos.AuspraegungID), "Lagerbuchung", ApplicationStateSeverity.Warning));
                return;
            }

            var lagerBuchung = LagerbuchungProvider.CreateLagerbuchung(_mandant, "EM", artikelItem, artikelVariante, mengePosItem, _palette.LagerplatzID.GetValueOrDefault(), false, DateTime.Now, DateFunctions.ManJahr);
            // A null booking is skipped without any entry in Errors.
            if (lagerBuchung == null)
                return;

            Lagerbuchungen.Add(lagerBuchung);

            // Links the pallet position to its booking in the manager, so the manager's later
            // Execute knows which booking belongs to which position.
            _palettenManager.AddPalPosReference2Lagerbuchung(palPos.ToPalPosReference(), lagerBuchung, _palette.LagerplatzID, null, true);

            // Marks the booking so the GARRITIX handling keyed on this flag can recognise it.
            lagerBuchung.GarritixProperties.ShortValues["belnetorRVBIgnoreGARRITIX"] = -1;
        }

        public void Prepare()
        {
            // Runs once per position in list order; calling Prepare twice adds the bookings again,
            // since Lagerbuchungen is never cleared.
            _palette.Positionen.ForEach(p => GetLagerplatzBuchung(p));
        }

        public void Execute()
        {
            // neuen jobcontainer generieren
            LagerJob = GetLagerJob();

            // Saves all collected bookings under the new job; both out results are discarded.
            LagerbuchungProvider.SaveLagerbuchungen(_mandant, Lagerbuchungen, LagerJob, false, Errors, out _, out _);

            TrackingEventContainer trackingEvent = new TrackingEventContainer(_mandant, _mandant.Benutzer.Name, _palettenManager.VerursacherTyp, _palettenManager.VerursacherTypDetaliert, _palettenManager.VerursacherId, _palettenManager.VerursacherMaschineId);
            trackingEvent.EventTyp = TrackingEventType.PaletteInaktiv;
            trackingEvent.QuellLagerPlatzId = _palette.LagerplatzID;
            trackingEvent.ZielLagerPlatzId = _palette.LagerplatzID;
            // The event gets a clone of the pallet rather than the instance itself.
            trackingEvent.Palette = _palette.Clone(true);
            // trackingEvent.LagerWirkung wird im _palettenManager.Prepare() ermittelt und anhand der Palette aktualisiert -> daher erst dort eintragen
            trackingEvent.LagerWirkung = PalLagerwirkung.Unbekannt;

            // The event is queued before the manager's Prepare runs, because that is where its
            // Lagerwirkung is filled in.
            _palettenManager.TrackingQueue.Enqueue(trackingEvent);

            _palettenManager.Prepare(null);
            _palettenManager.Execute(_mandant.MainDevice.RealConnection(), _mandant.MainDevice.RealTransaction());

            if (_palettenManager.Errors.Any())
            {
                // Manager errors are copied into Errors, but Execute does not stop and still
                // inserts the bookings below.
                _palettenManager.Errors.CopyTo(Errors);
            }

            // Each booking is written via PalettenDataLager.Insert only after the manager has
            // executed.
            Lagerbuchungen.ForEach(b => PalettenDataLager.Insert(_mandant, b));
        }
    }
}
