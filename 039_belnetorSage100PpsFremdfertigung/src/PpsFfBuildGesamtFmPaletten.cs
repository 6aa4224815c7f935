/*
 * Extends the overall production-feedback builder with palette handling. When a Gesamtrueckmeldung
 * is extended for a document position, its matching feedback entries are flagged, linked to every
 * palette position loaded for that document position, and remembered in _rmsMitPaletten, and the
 * manager is then prepared. Executing runs the base work first, then the PalettenManager, then
 * stores palette data for each remembered feedback entry. Finally it writes the production
 * document handle onto the charges of stored-in goods for positions of type ArtikelOhneReferenz.
 * The manager set in InitPalettenManager is needed before the extension step, which uses it
 * directly.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration.BuildEngine;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Pps.Fremdfertigung.Builders;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Pps.Fremdfertigung.RENROZO.Builders
{
    public class PpsFfBuildGesamtFmPaletten : PpsFfBuildGesamtFm, IPpsFfBuildEnginePaletten
    {
        #region fields
        /// <summary>
        /// Feedback entries linked to at least one palette position, each held once; Executing
        /// inserts palette data for every entry here.
        /// </summary>
        private readonly List<Rueckmeldung> _rmsMitPaletten = new List<Rueckmeldung>();

        #endregion fields


        #region properties

        public PalettenManager PalettenManager { get; set; }

        #endregion properties

        #region methods

        protected override void Executing()
        {
            // Once any error has been recorded, all work is skipped, including the base execution.
            if (Errors.NumberOfErrors > 0)
                return;

            base.Executing();


            // Without a manager the base result stands, and neither palette data nor charge
            // updates are written.
            if (PalettenManager == null)
                return;

            PalettenManager.Execute();

            _rmsMitPaletten.ForEach(r => PalettenDataPps.Insert(Mandant, r));

            foreach (var belPos in Beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.ArtikelOhneReferenz))
                ExecuteChargen(belPos);
        }

        protected override void InitPalettenManager()
        {
            PalettenManager = PalettenDataAbf.GetPalettenManager(Mandant, Beleg);
        }

        protected override void ExtendGesamtRueckmeldungWithPaletten(belnetor.Sage100.Integration.Pps.GesamtFm gesRm, Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
        {
            if (gesRm == null)
                return;

            var palletten = PalettenDataAbf.GetPaletten(Mandant, belPos);

            // Only feedback entries for the same article and variant as the document position are
            // touched; each gets the flag even when no palette positions exist.
            foreach (var rueckmeldung in gesRm.Rueckmeldungen
                                              .Where(p => p.Artikelnummer == belPos.Artikelnummer && p.AuspraegungsHandle == belPos.AuspraegungsHandle))
            {
                rueckmeldung.GarritixProperties.ShortValues["belnetorRENROZOIgnoreGARRITIX"] = -1;
                foreach (var palPos in palletten.SelectMany(p => p.Positionen))
                {
                    PalettenManager.AddPalPosReference2PpsRm(palPos.ToPalPosReference(), rueckmeldung, rueckmeldung.LagerplatzHandle, rueckmeldung.LagerplatzHandle,false);
                    // The inner loop repeats for each palette position, so without this check an
                    // entry linked to three positions would be inserted three times.
                    if (!_rmsMitPaletten.Contains(rueckmeldung)) _rmsMitPaletten.Add(rueckmeldung);
                }
            }

            // Runs even when nothing was linked, with null as the argument.
            PalettenManager.Prepare(null);
        }

        private void ExecuteChargen(Renlarex.OfficeLine.Wawi.BelegEngine.BelegPosition belPos)
        {
            var gesRm = GetGesamtRueckmeldung(belPos);
            if (gesRm == null) return;
            // Only store-in entries count; each charge on each storage location gets one
            // parameterized update, so two locations holding three charges in all cause three
            // statements.
            foreach (var rm in gesRm.Rueckmeldungen.Where(x => x.RueckmeldungTyp == RueckmeldungTyp.EinLagern))
            {
                foreach (var lagerPos in rm.Lagerplaetze)
                {
                    foreach (var charge in lagerPos.ChargenCollection)
                    {
                        var sqlStr = @"update ELBELORChargen SET USER_FaBelID = @FaBelID where Mandant = @Mandant and Artikel = @Artikel and AuspraegungID = @AuspraegungID and Charge = @Charge";
                        GenericDeviceDapper.Execute(Mandant.MainDevice, sqlStr, new { Mandant = Mandant.Id, FaBelID = rm.BelegHandle, Artikel = rm.Artikelnummer, AuspraegungID = rm.AuspraegungsHandle, Charge = charge.Charge });
                    }
                }
            }
        }

        #endregion methods
    }
}
