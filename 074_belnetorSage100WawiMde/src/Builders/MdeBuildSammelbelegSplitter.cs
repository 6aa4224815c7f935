/*
 * Splits a collective MDE document into ordinary MDE documents, one per target or reference
 * document, and inserts them on the main device's connection and transaction. Preparing picks the
 * method: a document without positions is copied once per target id found for its reference
 * document, while a document with positions has its position references grouped and each position
 * cloned into the document for its reference document. Both methods fill the shared dictionary,
 * which Executing writes out before calling CheckUpdateZielBelegDrucken. Each split document gets
 * MdeBelID 0, loses the collective flag and records its source in a memo and a property.
 */
using Renlarex.Core.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.BelegEngine.Abf;
using belnetor.Mde;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Extensions;
using belnetor.Sage100.Integration.Lager;

namespace belnetor.Sage100.Wawi.Mde.Builders
{
    public class MdeBuildSammelbelegSplitter : MdeBuildBase
    {
        /// <summary>
        /// Key is BelIdELBELOR when split from the header, or the reference document id when split from
        /// positions; each key gets exactly one split document.
        /// </summary>
        private readonly Dictionary<int, MdeBeleg> _mdeBelege = new Dictionary<int, MdeBeleg>();

        #region Initialization

        /// <summary>
        /// The check runs before base initialization, so the base class is not initialized for a
        /// document that is not a collective one.
        /// </summary>
        public override void Initialize(Mandant man, short belegjahr, MdeBeleg mdeBeleg, ApplicationStateInfo errors, bool autoVerarbeiten)
        {
            if (!mdeBeleg.IstSammelbeleg)
                throw new NotSupportedException("Builder is only for sammelbeleg");

            base.Initialize(man, belegjahr, mdeBeleg, errors, autoVerarbeiten);
        }

        #endregion

        #region Preparing

        protected override void Preparing()
        {
            // FillPositionen runs first; SplitPositionen then reads the positions and their
            // references.
            if (!VorbereiteterBeleg.Positionen.Any()) SplitKopf();
            else
            {
                FillPositionen();
                SplitPositionen();
            }
        }

        #endregion

        #region Executing

        protected override void Executing()
        {
            // When nothing was split, for example because the header split stopped early, nothing
            // is inserted and the print check is skipped.
            if (!_mdeBelege.Any()) return;

            foreach (var mdeBeleg in _mdeBelege.Values)
                MdeBelegeData.Insert(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), mdeBeleg);

            CheckUpdateZielBelegDrucken();
        }

        #endregion

        #region Private Methods

        private void SplitKopf()
        {
            // Header splitting needs a positive ReferenzMdeBelId; a null or 0 value leaves the
            // dictionary empty.
            if (VorbereiteterBeleg.ReferenzMdeBelId.GetValueOrDefault() <= 0) return;
            var idsZielbeleg = BuildAbfData.GetZielbelegIds(Mandant, MdeBelegart, VorbereiteterBeleg.ReferenzBelID.GetValueOrDefault(), VorbereiteterBeleg, false);
            // If another unprocessed MDE document belongs to a target id, no split is made, and
            // IgnoreSetStatusVerarbeitet is set on the collective document.
            if (idsZielbeleg.Exists(b => !b.IstVerarbeitet && b.MdeBelID != VorbereiteterBeleg.MdeBelID))
            {
                AfterExecuteWarnings.Add(string.Format("Unverarbeitete MDE-Belege für MDE-Sammelfreigabe (MdeBelID: {0}) vorhanden.", VorbereiteterBeleg.ReferenzMdeBelId));
                VorbereiteterBeleg.IgnoreSetStatusVerarbeitet = true;
                return;
            }
            // Target ids without a reference document are skipped, and a repeated BelIdELBELOR keeps
            // the first document built for it.
            idsZielbeleg.Where(b => b.ReferenzBelId > 0).ForEach(b =>
                                                                     {
                                                                         if (!_mdeBelege.ContainsKey(b.BelIdELBELOR))
                                                                         {
                                                                             // The clone gets MdeBelID 0 and has its collective
                                                                             // flag cleared, so it is an ordinary document.
                                                                             var newBeleg = VorbereiteterBeleg.Clone(false);
                                                                             newBeleg.MdeBelID = 0;
                                                                             newBeleg.IstSammelbeleg = false;

                                                                             newBeleg.ReferenzBelID = b.ReferenzBelId;
                                                                             newBeleg.Referenznummer = b.Referenznummer;
                                                                             newBeleg.ReferenzTyp = b.Referenztyp;

                                                                             newBeleg.BelIdELBELOR = b.BelIdELBELOR;
                                                                             newBeleg.BelegnummerELBELOR = b.BelegnummerELBELOR;
                                                                             newBeleg.VorgangID = b.VorgangID;

                                                                             newBeleg.MdeFehler = null;
                                                                             newBeleg.MdeWarnungen = null;

                                                                             // This call follows the reset of MdeBelID, so the
                                                                             // stored property carries MdeBelID 0.
                                                                             AddReferenzMdeBeleg(newBeleg);
                                                                             // This must follow the assignments above, because
                                                                             // the Vorgang lookup reads ReferenzTyp, BelIdELBELOR
                                                                             // and VorgangID.
                                                                             SetVorgangForSplittedKoepfe(newBeleg);

                                                                             _mdeBelege.Add(b.BelIdELBELOR, newBeleg);
                                                                         }
                                                                     });
        }

