/*
 * Sets storage bins (PlatzID) for a production order from an MDE document. Initialize checks that
 * the document type has a non-zero PpsLagerplatzFestlegen mode and that a production order ID is
 * set. Preparing collects SQL update statements for the mode in effect. Executing runs each
 * statement against the main device with the Mandant parameter. Mode 1 updates the order header's
 * bin; mode -1 updates the bin of every referenced order position.
 */
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using belnetor.Sage100.Wawi.Mde.Helpers;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class MdeBuildPpsLagerplatz : MdeBuildBase
    {

        /// <summary>
        /// Filled in Preparing and run in Executing in insertion order; stays empty for modes other
        /// than 1 and -1.
        /// </summary>
        private readonly List<string> CommandStrings = new List<string>();

        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
            Validate();
        }

        protected override bool SecurityValidation()
        {
            if (!base.SecurityValidation())
                return false;
            if (!SecurityHelper.LicValidDevice(Mandant, Errors, "mobile Datenerfassung Produktion", belnetor.Mde.SecurityParameter.SecurityApps.MdeProduktion, VorbereiteterBeleg.MachineID, MdeUser))
                return false;
            return true;
        }

        private void Validate()
        {
            // A null or zero mode is rejected, while non-zero values other than 1 and -1 pass here
            // but produce no statements.
            if (MdeBelegart.PpsLagerplatzFestlegen.GetValueOrDefault() == 0)
                throw new System.NotSupportedException("Einstellung für MDE-Belegart falsch (PpsLagerplatzFestlegen)");

            // A null or zero production order ID is rejected with error 25020.
            if (Beleg.FaBelID == null || Beleg.FaBelID == 0)
                throw new OfficeLineException(25020, $"Fertigungsauftrag nicht festgelegt");
        }

        protected override void Preparing()
        {
            PrepareZiellager();
            PrepareEntnahmelager();
        }

        protected override void Executing()
        {
            CommandStrings.ForEach(s => belnetor.Sage100.Integration.Data.GenericDeviceDapper.Execute(Mandant.MainDevice, s, new { Mandant = Mandant.Id }));
        }

        private void PrepareZiellager()
        {
            if (MdeBelegart.PpsLagerplatzFestlegen != (int)LagerplatzFestlegenModes.ZielLagerplatz)
                return;

            // The IDs are written into the statement as integers; a missing LagerPlatzID becomes
            // 0.
            CommandStrings.Add(@"update ELBELORPpsFaBelege set PlatzID = " + Beleg.LagerPlatzID.GetValueOrDefault() + " where Mandant = @Mandant and BelID = " + Beleg.FaBelID.GetValueOrDefault());
        }

        private enum LagerplatzFestlegenModes
        {
            None = 0,
            EntnahmeLagerplatz = -1,
            ZielLagerplatz = 1
        }

        private void PrepareEntnahmelager()
        {
            if (MdeBelegart.PpsLagerplatzFestlegen != (int)LagerplatzFestlegenModes.EntnahmeLagerplatz)
                return;

            // One update is produced for each reference of every article position, using the bin
            // of the position that owns the reference.
            foreach (var refeItem in Beleg.Positionen.Where(p => p.PosType == MdePositionsType.Artikel).SelectMany(p => p.Referenzen))
            {
                CommandStrings.Add(@"update ELBELORPpsFaBelegePositionen set PlatzID = " + refeItem.Parent.LagerPlatzID + " where Mandant = @Mandant and BelPosID = " + refeItem.ReferenzBelPosID);
            }
        }
    }
}
