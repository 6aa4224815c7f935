/*
 * Builds representation information for a batch's analyses and sets it on the matching data
 * containers. This covers disabled, hidden and read-only field lists plus control tags. The main
 * batch container is handled first, then each Analysen row is paired with its item by the "$uuid"
 * bag value. For each container, a Get*Fields method asks a CheckFieldsRepesentation* method for
 * one FieldRepresentations mode and joins the names with CreateSeparetedString, and non-empty
 * results go into a fresh RepresentationInformationBuilder whose output is set on the container.
 * Analysis rows add one rule of their own: in Hidden mode the reference fields are hidden when
 * AnalysenReferenz is "EMPTY" and both analysis ids are zero or null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Data;
using belnetor.Sage100.RealTimeData.Helper;
using Renlarex.Shared.SData.Syndication;
using Renlarex.Core.Tools;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Integration.Logging;
using Renlarex.Shared.SData;


namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation
{
    /// <summary>
    /// Holds only static members and shares no state between calls.
    /// </summary>
    public class RepresentationHelperChargenAnalysen
    {

        /// <summary>
        /// Follows the same flow as the article helper's entry point, but Analysen is the only
        /// child set. A null mainChargeItem returns at once, and the dirty flags fall back to the
        /// item's Bag only when the caller passes null.
        /// </summary>
        public static void SetRepresentationInformation(ChargenAnalysenMainChargeDataContainer dataContainer, ChargenAnalysenMainChargeItem mainChargeItem, bool? clearOldMessages, bool? setDirtyTag = null, bool? resetDirtyTag = null)
        {
            if (mainChargeItem == null)
                return;

            try
            {
                // An explicit true or false from the caller wins over the Bag. The Bag is read
                // without a null check, so the main item must have one.
                if (mainChargeItem.Bag.ExistParameter("SetDirtyTrue") && mainChargeItem.Bag.ShortValues["SetDirtyTrue"].ToBoolean())
                {
                    if (!setDirtyTag.HasValue)
                        setDirtyTag = true;
                }

                if (mainChargeItem.Bag.ExistParameter("SetDirtyFalse") && mainChargeItem.Bag.ShortValues["SetDirtyFalse"].ToBoolean())
                {
                    if (!resetDirtyTag.HasValue)
                        resetDirtyTag = true;
                }

                // Collects tag names for AddTags, not hidden field names.
                IList<string> hiddenFields = new List<string>();

                var disabledFieldsMainCharge = GetDisabledFieldsMainCharge(mainChargeItem, dataContainer);
                var hiddenFieldsMainCharge = GetHiddenFieldsMainCharge(mainChargeItem, dataContainer);
                var readOnlyFieldsMainCharge = GetReadOnlyFieldsMainCharge(mainChargeItem, dataContainer);

                var repInfo = new RepresentationInformationBuilder();

                if (!string.IsNullOrEmpty(disabledFieldsMainCharge))
                    repInfo.AddDisabledFields(disabledFieldsMainCharge);

                if (!string.IsNullOrEmpty(hiddenFieldsMainCharge))
                    repInfo.AddHiddenFields(hiddenFieldsMainCharge);

                if (!string.IsNullOrEmpty(readOnlyFieldsMainCharge))
                    repInfo.AddReadOnlyFields(readOnlyFieldsMainCharge);

                // Clear OldMessages
                if (clearOldMessages.HasValue && clearOldMessages.Value)
                {
                    hiddenFields.Add("ClearOldMessages");
                }

                // When both flags end up true, only SetDirtyTrue is emitted, because the reset
                // check sits in the else branch.
                if (setDirtyTag.HasValue && setDirtyTag.Value)
                {
                    hiddenFields.Add("SetDirtyTrue");
                }
                else
                    if (resetDirtyTag.HasValue && resetDirtyTag.Value)
                    {
                        hiddenFields.Add("SetDirtyFalse");
                    }

                if (hiddenFields.Any())
                {
                    var hfs = hiddenFields.CreateSeparetedString();
                    if (!string.IsNullOrEmpty(hfs))
                        repInfo.AddTags(hfs);
                }

                // The main container is updated before the analysis rows, so an exception from a
                // row step leaves it already set.
                dataContainer.SetRepresentationInformation(repInfo.BuildOnlyIfRequired());

                // Analysen
                SetRepresentationInformationAnalysen(mainChargeItem.Analysen, dataContainer.Analysen);

            }
            catch (Exception ex)
            {
                // The exception is logged and rethrown with a bare throw, which keeps the original
                // stack trace for the caller.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Does nothing when either argument is null. Otherwise container rows drive the loop, and
        /// rows with no matching item are left unchanged.
        /// </summary>
        private static void SetRepresentationInformationAnalysen(IList<ChargenAnalysenItem> analysenMerkmale, DataContainerSet<ChargenAnalysenDataContainer> analysenMerkmaleDataContainer)
        {
            if (analysenMerkmale != null && analysenMerkmaleDataContainer != null)
            {
                // Keine Eintrage
                if (!analysenMerkmale.Any())
                {
                    SetRepresentationInformationAnalyse(null, null);
                }
                else
                {
                    foreach (ChargenAnalysenDataContainer dcPos in analysenMerkmaleDataContainer)
                    {
                        // Pairs a row with the first item whose Bag holds a "$uuid" string equal
                        // to the row's UuidValue; items without a Bag or without that entry are
                        // skipped.
                        var analysenMerkmalItem = analysenMerkmale.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dcPos.UuidValue);
                        if (analysenMerkmalItem != null)
                        {
                            SetRepresentationInformationAnalyse(dcPos, analysenMerkmalItem);
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Returns early when either the item or the row is null, so the getters below always
        /// receive both.
        /// </summary>
        private static void SetRepresentationInformationAnalyse(ChargenAnalysenDataContainer dataContainer, ChargenAnalysenItem analysenMerkmalItem)
        {
            if (analysenMerkmalItem == null)
                return;

            if (dataContainer == null)
                return;

            var disabledFieldsAnalysenMerkmal = GetDisabledFieldsAnalysenMerkmal(analysenMerkmalItem, dataContainer);
            var hiddenFieldsAnalysenMerkmal = GetHiddenFieldsAnalysenMerkmal(analysenMerkmalItem, dataContainer);
            var readOnlyFieldsAnalysenMerkmal = GetReadOnlyFieldsAnalysenMerkmal(analysenMerkmalItem, dataContainer);

            var repInfo = new RepresentationInformationBuilder();

            if (!string.IsNullOrEmpty(disabledFieldsAnalysenMerkmal))
                repInfo.AddDisabledFields(disabledFieldsAnalysenMerkmal);

            if (!string.IsNullOrEmpty(hiddenFieldsAnalysenMerkmal))
                repInfo.AddHiddenFields(hiddenFieldsAnalysenMerkmal);

            if (!string.IsNullOrEmpty(readOnlyFieldsAnalysenMerkmal))
                repInfo.AddReadOnlyFields(readOnlyFieldsAnalysenMerkmal);

            dataContainer.SetRepresentationInformation(repInfo.BuildOnlyIfRequired());
        }

        /// <summary>
        /// The main-batch getters pass an empty DTO child name, while the analysis-row getters pass
        /// "Analysen".
        /// </summary>
        private static string GetDisabledFieldsMainCharge(ChargenAnalysenMainChargeItem item, ChargenAnalysenMainChargeDataContainer dc)
        {
            IList<string> disabledFields = new List<string>();

            var dtoChildName = "";

            disabledFields.AddRange(CheckFieldsRepesentationMainCharge(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Disabled));

            return disabledFields.CreateSeparetedString();
        }

        /// <summary>
        /// Has no null guard on item; the Disabled branch of
        /// CheckFieldsRepesentationAnalysenMerkmal does not read the item's properties.
        /// </summary>
        private static string GetDisabledFieldsAnalysenMerkmal(ChargenAnalysenItem item, ChargenAnalysenDataContainer dc)
        {
            IList<string> disabledFields = new List<string>();

            var dtoChildName = "Analysen";

            disabledFields.AddRange(CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Disabled));

            return disabledFields.CreateSeparetedString();
        }
        private static string GetHiddenFieldsMainCharge(ChargenAnalysenMainChargeItem item, ChargenAnalysenMainChargeDataContainer dc)
        {
            IList<string> hiddenFields = new List<string>();

            var dtoChildName = "";

            hiddenFields.AddRange(CheckFieldsRepesentationMainCharge(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Hidden));

            return hiddenFields.CreateSeparetedString();
        }

        /// <summary>
        /// Returns an empty string for a null item because the Hidden branch of
        /// CheckFieldsRepesentationAnalysenMerkmal reads AnalysenReferenz and both id properties.
        /// </summary>
        private static string GetHiddenFieldsAnalysenMerkmal(ChargenAnalysenItem item, ChargenAnalysenDataContainer dc)
        {
            if (item == null)
                return string.Empty;

            IList<string> hiddenFields = new List<string>();

            var dtoChildName = "Analysen";

            hiddenFields.AddRange(CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Hidden));

            return hiddenFields.CreateSeparetedString();
        }

        /// <summary>
        /// The three main-batch getters differ only in the FieldRepresentations mode they pass.
        /// </summary>
        private static string GetReadOnlyFieldsMainCharge(ChargenAnalysenMainChargeItem item, ChargenAnalysenMainChargeDataContainer dc)
        {
            IList<string> readOnlyFields = new List<string>();

            var dtoChildName = "";

            readOnlyFields.AddRange(CheckFieldsRepesentationMainCharge(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.ReadOnly));

            return readOnlyFields.CreateSeparetedString();
        }
        /// <summary>
        /// Returns an empty string for a null item before the mode-specific collection runs.
        /// </summary>
        private static string GetReadOnlyFieldsAnalysenMerkmal(ChargenAnalysenItem item, ChargenAnalysenDataContainer dc)
        {
            if (item == null)
                return string.Empty;

            IList<string> hiddenFields = new List<string>();

            var dtoChildName = "Analysen";

            hiddenFields.AddRange(CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.ReadOnly));

            return hiddenFields.CreateSeparetedString();
        }
        /// <summary>
        /// The main batch has no mode-specific names. For every mode except None, the result is
        /// what RepresentationHelperCommon.AddGridChildFields returns for the container and DTO
        /// child name, appended to the still-empty list.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationMainCharge(ChargenAnalysenMainChargeItem item, ChargenAnalysenMainChargeDataContainer dc, string dtoChildName, RepresentationHelperCommon.FieldRepresentations representationMode)
        {
            IList<string> collectedFields = new List<string>();

            if (representationMode == RepresentationHelperCommon.FieldRepresentations.None)
                return collectedFields;

            switch (representationMode)
            {
                case RepresentationHelperCommon.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelperCommon.FieldRepresentations.Hidden:
                    break;

                case RepresentationHelperCommon.FieldRepresentations.ReadOnly:
                    break;
            }

            collectedFields.AddRange(RepresentationHelperCommon.AddGridChildFields(collectedFields, dc, dtoChildName));

            return collectedFields;
        }

        /// <summary>
        /// Collects the names for one analysis row and mode: None returns an empty list, Hidden may
        /// add the reference fields, and all other modes rely on the common helper alone.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationAnalysenMerkmal(ChargenAnalysenItem item, ChargenAnalysenDataContainer dc, string dtoChildName, RepresentationHelperCommon.FieldRepresentations representationMode)
        {
            IList<string> collectedFields = new List<string>();

            if (representationMode == RepresentationHelperCommon.FieldRepresentations.None)
                return collectedFields;

            switch (representationMode)
            {
                case RepresentationHelperCommon.FieldRepresentations.Disabled:
                    break;

                case RepresentationHelperCommon.FieldRepresentations.Hidden:

                    // All three conditions must hold. AnalysenReferenz must equal "EMPTY" ignoring
                    // case under the invariant culture, and both ids must be null or 0. For
                    // example, "Empty" with ReferenceAnalysenId null and UrsprungsAnalysenId 0
                    // hides all five fields, while a ReferenceAnalysenId of 7 keeps them visible.
                    // A null AnalysenReferenz never matches.
                    if (string.Equals(item.AnalysenReferenz, "EMPTY", StringComparison.InvariantCultureIgnoreCase) && item.ReferenceAnalysenId.GetValueOrDefault() == 0 && item.UrsprungsAnalysenId.GetValueOrDefault() == 0)
                    {
                        // These five names are added before the common helper's result, so they
                        // come first in the joined hidden string.
                        collectedFields.Add("AnalysenReferenz");
                        collectedFields.Add("AnalysenReferenzBezeichnung");
                        collectedFields.Add("ReferenceAnalysenID");
                        collectedFields.Add("UrsprungsAnalysenID");
                        collectedFields.Add("UrsprungsAnalysenText");
                    }

                    break;

                case RepresentationHelperCommon.FieldRepresentations.ReadOnly:
                    break;
            }

            // The common helper's fields are appended after the row-specific ones; the final
            // argument is true here, while the article helper passes false.
            collectedFields.AddRange(RepresentationHelperCommon.CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, representationMode, true));

            return collectedFields;
        }

    }
}