        private void SplitPositionen()
        {
            try
            {
                // A null ReferenzBelID becomes 0. For example, references (position 5, document
                // 100), (5, 100) and (5, 200) form two groups, so position 5 goes into both the
                // document for 100 and the document for 200.
                var referenzen =
                    VorbereiteterBeleg.Positionen.SelectMany(p => p.Referenzen)
                                      .GroupBy(r => new { r.MdeBelPosID, ReferenzBelId = r.ReferenzBelID.GetValueOrDefault() });
                foreach (var group in referenzen)
                {
                    // A reference without a reference document aborts the whole split with error
                    // 25020.
                    if (@group.Key.ReferenzBelId <= 0)
                        throw new OfficeLineException(25020, $"MDE-Position {@group.Key.MdeBelPosID} kann keinem Referenzbeleg zugeordnet werden.");

                    if (!_mdeBelege.ContainsKey(@group.Key.ReferenzBelId))
                    {
                        var newBeleg = VorbereiteterBeleg.Clone(false);
                        newBeleg.MdeBelID = 0;
                        newBeleg.IstSammelbeleg = false;

                        // Every reference in the group has the same ReferenzBelId, so Max returns
                        // that value. For number and type, Max takes the greatest value if they
                        // differ.
                        newBeleg.ReferenzBelID = @group.Max(r => r.ReferenzBelID);
                        newBeleg.Referenznummer = @group.Max(r => r.Referenznummer);
                        newBeleg.ReferenzTyp = @group.Max(r => r.ReferenzTyp);

                        AddReferenzMdeBeleg(newBeleg);

                        _mdeBelege.Add(@group.Key.ReferenzBelId, newBeleg);
                    }

                    var mdeBeleg = _mdeBelege[@group.Key.ReferenzBelId];

                    // The original position is cloned into the split document, and its references
                    // are then replaced by only this group's references.
                    var mdePosition = VorbereiteterBeleg.Positionen.First(p => p.MdeBelPosID == @group.Key.MdeBelPosID).Clone(mdeBeleg);

                    mdeBeleg.Positionen.Add(mdePosition);

                    mdePosition.Referenzen.Clear();

                    foreach (var mdeBelegPositionReferenz in group)
                    {
                        foreach (var mdeBelegPositionReferenzPal in mdeBelegPositionReferenz.Paletten)
                        {
                            // The reference objects from the collective positions are reused as
                            // they are, so clearing the scan data here also changes them on the
                            // collective document.
                            mdeBelegPositionReferenzPal.GescanntMitVersandeinheit = null;
                            mdeBelegPositionReferenzPal.GescanntMitBelegJahr = null;
                        }

                        mdePosition.Referenzen.Add(mdeBelegPositionReferenz);
                    }
                    // Quantities become the sums over the group's references. For example,
                    // references with Menge 3 and 2 give Menge 5.
                    mdePosition.MengeBasis = @group.Sum(r => r.MengeBasis);
                    mdePosition.Menge = @group.Sum(r => r.Menge);
                }
            }
            catch (Exception ex)
            {
                // Exceptions, including error 25020, are recorded in Errors and not rethrown.
                // Documents split before the failure stay in the dictionary.
                Errors.AddException(ex);
            }
        }

        private void SetVorgangForSplittedKoepfe(MdeBeleg beleg)
        {
            // Only documents without a VorgangID and with a positive BelIdELBELOR are looked up. A
            // null VorgangID fails the first test.
            if (beleg.VorgangID > 0 || beleg.BelIdELBELOR <= 0) return;

            int? vorgangId = beleg.VorgangID;
            // The match ignores case. Types that contain "VK" are read as sales documents, and
            // this test comes first. If the document is not found, VorgangID becomes null. Types
            // with neither "VK" nor "EK" keep their value.
            if (beleg.ReferenzTyp.ToUpper().Contains("VK"))
            {
                var vkBeleg = AbfBelegDataProvider.GetBelegVerkauf(Mandant, beleg.BelIdELBELOR.GetValueOrDefault());
                vorgangId = vkBeleg?.VorID;
            }
            else if (beleg.ReferenzTyp.ToUpper().Contains("EK"))
            {
                var ekBeleg = AbfBelegDataProvider.GetBelegEinkauf(Mandant, beleg.BelIdELBELOR.GetValueOrDefault());
                vorgangId = ekBeleg?.VorID;
            }
            beleg.VorgangID = vorgangId;
        }

        private void AddReferenzMdeBeleg(MdeBeleg beleg)
        {
            // The memo is overwritten, and both the memo and the property hold the key string of
            // the collective document.
            beleg.Memo = "SourceMdeBeleg: " + VorbereiteterBeleg.ToMdeBelegKeyParameterString();
            beleg.Eigenschaften.Add(new MdeBelegeEigenschaft
                {
                    Mandant = beleg.Mandant,
                    MachineID = beleg.MachineID,
                    MdeBelID = beleg.MdeBelID,
                    SessionID = beleg.SessionID,
                    Eigenschaft = "SourceMdeBeleg",
                    Wert = VorbereiteterBeleg.ToMdeBelegKeyParameterString()
                });
        }

        #endregion
    }
}
