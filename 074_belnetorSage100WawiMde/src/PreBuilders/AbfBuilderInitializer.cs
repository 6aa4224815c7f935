/*
 * Checks and completes a prepared MDE document before it is built into an Abf document. Process
 * clears the warning list and then runs four steps in a fixed order. The first step throws when
 * the target document named in the MDE document already exists. The second resolves a numeric
 * recipient into a process (Vorgang) and may reopen it, the third uses that process to pick a
 * reference document, and the last checks the company's storage method for stock-in documents.
 * Steps two and three share state through VorbereiteterBeleg.VorgangID, so their order matters.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration.Telrirel;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegBasic;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Wawi.Mde.Builders;

namespace belnetor.Sage100.Wawi.Mde.PreBuilders
{
    public partial class AbfBuilderInitializer : IPreBuilder, IPreBuilderWithWarnings
    {
        public List<string> AfterExecuteWarnings { get; private set; } = new List<string>();

        public void Process(MdeBuildBase mdeBuilder)
        {
            // Replaced on every call, so warnings from an earlier run do not carry over into this
            // one.
            AfterExecuteWarnings = new List<string>();
            ValidateExecuting(mdeBuilder);
            InitEmpfaenger(mdeBuilder);
            // Must run after InitEmpfaenger, because that step may set VorgangID, and this step
            // returns early when VorgangID is 0.
            InitReferenzBelId(mdeBuilder);
            InitEinlagerungsMethode(mdeBuilder);
        }
        /// <summary>
        /// A document type that books stock in needs the company's storage method FIFO (0), mixed (10) or LIFO (20).
        /// </summary>
        private static void InitEinlagerungsMethode(MdeBuildBase mdeBuilder)
        {
            // Only stock-in (Zugang) document types are checked; every other type returns without
            // looking at the setting.
            if (mdeBuilder.Lagerwirkung != belnetor.Shared.Lagerwirkung.Zugang) return;
            // The value is read from the company property set for all users; any value outside the
            // three allowed ones throws error 25020.
            if (!new short[] { 0, 10, 20 }.Contains(mdeBuilder.Mandant.PropertyManager.PropertiesAllUsers.LagerwirtschaftEinlagerungsmethode))
                throw new OfficeLineException(25020, Properties.Resources.ErrEinlagerungsmethode);
        }

        /// <summary>
        /// Throws only when all of these hold: the document type continues an existing target, the
        /// MDE document carries a nonzero target ID, it has positions, and the EK or VK document
        /// with that ID is found. Every other case returns without changes.
        /// </summary>
        private static void ValidateExecuting(MdeBuildBase mdeBuilder)
        {
            var man = mdeBuilder.Mandant;
            var belegart = mdeBuilder.MdeBelegart.IstVKBeleg ? Erfassungsart.Verkauf : Erfassungsart.Einkauf;
            var mdeBeleg = mdeBuilder.VorbereiteterBeleg;
            // In NeuerBeleg mode a new document is always created, so no existing target can
            // collide with it.
            if (mdeBuilder.MdeBelegart.ZielbelegFortsetzenModus == MdeZielbelegFortsetzenModus.NeuerBeleg)
                return;//kein Zielbeleg
            if (mdeBeleg.BelIdELBELOR.GetValueOrDefault() == 0)
                return;//keine Belegnummer im MDE-Beleg enthalten
            if (!mdeBeleg.Positionen.Any())
                return;//Belegpositionen vorhanden?
            if (belegart == Erfassungsart.Keine)
                return;//Belegart nicht definiert
            if (belegart == Erfassungsart.Einkauf)
            {
                var eKBeleg = AbfBelegDataProvider.GetBelegEinkauf(man, mdeBeleg.BelIdELBELOR.Value);
                if (eKBeleg == null)
                    return;//Beleg existiert nicht
            }
            else
            {
                var vKBeleg = AbfBelegDataProvider.GetBelegVerkauf(man, mdeBeleg.BelIdELBELOR.Value);
                if (vKBeleg == null)
                    return;//Beleg existiert nicht
            }
            throw new OfficeLineException(25020, (belegart == Erfassungsart.Einkauf ? "EK" : "VK") + "-Beleg " + mdeBeleg.BelegnummerELBELOR + " bereits vorhanden. Bitte Verweis oder existierenden Beleg löschen.");
        }

        private void InitEmpfaenger(MdeBuildBase mdeBuilder)
        {
            var man = mdeBuilder.Mandant;
            var belegart = mdeBuilder.MdeBelegart.IstVKBeleg ? Erfassungsart.Verkauf : Erfassungsart.Einkauf;
            //Parameter aus MDE-Beleg
            var mdeBeleg = mdeBuilder.VorbereiteterBeleg;
            // Fails when there is neither a recipient text nor a process ID, because the document
            // could not be assigned to anyone.
            if (string.IsNullOrWhiteSpace(mdeBeleg.Empfaenger) && mdeBeleg.VorgangID.GetValueOrDefault() == 0) throw new OfficeLineException(Properties.Resources.ErrBelegEmpfaengerFehlt);
            var istEmpfaenger = AbfBelegDataProvider.IsEmpfaenger(man, mdeBeleg.Empfaenger, belegart);
            // A numeric recipient may be a recipient account or a process number. Example:
            // Empfaenger "1234" is not a recipient, and EK process 1234 exists with recipient
            // "D100" and is fulfilled. Then VorgangID becomes 1234, Empfaenger becomes "D100", and
            // the process is marked not fulfilled. Text that is not numeric is kept as a recipient
            // without further lookups.
            if (int.TryParse(mdeBeleg.Empfaenger, out var vorId))
            {
                var vorgangItem = GetVorgangItem(man, belegart, vorId);
                // No process with this number, so the value stays a recipient address.
                if (vorgangItem == null)
                    return; // kann keine Vorgangsnummer sein ==> Empfänger als Empfängeradresse behandeln
                // A value that is both a recipient and the number of a fulfilled process is
                // treated as the recipient. If it is a recipient and the process is open, the
                // branch below is skipped as well and nothing changes.
                if (istEmpfaenger && vorgangItem.GGErfuellt)
                    return;
                if (!istEmpfaenger)
                {
                    mdeBeleg.VorgangID = vorId;
                    mdeBeleg.Empfaenger = vorgangItem.Empfaenger;
                    if (vorgangItem.GGErfuellt)
                        BelegVorgang.SetErfuellt(man, belegart, vorId, false);
                }
            }
        }

        private void InitReferenzBelId(MdeBuildBase mdeBuilder)
        {
            // An existing reference is kept; without a process there is nothing to look up.
            if (mdeBuilder.VorbereiteterBeleg.ReferenzBelID > 0 || mdeBuilder.VorbereiteterBeleg.VorgangID.GetValueOrDefault() == 0)
                return;
            var belegart = mdeBuilder.MdeBelegart.IstVKBeleg ? Erfassungsart.Verkauf : Erfassungsart.Einkauf;
            if (belegart == Erfassungsart.Einkauf)
            {
                var belegartEk = BelegartenData.GetEk(mdeBuilder.Mandant, mdeBuilder.VorbereiteterBeleg.Belegkennzeichen, false);
                // For document types with the GGBestellt flag set, no reference document is taken
                // from the process.
                if (belegartEk != null && belegartEk.GGBestellt)
                    return;
            }
            else
            {
                var belegartVk = BelegartenData.GetVk(mdeBuilder.Mandant, mdeBuilder.VorbereiteterBeleg.Belegkennzeichen, false);
                if (belegartVk != null && belegartVk.GGBestellt)
                    return;
            }
            // VorgangID is nonzero here because of the check at the top, so the fallback to 0 is
            // not used.
            var belegIds = TelrirelVorgangData.GetBelege(mdeBuilder.Mandant, mdeBuilder.VorbereiteterBeleg.VorgangID ?? 0, belegart)?.ToList();
            if (belegIds == null || belegIds.Count == 0)
                return;
            // Takes the first document of the process. A null list from the lookup is caught
            // by the check above.
            mdeBuilder.VorbereiteterBeleg.ReferenzBelID = belegIds.FirstOrDefault();
        }

        /// <summary>
        /// Looks up the EK or VK process of the company by its number. It returns null when the
        /// process is not found, and InitEmpfaenger takes that to mean the number is not a process
        /// number.
        /// </summary>
        private static VorgangItem GetVorgangItem(Mandant man, Erfassungsart erfassungsArt, int vorId)
        {
            VorgangItem vorgangItem = null;
            if (erfassungsArt == Erfassungsart.Einkauf)
            {
                var eKVorgaengeItem = man.MainDevice.Entities.EKVorgaenge.GetItem(man.Id, vorId);
                if (eKVorgaengeItem != null)
                    vorgangItem = new VorgangItem
                    {
                        VorId = eKVorgaengeItem.VorID,
                        Empfaenger = eKVorgaengeItem.Empfaenger,
                        GGErfuellt = eKVorgaengeItem.GGErfuellt
                    };
            }
            else
            {
                var vKVorgaengeItem = man.MainDevice.Entities.VKVorgaenge.GetItem(vorId, man.Id);
                if (vKVorgaengeItem != null)
                    vorgangItem = new VorgangItem
                    {
                        VorId = vKVorgaengeItem.VorID,
                        Empfaenger = vKVorgaengeItem.Empfaenger,
                        GGErfuellt = vKVorgaengeItem.GGErfuellt
                    };
            }
            return vorgangItem;
        }

        /// <summary>
        /// Holds the three fields that the EK and VK process entities have in common, so
        /// InitEmpfaenger can handle both kinds in the same way.
        /// </summary>
        private sealed class VorgangItem
        {
            public int VorId { get; set; }
            public string Empfaenger { get; set; }
            public bool GGErfuellt { get; set; }
        }
    }
}
