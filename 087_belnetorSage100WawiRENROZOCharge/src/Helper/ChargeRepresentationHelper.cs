/*
 * Works out, for one charge and each of its child rows, which fields the client should treat as
 * disabled, hidden or read-only, and writes that information, plus optional tags on the charge
 * itself, onto the matching data containers. The public entry point first settles the dirty flags
 * from the main item's Bag. It then builds the main container's field lists and walks the child
 * lists in a fixed order. Each child list passes through the same chain: a pair method matches
 * source items to containers by their "$uuid" Bag entry, a single-row method requests three field
 * strings and feeds them to a RepresentationInformationBuilder, and a Get/Check pair produces the
 * names. Only the ReadOnly mode names fields directly, and every mode except None also receives
 * nested grid and child fields from RepresentationHelper.AddGridChildFields under the child's DTO
 * name.
 */
#region using

using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using Renlarex.Shared.SData;
using Renlarex.Shared.SData.Syndication;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
using belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.DataContainers.Charge;
using Renlarex.Core.Tools;

#endregion

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper
{
    /// <summary>
    /// Static and without fields, so each call depends only on its arguments and changes nothing
    /// but the data containers it is handed. Calls therefore share no state and can be made in any
    /// order or concurrently on different containers.
    /// </summary>
    public static class ChargeRepresentationHelper
    {
        /// <summary>
        /// Entry point. A missing clearOldMessages counts as false. A null setDirtyTag or resetDirtyTag
        /// can be filled in from the batch's Bag. A value passed by the caller, including false, is
        /// never overridden by the Bag. If chargeMainItem is null, the main container still gets
        /// its field lists, but no child list is processed.
        /// </summary>
        public static void SetRepresentationInformation(ChargeMainContainer chargeMainItem, ChargeMainDataContainer dataContainer, bool? clearOldMessages = null,
            bool? setDirtyTag = null, bool? resetDirtyTag = null)
        {
            // Stays empty unless clearOldMessages or one of the dirty flags ends up true. An empty
            // list means AddTags is never called for the main container.
            IList<string> tags = new List<string>();
            // The Bag is read only when a main item exists. With a null main item both dirty flags
            // keep exactly the values the caller passed.
            if (chargeMainItem != null)
            {
                // A Bag entry counts only when it exists and converts to true. An entry that
                // converts to false leaves setDirtyTag untouched; it never forces false. These Bag
                // reads sit outside the try block, so an exception thrown here is not logged by
                // the catch below.
                if (chargeMainItem.Bag.ExistParameter("SetDirtyTrue") && ConversionHelper.ToBoolean(chargeMainItem.Bag.ShortValues["SetDirtyTrue"]))
                {
                    // Example: the caller passes null and the Bag holds a true value, so the flag
                    // becomes true and later yields the SetDirtyTrue tag. If the caller passes
                    // false, the flag stays false whatever the Bag says.
                    if (!setDirtyTag.HasValue)
                        setDirtyTag = true;
                }
                // Checked independently of the first Bag entry, so both flags can be true after
                // these two blocks. Which one wins is decided when the tags are assembled.
                if (chargeMainItem.Bag.ExistParameter("SetDirtyFalse") && ConversionHelper.ToBoolean(chargeMainItem.Bag.ShortValues["SetDirtyFalse"]))
                {
                    if (!resetDirtyTag.HasValue)
                        resetDirtyTag = true;
                }
            }

            // The catch below logs any exception from this block and rethrows it, so callers still
            // see the failure.
            try
            {
                // disabled Felder
                string strFldsDisabled =
                    GetDisabledHiddenReadOnlyFieldsCharge(chargeMainItem, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
                // hidden Felder
                string strFldsHidden =
                    GetDisabledHiddenReadOnlyFieldsCharge(chargeMainItem, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
                // readonly Felder
                string strFldsReadOnly =
                    GetDisabledHiddenReadOnlyFieldsCharge(chargeMainItem, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

                // A new builder for this container. Each Add call is guarded, so an empty or null
                // field string contributes nothing. For the main container the Disabled and Hidden
                // strings carry only what AddGridChildFields returned, because the Check method
                // names no fixed fields for those modes.
                var repInfoBuilder = new RepresentationInformationBuilder();
                if (!string.IsNullOrEmpty(strFldsDisabled))
                    repInfoBuilder.AddDisabledFields(strFldsDisabled);
                if (!string.IsNullOrEmpty(strFldsHidden))
                    repInfoBuilder.AddHiddenFields(strFldsHidden);
                if (!string.IsNullOrEmpty(strFldsReadOnly))
                    repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

                // A null clearOldMessages behaves like false, which matches the parameter's
                // default.
                if (clearOldMessages.HasValue && clearOldMessages.Value)
                {
                    tags.Add("ClearOldMessages");
                }

                // The two dirty tags exclude each other. Because the reset test is an else-if,
                // SetDirtyTrue takes precedence when both flags are true. Example:
                // clearOldMessages true, setDirtyTag true and resetDirtyTag true give the tags
                // ClearOldMessages and SetDirtyTrue, with no SetDirtyFalse.
                if (setDirtyTag.HasValue && setDirtyTag.Value)
                {
                    tags.Add("SetDirtyTrue");
                }
                else if (resetDirtyTag.HasValue && resetDirtyTag.Value)
                {
                    tags.Add("SetDirtyFalse");
                }

                // wenn Tag gesetzt
                if (tags.Any())
                {
                    // Joins the tag names with the same helper that joins the field names, so tags
                    // and field lists share one string format.
                    var tagsString = HelperFunctions.CreateSeparetedString(tags);
                    if (!string.IsNullOrEmpty(tagsString))
                        repInfoBuilder.AddTags(tagsString);
                }

                // Runs before the null check on chargeMainItem, so the main container always
                // receives the builder's result, even when there is no main item and nothing was
                // added to the builder.
                dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());

                // The child lists are read from the main item, so they can only be processed when
                // it exists. The main container's own field lists came from fixed names and the
                // data container, not from the item's contents.
                if (chargeMainItem == null)
                    return;

                // Analysen
                SetRepresentationInformationChargeAnalysen(chargeMainItem.Analysen, dataContainer.Analysen);
                // Kommissionierungen
                SetRepresentationInformationChargeKommissionierungen(chargeMainItem.Kommissionierungen, dataContainer.Kommissionierung);
                // Lagerbewegungen
                SetRepresentationInformationChargeLagerbewegungen(chargeMainItem.Lagerbewegungen, dataContainer.Lagerbewegungen);
                // Referenzen EK / VK
                SetRepresentationInformationChargeReferenzEkVk(chargeMainItem.ReferenzenEk, dataContainer.ReferenzenEk, true);
                // One helper serves both reference lists. The flag picks the DTO name, true for
                // ReferenzenEK and false for ReferenzenVK, and the label Einkauf or Verkauf in the
                // verbose log.
                SetRepresentationInformationChargeReferenzEkVk(chargeMainItem.ReferenzenVk, dataContainer.ReferenzenVk, false);
                // Seriennummern
                SetRepresentationInformationChargeSeriennummern(chargeMainItem.Seriennummern, dataContainer.Seriennummern);
                // Sperrgruende
                SetRepresentationInformationChargeSperrgruende(chargeMainItem.Sperrgruende, dataContainer.Sperrgruende);
                // Sonderfreigaben
                SetRepresentationInformationChargeSonderfreigaben(chargeMainItem.Sonderfreigaben, dataContainer.Sonderfreigaben);
                // Versandeinheiten
                SetRepresentationInformationChargeVersandeinheiten(chargeMainItem.Versandeinheiten, dataContainer.Versandeinheiten);
                // WareneinsatzIn / Out
                SetRepresentationInformationChargeWareneinsatzInOut(chargeMainItem.WareneinsatzIn, dataContainer.WareneinsatzIn, true);
                // In and Out share one helper. True selects the DTO name WareneinsatzIn and the
                // log label In, false selects WareneinsatzOut and Out.
                SetRepresentationInformationChargeWareneinsatzInOut(chargeMainItem.WareneinsatzOut, dataContainer.WareneinsatzOut, false);
                // SerienNrWareneinsatzIn / SerienNrWareneinsatzOut
                SetRepresentationInformationChargeSerienNrWareneinsatzInOut(chargeMainItem.SerienNrWareneinsatzIn, dataContainer.SerienNrWareneinsatzIn, true);
                // Same In/Out split for the serial-number variant. True selects
                // SerienNrWareneinsatzIn, false SerienNrWareneinsatzOut.
                SetRepresentationInformationChargeSerienNrWareneinsatzInOut(chargeMainItem.SerienNrWareneinsatzOut, dataContainer.SerienNrWareneinsatzOut, false);
                // VerpackVOrder
                SetRepresentationInformationChargeVerpackVOrder(chargeMainItem.VerpackVOrder, dataContainer.VerpackVOrder);
                // VerpackVStatistik
                SetRepresentationInformationChargeVerpackVStatistik(chargeMainItem.VerpackVStatistik, dataContainer.VerpackVStatistik);
            }
            catch (Exception e)
            {
                // Records the exception at this level before it propagates, whatever the caller
                // then does with it.
                TraceLog.LogException(e);
                // A bare throw keeps the original stack trace, so the log and the caller see the
                // same origin.
                throw;
            }
        }

        /// <summary>
        /// Pairs analysis containers with their source items and applies the field lists to each
        /// matched pair. It does nothing when either collection is null. A container with no
        /// matching item keeps its existing representation information, and an item with no
        /// container is ignored.
        /// </summary>
        private static void SetRepresentationInformationChargeAnalysen(IList<ChargeAnalysenItem> items, DataContainerSet<ChargeAnalysenDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                // Iterates the containers, not the items, so the container set decides which rows
                // are updated.
                foreach (var dc in dcSet)
                {
                    // A linear search for each container, so the work grows with items times
                    // containers. If two items carry the same uuid, the first in list order wins.
                    // Items with no Bag or no $uuid entry can never match, and matching needs
                    // exact string equality with the container's UuidValue.
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        // Resolves to the single-row overload of the same name through its
                        // parameter types.
                        SetRepresentationInformationChargeAnalysen(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Builds the three field strings for one analysis row and stores them on its container. A
        /// null item returns before the container is touched. The container is not null-checked;
        /// the pair method only passes entries taken from the set.
        /// </summary>
        private static void SetRepresentationInformationChargeAnalysen(ChargeAnalysenItem item, ChargeAnalysenDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeAnalysen(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeAnalysen(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeAnalysen(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            // Child rows get field lists only. Tags such as ClearOldMessages or the dirty markers
            // exist only on the main container.
            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stored even when all three strings were empty, so the container always receives the
            // builder's result once a matching item exists.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for picking rows. It follows the same uuid rule as the analysis list: null
        /// collections skip everything, and unmatched containers are left as they were.
        /// </summary>
        private static void SetRepresentationInformationChargeKommissionierungen(IList<ChargeKommissionierungItem> items, DataContainerSet<ChargeKommissionierungDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    // The first item whose Bag $uuid equals the container's UuidValue is used.
                    // Later duplicates with the same uuid are never seen.
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeKommissionierungen(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one picking row. It returns early on a null item, and otherwise
        /// requests the Disabled, Hidden and ReadOnly strings in that order and hands the non-empty
        /// ones to the builder.
        /// </summary>
        private static void SetRepresentationInformationChargeKommissionierungen(ChargeKommissionierungItem item, ChargeKommissionierungDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeKommissionierungen(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeKommissionierungen(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeKommissionierungen(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Each row's container gets its own builder result, because a new builder is created
            // for every call.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for stock movement rows, with the same uuid matching and null handling as
        /// the other child lists.
        /// </summary>
        private static void SetRepresentationInformationChargeLagerbewegungen(IList<ChargeLagerbewegungenItem> items, DataContainerSet<ChargeLagerbewegungenDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    // Matching is by exact uuid string. A container whose UuidValue matches no
                    // item keeps its previous representation information.
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeLagerbewegungen(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one stock movement. The three Get calls each build a fresh list, so
        /// AddGridChildFields runs three times for every row.
        /// </summary>
        private static void SetRepresentationInformationChargeLagerbewegungen(ChargeLagerbewegungenItem item, ChargeLagerbewegungenDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeLagerbewegungen(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeLagerbewegungen(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeLagerbewegungen(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Writes the built information onto the movement container. A null item never reaches
            // this line because of the early return.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step shared by purchase and sales references. The ek flag is only passed
        /// through, so matching is identical for both lists.
        /// </summary>
        private static void SetRepresentationInformationChargeReferenzEkVk(IList<ChargeReferenzenEkVkItem> items, DataContainerSet<ChargeReferenzenEkVkDataContainer> dcSet, bool ek)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        // Passes ek on unchanged. It decides the DTO name and the log label
                        // further down.
                        SetRepresentationInformationChargeReferenzEkVk(item, dc, ek);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one reference row. Apart from ek, it mirrors the other child lists:
        /// an early return on a null item, three mode strings and one builder.
        /// </summary>
        private static void SetRepresentationInformationChargeReferenzEkVk(ChargeReferenzenEkVkItem item, ChargeReferenzenEkVkDataContainer dataContainer, bool ek)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeReferenzEk(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled, ek);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeReferenzEk(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden, ek);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeReferenzEk(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly, ek);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the reference row's information. The same code runs for the EK and VK
            // containers.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for serial number rows. Null collections or unmatched uuids leave
        /// containers unchanged.
        /// </summary>
        private static void SetRepresentationInformationChargeSeriennummern(IList<ChargeSeriennummernItem> items, DataContainerSet<ChargeSeriennummernDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeSeriennummern(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one serial number row. The item is passed down, but the serial
        /// number Check method reads nothing from it.
        /// </summary>
        private static void SetRepresentationInformationChargeSeriennummern(ChargeSeriennummernItem item, ChargeSeriennummernDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeSeriennummern(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeSeriennummern(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeSeriennummern(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Applies the result to the serial number container, even when no field string was
            // added.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for blocking reasons. Items come as ChargeSperrgrundItem, containers as
        /// ChargeSperrgruendeDataContainer, and they are linked only by uuid.
        /// </summary>
        private static void SetRepresentationInformationChargeSperrgruende(IList<ChargeSperrgrundItem> items, DataContainerSet<ChargeSperrgruendeDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeSperrgruende(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one blocking reason. It returns on a null item and otherwise builds
        /// the three field strings.
        /// </summary>
        private static void SetRepresentationInformationChargeSperrgruende(ChargeSperrgrundItem item, ChargeSperrgruendeDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeSperrgruende(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeSperrgruende(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeSperrgruende(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the blocking reason's information on its container.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for special releases, with the same first-match-by-uuid rule.
        /// </summary>
        private static void SetRepresentationInformationChargeSonderfreigaben(IList<ChargeSonderfreigabeItem> items, DataContainerSet<ChargeSonderfreigabenDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeSonderfreigaben(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one special release row.
        /// </summary>
        private static void SetRepresentationInformationChargeSonderfreigaben(ChargeSonderfreigabeItem item, ChargeSonderfreigabenDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeSonderfreigaben(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeSonderfreigaben(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeSonderfreigaben(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the special release row's information on its container.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for shipping units. Each container in the set is compared with every item
        /// until a uuid match is found.
        /// </summary>
        private static void SetRepresentationInformationChargeVersandeinheiten(IList<ChargeVersandeinheitenItem> items, DataContainerSet<ChargeVersandeinheitenDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeVersandeinheiten(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one shipping unit. The field names are fixed, so every matched unit
        /// gets the same lists apart from what AddGridChildFields adds for its container.
        /// </summary>
        private static void SetRepresentationInformationChargeVersandeinheiten(ChargeVersandeinheitenItem item, ChargeVersandeinheitenDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeVersandeinheiten(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeVersandeinheiten(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeVersandeinheiten(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the shipping unit's information on its container.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step shared by goods input and goods output. Matching is by uuid as elsewhere,
        /// and the flag is only forwarded.
        /// </summary>
        private static void SetRepresentationInformationChargeWareneinsatzInOut(IList<WareneinsatzItem> items, DataContainerSet<WareneinsatzInOutDataContainer> dcSet, bool wareneinsatzIn)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    // Single-line form of the same matched-only call used by the other pair
                    // methods.
                    if (item != null) SetRepresentationInformationChargeWareneinsatzInOut(item, dc, wareneinsatzIn);
                }
            }
        }

        /// <summary>
        /// Single-row step for one goods usage row. Unlike the other child lists, it hands on only
        /// the item's WEKeyValue, which the Check method uses solely for the verbose log line.
        /// </summary>
        private static void SetRepresentationInformationChargeWareneinsatzInOut(WareneinsatzItem item, WareneinsatzInOutDataContainer dataContainer, bool wareneinsatzIn)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeWareneinsatzInOut(item.WEKeyValue, dataContainer, RepresentationHelper.FieldRepresentations.Disabled, wareneinsatzIn);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeWareneinsatzInOut(item.WEKeyValue, dataContainer, RepresentationHelper.FieldRepresentations.Hidden, wareneinsatzIn);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeWareneinsatzInOut(item.WEKeyValue, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly, wareneinsatzIn);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the goods usage row's information. In and Out containers go through this same
            // line.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for serial-number goods usage, In or Out. Null collections or unmatched
        /// uuids leave containers unchanged.
        /// </summary>
        private static void SetRepresentationInformationChargeSerienNrWareneinsatzInOut(IList<ChargeSerienNrWareneinsatzItem> items, DataContainerSet<ChargeSerienNrWareneinsatzInOutDataContainer> dcSet, bool wareneinsatzIn)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeSerienNrWareneinsatzInOut(item, dc, wareneinsatzIn);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one serial-number goods usage row. It returns on a null item and
        /// forwards the In/Out flag to choose the DTO name.
        /// </summary>
        private static void SetRepresentationInformationChargeSerienNrWareneinsatzInOut(ChargeSerienNrWareneinsatzItem item, ChargeSerienNrWareneinsatzInOutDataContainer dataContainer, bool wareneinsatzIn)
        {
            if (item == null)
                return;
            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeSerienNrWareneinsatzInOut(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled, wareneinsatzIn);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeSerienNrWareneinsatzInOut(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden, wareneinsatzIn);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeSerienNrWareneinsatzInOut(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly, wareneinsatzIn);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the serial-number goods usage row's information on its container.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for VerpackVOrder rows, using the same uuid match.
        /// </summary>
        private static void SetRepresentationInformationChargeVerpackVOrder(IList<ChargeVerpackungVOrderItem> items, DataContainerSet<ChargeVerpackungVOrderDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeVerpackVOrder(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one VerpackVOrder row.
        /// </summary>
        private static void SetRepresentationInformationChargeVerpackVOrder(ChargeVerpackungVOrderItem item, ChargeVerpackungVOrderDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeVerpackVOrder(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeVerpackVOrder(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeVerpackVOrder(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the VerpackVOrder row's information on its container.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        /// <summary>
        /// Pairing step for VerpackVStatistik rows. It is the last child list processed by the
        /// entry point.
        /// </summary>
        private static void SetRepresentationInformationChargeVerpackVStatistik(IList<ChargeVerpackungVStatistikItem> items, DataContainerSet<ChargeVerpackungVStatistikDataContainer> dcSet)
        {
            if (items != null && dcSet != null)
            {
                foreach (var dc in dcSet)
                {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationChargeVerpackVStatistik(item, dc);
                    }
                }
            }
        }

        /// <summary>
        /// Single-row step for one VerpackVStatistik row.
        /// </summary>
        private static void SetRepresentationInformationChargeVerpackVStatistik(ChargeVerpackungVStatistikItem item, ChargeVerpackungVStatistikDataContainer dataContainer)
        {
            if (item == null)
                return;

            // disabled Felder
            string strFldsDisabled = GetDisabledHiddenReadOnlyFieldsChargeVerpackVStatistik(item, dataContainer, RepresentationHelper.FieldRepresentations.Disabled);
            // hidden Felder
            string strFldsHidden = GetDisabledHiddenReadOnlyFieldsChargeVerpackVStatistik(item, dataContainer, RepresentationHelper.FieldRepresentations.Hidden);
            // readonly Felder
            string strFldsReadOnly = GetDisabledHiddenReadOnlyFieldsChargeVerpackVStatistik(item, dataContainer, RepresentationHelper.FieldRepresentations.ReadOnly);

            var repInfoBuilder = new RepresentationInformationBuilder();
            if (!string.IsNullOrEmpty(strFldsDisabled))
                repInfoBuilder.AddDisabledFields(strFldsDisabled);
            if (!string.IsNullOrEmpty(strFldsHidden))
                repInfoBuilder.AddHiddenFields(strFldsHidden);
            if (!string.IsNullOrEmpty(strFldsReadOnly))
                repInfoBuilder.AddReadOnlyFields(strFldsReadOnly);

            // Stores the VerpackVStatistik row's information on its container.
            dataContainer.SetRepresentationInformation(repInfoBuilder.BuildOnlyIfRequired());
        }

        #region GetDisabledHiddenReadOnlyFields

        /// <summary>
        /// Produces one joined field string for the main container in a given mode. The Check
        /// result is copied into a new list and then joined. An empty dtoChildName is what keeps
        /// the main container's grid fields unprefixed.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsCharge(ChargeMainContainer item,
            ChargeMainDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Verschachtelung nicht einbeziehen -> dtoChildName = String.Empty

            list.AddRange(CheckFieldsRepesentationCharge(item, dc, string.Empty, representationMode));

            // Callers only add the result to the builder when it is neither null nor empty, so a
            // mode with no fields leaves that category unset.
            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one analysis row. The DTO name passed on is Analysen.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeAnalysen(ChargeAnalysenItem item,
            ChargeAnalysenDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "Analysen";
            // For the ReadOnly mode this list can vary from row to row, because the analysis Check
            // method adds the row's user-defined fields.
            list.AddRange(CheckFieldsRepesentationChargeAnalysen(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one picking row.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeKommissionierungen(ChargeKommissionierungItem item,
            ChargeKommissionierungDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            // The DTO name is the singular Kommissionierung, the same spelling as the data
            // container's list property, while the item list uses the plural.
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "Kommissionierung";
            list.AddRange(CheckFieldsRepesentationChargeKommissionierungen(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one stock movement row, under the DTO name Lagerbewegungen.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeLagerbewegungen(ChargeLagerbewegungenItem item,
            ChargeLagerbewegungenDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "Lagerbewegungen";
            list.AddRange(CheckFieldsRepesentationChargeLagerbewegungen(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one reference row. Example: ek true gives dtoChildName
        /// ReferenzenEK, false gives ReferenzenVK, with the capitalised EK/VK suffix.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeReferenzEk(ChargeReferenzenEkVkItem item,
            ChargeReferenzenEkVkDataContainer dc, RepresentationHelper.FieldRepresentations representationMode, bool ek)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = ek ? "ReferenzenEK" : "ReferenzenVK";
            list.AddRange(CheckFieldsRepesentationChargeReferenzEkVk(item, dc, dtoChildName, representationMode, ek));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one serial number row, under the DTO name Seriennummern.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeSeriennummern(ChargeSeriennummernItem item,
            ChargeSeriennummernDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "Seriennummern";
            list.AddRange(CheckFieldsRepesentationChargeSeriennummern(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one blocking reason row, under the DTO name Sperrgruende.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeSperrgruende(ChargeSperrgrundItem item,
            ChargeSperrgruendeDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "Sperrgruende";
            list.AddRange(CheckFieldsRepesentationChargeSperrgruende(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one special release row, under the DTO name Sonderfreigaben.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeSonderfreigaben(ChargeSonderfreigabeItem item,
            ChargeSonderfreigabenDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "Sonderfreigaben";
            list.AddRange(CheckFieldsRepesentationChargeSonderfreigaben(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one shipping unit row, under the DTO name Versandeinheiten.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeVersandeinheiten(ChargeVersandeinheitenItem item,
            ChargeVersandeinheitenDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "Versandeinheiten";
            list.AddRange(CheckFieldsRepesentationChargeVersandeinheiten(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one goods usage row. It takes the key string rather than the
        /// item. Example: wareneinsatzIn true gives dtoChildName WareneinsatzIn.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeWareneinsatzInOut(string weKeyValue,
            WareneinsatzInOutDataContainer dc, RepresentationHelper.FieldRepresentations representationMode, bool wareneinsatzIn)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = wareneinsatzIn ? "WareneinsatzIn" : "WareneinsatzOut";
            list.AddRange(CheckFieldsRepesentationChargeWareneinsatzInOut(weKeyValue, dc, dtoChildName, representationMode, wareneinsatzIn));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one serial-number goods usage row. True gives
        /// SerienNrWareneinsatzIn, false SerienNrWareneinsatzOut.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeSerienNrWareneinsatzInOut(
            ChargeSerienNrWareneinsatzItem item,
            ChargeSerienNrWareneinsatzInOutDataContainer dc, RepresentationHelper.FieldRepresentations representationMode, bool wareneinsatzIn)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = wareneinsatzIn ? "SerienNrWareneinsatzIn" : "SerienNrWareneinsatzOut";
            list.AddRange(CheckFieldsRepesentationChargeSerienNrWareneinsatzInOut(item, dc, dtoChildName, representationMode, wareneinsatzIn));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one VerpackVOrder row, under the DTO name VerpackVOrder.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeVerpackVOrder(ChargeVerpackungVOrderItem item,
            ChargeVerpackungVOrderDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "VerpackVOrder";
            list.AddRange(CheckFieldsRepesentationChargeVerpackVOrder(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }

        /// <summary>
        /// Joined field string for one VerpackVStatistik row, under the DTO name VerpackVStatistik.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsChargeVerpackVStatistik(ChargeVerpackungVStatistikItem item,
            ChargeVerpackungVStatistikDataContainer dc, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // Child DTO Name ist [Datacontainer Rest DTO]
            string dtoChildName = "VerpackVStatistik";
            list.AddRange(CheckFieldsRepesentationChargeVerpackVStatistik(item, dc, dtoChildName, representationMode));

            return HelperFunctions.CreateSeparetedString(list);
        }


        #endregion GetDisabledHiddenReadOnlyFields

        #region CheckFieldsRepesentation

        /// <summary>
        /// Returns the main container's field names for one mode. None returns an empty list at
        /// once and skips AddGridChildFields entirely. Disabled and Hidden add no fixed names, so
        /// only grid and child fields reach their result, and ReadOnly adds twenty fixed header
        /// fields.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationCharge(ChargeMainContainer item, ChargeMainDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            // This early return is the one path on which AddGridChildFields is not called.
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            // A mode other than the three named cases adds no fixed names but still receives grid
            // fields below.
            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                // The names are plain strings, so renaming a DTO property is not caught at compile
                // time here. The charge header's article, batch, expiry, release status and the
                // USER_ fields are all included.
                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("Artikel");
                    list.Add("ArtikelShow");
                    list.Add("AuspraegungID");
                    list.Add("Charge");
                    list.Add("Verfallsdatum");
                    list.Add("abaArtikelCharge");
                    list.Add("Matchcode");
                    list.Add("AuspraegungText");
                    list.Add("abaFreigabeStatus");
                    list.Add("abaFreigabeStatusShow");
                    list.Add("Sonderfreigabe");
                    list.Add("SperrgrundKommentar");
                    list.Add("USER_ErstelltDatum");
                    list.Add("USER_FaBelID");
                    list.Add("USER_Fertigungsmenge");
                    list.Add("USER_Freigabedatum");
                    list.Add("USER_FreigegebenVon");
                    list.Add("FreigegebenVonSecurityDescription");
                    list.Add("USER_Kostenstelle");
                    list.Add("USER_Kostentraeger");
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = String.Empty]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            // The returned list holds the fixed names followed by what AddGridChildFields
            // returned. That helper receives the list built so far, so its result can depend on
            // the mode's fixed names.
            return list;
        }

        /// <summary>
        /// Field names for one analysis row. It follows the same None, Disabled and Hidden rules as
        /// the main container, with twenty fixed names in ReadOnly plus optional user-defined
        /// fields.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeAnalysen(ChargeAnalysenItem item, ChargeAnalysenDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                // The first fourteen names are the visible analysis columns. The six after the
                // blank line are the row's Merkmal and tolerance metadata fields.
                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("AnalysenID");
                    list.Add("MerkmalID");
                    list.Add("Bezeichnung");
                    list.Add("MerkmalGruppe");
                    list.Add("AnalysenReferenz");
                    list.Add("AnalysenReferenzBezeichnung");
                    list.Add("Sollwert");
                    list.Add("Istwert");
                    list.Add("IstwertOperator");
                    list.Add("ToleranzAbsolutMin");
                    list.Add("ToleranzAbsolutMax");
                    list.Add("Bewertung");
                    list.Add("Bemerkungen");
                    list.Add("Datum");

                    list.Add("IstAusserToleranz");
                    list.Add("MerkmalComboboxMode");
                    list.Add("MerkmalComboboxSource");
                    list.Add("MerkmalNks");
                    list.Add("MerkmalNullable");
                    list.Add("MerkmalType");

                    // The user-defined fields are added only when ChargeAnalyseItem reports
                    // support for them. Example: a field whose Field value is X becomes
                    // abaAnalysenMerkmale_X. Of the Check methods, this is the only one whose list
                    // depends on the item's data.
                    if (belnetor.RENROZO.Chargen.ChargeAnalyseItem.SupportsUserFields)
                    {
                        // The item is null-checked, but UserDefinedFields itself must be non-null
                        // for Any() to run.
                        if (item != null && item.UserDefinedFields.Any())
                        {
                            foreach (var field in item.UserDefinedFields)
                            {
                                var dtoField = "abaAnalysenMerkmale" + "_" + field.Field;
                                list.Add(dtoField);
                            }
                        }
                    }

                    // Ends the ReadOnly case, so the user-defined names sit before the grid fields
                    // in the list passed to AddGridChildFields.
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one picking row. ReadOnly names nine fixed fields, ranging from the row
        /// number and recipient data to the base and batch quantities.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeKommissionierungen(ChargeKommissionierungItem item,
            ChargeKommissionierungDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                // MengeBasisEinheit and MengeBasisNks sit next to the quantities, so the unit and
                // decimal places are locked together with them.
                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("RowNumber");
                    list.Add("A0Empfaenger");
                    list.Add("A0Matchcode");
                    list.Add("Belegdatum");
                    list.Add("Belegjahr");
                    list.Add("MengeBasis");
                    list.Add("MengeCharge");
                    list.Add("MengeBasisEinheit");
                    list.Add("MengeBasisNks");

                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one stock movement row. ReadOnly names thirteen fixed fields for the
        /// booking, job, movement type, source and target location, quantity and internal flag.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeLagerbewegungen(ChargeLagerbewegungenItem item,
            ChargeLagerbewegungenDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                // Intern and InternText are both listed, so the flag and its display text are
                // locked together.
                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("BuchungsID");
                    list.Add("JobID");
                    list.Add("LagerjobText");
                    list.Add("Bewegungsart");
                    list.Add("BewegungsartBezeichnung");
                    list.Add("Bewegungsdatum");
                    list.Add("HerkunftsLagerplatz");
                    list.Add("ZielLagerplatz");
                    list.Add("MengeCharge");
                    list.Add("MengeLagerEinheit");
                    list.Add("MengeLagerNks");
                    list.Add("Intern");
                    list.Add("InternText");

                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one reference row. The ek flag affects only the log label here; the EK
        /// and VK lists use the same thirteen ReadOnly names.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeReferenzEkVk(ChargeReferenzenEkVkItem item,
            ChargeReferenzenEkVkDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode, bool ek)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    // Written once per reference row and only on the ReadOnly pass, tagged Einkauf
                    // or Verkauf. Reading item.BelId is safe on this path because the single-row
                    // caller returns early on a null item.
                    TraceLog.Logger.Verbose(string.Format("RepresentationInfo Wareneinsatz {0} => BelID: {1}", ek ? "Einkauf" : "Verkauf", item.BelId));
                    list.Add("BelID");
                    list.Add("BelPosID");
                    list.Add("A0Empfaenger");
                    list.Add("A0Matchcode");
                    list.Add("Belegart");
                    list.Add("Belegdatum");
                    list.Add("Belegjahr");
                    list.Add("Belegnummer");
                    list.Add("BelegnummerFormatiert");
                    list.Add("MengeBasis");
                    list.Add("MengeCharge");
                    list.Add("MengeBasisEinheit");
                    list.Add("MengeBasisNks");
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one serial number row. ReadOnly names six fixed fields, and the other
        /// modes rely on grid fields alone.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeSeriennummern(ChargeSeriennummernItem item,
            ChargeSeriennummernDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("RueckmeldungID");
                    list.Add("BelID");
                    list.Add("Seriennummer");
                    list.Add("Datum");
                    list.Add("FreigabeStatus");
                    list.Add("Bemerkungen");
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one blocking reason row. ReadOnly names eleven fields, including each
        /// person field's SecurityDescription companion.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeSperrgruende(ChargeSperrgrundItem item,
            ChargeSperrgruendeDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("Sperrgrund");
                    list.Add("Bezeichnung");
                    list.Add("IstGesperrt");
                    list.Add("GesperrtDatum");
                    list.Add("GesperrtBearbeiter");
                    list.Add("GesperrtBearbeiterSecurityDescription");
                    list.Add("FreigabeDatum");
                    list.Add("FreigabeBearbeiter");
                    list.Add("FreigabeBearbeiterSecurityDescription");
                    list.Add("Massnahme");
                    list.Add("Kommentar");
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one special release row. ReadOnly names nine fields, including each
        /// person field's SecurityDescription companion.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeSonderfreigaben(ChargeSonderfreigabeItem item,
            ChargeSonderfreigabenDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("Sonderfreigabe");
                    list.Add("Bezeichnung");
                    list.Add("Aktiv");
                    list.Add("FreigabeDatum");
                    list.Add("FreigabeBearbeiter");
                    list.Add("FreigabeBearbeiterSecurityDescription");
                    list.Add("StatusDatum");
                    list.Add("StatusBearbeiter");
                    list.Add("StatusBearbeiterSecurityDescription");
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one shipping unit row. ReadOnly names twenty-two fields, the longest
        /// fixed list among the child rows apart from the goods usage lists.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeVersandeinheiten(ChargeVersandeinheitenItem item,
            ChargeVersandeinheitenDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                // Covers identity, parent unit, location, stock and deletion state, release
                // status, GUID and the quantity fields in both unit and base terms.
                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("Versandeinheit");
                    list.Add("Belegjahr");
                    list.Add("StID");
                    list.Add("PalID");
                    list.Add("VersandeinheitFormatiert");
                    list.Add("VaterVersandeinheitFormatiert");
                    list.Add("Herstellungsdatum");
                    list.Add("LagerplatzID");
                    list.Add("Lagerplatz");
                    list.Add("IstInBestand");
                    list.Add("IstGeloescht");
                    list.Add("Aktiv");
                    list.Add("FreigabeStatus");
                    list.Add("FreigabeDatum");
                    list.Add("Grund");
                    list.Add("GUID");
                    list.Add("Menge");
                    list.Add("Mengeneinheit");
                    list.Add("MengeCharge");
                    list.Add("MengeBasis");
                    list.Add("MengeBasisEinheit");
                    list.Add("MengeBasisNks");


                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one goods usage row. The key string and the In/Out flag are used only in
        /// the verbose log line, and both directions share thirty-five ReadOnly names.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeWareneinsatzInOut(string weKeyValue,
            WareneinsatzInOutDataContainer dc,
                            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode, bool wareneinsatzIn)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    // One verbose line per row on the ReadOnly pass. Disabled and Hidden passes
                    // for the same row log nothing.
                    TraceLog.LogVerbose("RepresentationInfo Wareneinsatz " + (wareneinsatzIn ? "In" : "Out") + " => WEKeyValue: " + weKeyValue);
                    list.Add("ID");
                    list.Add("WareneinsatzID");
                    list.Add("Ebene");
                    list.Add("LevelIndex");
                    list.Add("KeyValueFirstLevel");
                    list.Add("KeyValue");
                    list.Add("Artikelnummer");
                    list.Add("AuspraegungId");
                    list.Add("Matchcode");
                    list.Add("AuspraegungText");
                    list.Add("Basismengeneinheit");
                    list.Add("DezimalstellenBasis");
                    list.Add("Warennummer");
                    list.Add("Charge");
                    list.Add("abaFreigabeStatus");
                    list.Add("abaFreigabeStatusShow");
                    list.Add("Verfallsdatum");
                    list.Add("Menge");
                    // From here, thirteen names repeat the article, batch, quantity and release
                    // fields with the WE prefix, so both sides of each goods usage record are
                    // locked.
                    list.Add("WEKeyValue");
                    list.Add("WEArtikelnummer");
                    list.Add("WEAuspraegungId");
                    list.Add("WEMatchcode");
                    list.Add("WEAuspraegungText");
                    list.Add("WEBasismengeneinheit");
                    list.Add("WEDezimalstellenBasis");
                    list.Add("WEWarennummer");
                    list.Add("WECharge");
                    list.Add("WEabaFreigabeStatus");
                    list.Add("WEabaFreigabeStatusShow");
                    list.Add("WEVerfallsdatum");
                    list.Add("WEMenge");
                    list.Add("Bemerkungen");
                    list.Add("Datum");
                    list.Add("FABelID");
                    list.Add("Timestamp");
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one serial-number goods usage row. ReadOnly names twenty-four fields,
        /// and the item and flag do not change the list.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeSerienNrWareneinsatzInOut(
            ChargeSerienNrWareneinsatzItem item,
            ChargeSerienNrWareneinsatzInOutDataContainer dc,
                            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode, bool wareneinsatzIn)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    // Unlike the plain goods usage log, this line carries no key value, only the
                    // In or Out label.
                    TraceLog.LogVerbose("RepresentationInfo Wareneinsatz SN " + (wareneinsatzIn ? "In" : "Out"));
                    // Names keep their exact casing, for example AuspraegungId and FaBelId here
                    // against AuspraegungID and USER_FaBelID on the main container, because they
                    // are passed on as literal strings.
                    list.Add("ID");
                    list.Add("Artikelnummer");
                    list.Add("AuspraegungId");
                    list.Add("Matchcode");
                    list.Add("Charge");
                    list.Add("Seriennummer");
                    list.Add("WEArtikelnummer");
                    list.Add("WEAuspraegungId");
                    list.Add("WEMatchcode");
                    list.Add("WECharge");
                    list.Add("WESeriennummer");
                    list.Add("Bemerkungen");
                    list.Add("Datum");
                    list.Add("FaBelId");
                    list.Add("Arbeitsplatznummer");
                    list.Add("StatusBearbeiter");
                    list.Add("StatusDatum");
                    list.Add("Source");
                    list.Add("Herkunft");
                    list.Add("abaFreigabeStatus");
                    list.Add("abaFreigabeStatusShow");
                    list.Add("WareneinsatzId");
                    list.Add("MachineId");
                    list.Add("Timestamp");
                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one VerpackVOrder row. ReadOnly names eleven fields, five of which
        /// (OrderNo, MachineNo, Product_Target, Tare and Unit) also appear in the VerpackVStatistik
        /// list.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeVerpackVOrder(ChargeVerpackungVOrderItem item, ChargeVerpackungVOrderDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("OrderNo");
                    list.Add("MachineNo");
                    list.Add("Product_Target");
                    list.Add("Gross");
                    list.Add("Tare");
                    list.Add("Net");
                    list.Add("Dev");
                    list.Add("Unit");
                    list.Add("Zone");
                    list.Add("Zeitpunkt");
                    list.Add("AlibiNr");

                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            return list;
        }

        /// <summary>
        /// Field names for one VerpackVStatistik row. ReadOnly names twenty-five fields, covering
        /// the tolerance bands, their counters and the summary values.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationChargeVerpackVStatistik(ChargeVerpackungVStatistikItem item, ChargeVerpackungVStatistikDataContainer dc,
            string dtoChildName, RepresentationHelper.FieldRepresentations representationMode)
        {
            List<string> list = new List<string>();
            if (representationMode == RepresentationHelper.FieldRepresentations.None)
                return list;

            switch (representationMode)
            {
                case RepresentationHelper.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelper.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelper.FieldRepresentations.ReadOnly:
                    list.Add("OrderNo");
                    list.Add("MachineNo");
                    list.Add("Product_Target");
                    list.Add("Tare");
                    list.Add("Taremode");
                    list.Add("TU2");
                    list.Add("TU1");
                    list.Add("TO1");
                    list.Add("TO2");
                    list.Add("Unit");
                    list.Add("TU1P");
                    list.Add("TU2P");
                    list.Add("TU2Cnt");
                    list.Add("TU1Cnt");
                    list.Add("OKCnt");
                    list.Add("TO1Cnt");
                    list.Add("TO2Cnt");
                    list.Add("TotCnt");
                    list.Add("TotWgt");
                    list.Add("Average");
                    list.Add("Sigma");
                    list.Add("MaxWgt");
                    list.Add("MinWgt");
                    list.Add("Result");
                    list.Add("NVCnt");


                    break;
            }

            // Verschachtelung einbeziehen (Grids und Childs) [dtoChildName = [Datacontainer Rest DTO]]
            list.AddRange(RepresentationHelper.AddGridChildFields(list, dc, dtoChildName));
            // Returns the fixed statistic names followed by whatever AddGridChildFields supplied
            // for this container under VerpackVStatistik.
            return list;
        }

        #endregion CheckFieldsRepesentation
    }
}
