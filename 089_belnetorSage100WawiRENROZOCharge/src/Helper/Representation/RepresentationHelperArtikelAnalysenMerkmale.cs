/*
 * Builds representation information for an article's analysis characteristics and hands it to the
 * matching data containers. This covers disabled, hidden and read-only field lists plus control
 * tags. The public entry point handles the main article container first. It then walks the
 * Analysenmerkmale rows, pairing each container row with its item by the "$uuid" bag value, and
 * finally passes the SelectedMerkmalBewertungen rows to
 * RepresentationHelperArtikelAnalysenMerkmaleBewertungen. For each container, the Get*Fields
 * methods ask a CheckFieldsRepesentation* method for one FieldRepresentations mode and join the
 * names with CreateSeparetedString, and only non-empty strings are added to a fresh
 * RepresentationInformationBuilder.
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
    /// Holds only static members, so no state is carried from one call to the next.
    /// </summary>
    public class RepresentationHelperArtikelAnalysenMerkmale
    {

        /// <summary>
        /// Applies representation information to the main article container and then to its child
        /// rows; a null mainArtikelItem returns without touching any container. clearOldMessages,
        /// setDirtyTag and resetDirtyTag end up as tags rather than field lists, and the two dirty
        /// flags can also be filled in from the item's Bag when the caller leaves them null.
        /// </summary>
        public static void SetRepresentationInformation(ArtikelAnalysenMerkmaleMainArtikelDataContainer dataContainer, ArtikelAnalysenMerkmaleMainArtikelItem mainArtikelItem, bool? clearOldMessages, bool? setDirtyTag = null, bool? resetDirtyTag = null)
        {
            if (mainArtikelItem == null)
                return;

            try
            {
                // The Bag flag only fills in a value the caller left null: a null setDirtyTag with
                // the Bag's SetDirtyTrue set becomes true, but an explicit false from the caller
                // stays false. Bag is read here without a null check, so the main item must have
                // one.
                if (mainArtikelItem.Bag.ExistParameter("SetDirtyTrue") && mainArtikelItem.Bag.ShortValues["SetDirtyTrue"].ToBoolean())
                {
                    if (!setDirtyTag.HasValue)
                        setDirtyTag = true;
                }

                if (mainArtikelItem.Bag.ExistParameter("SetDirtyFalse") && mainArtikelItem.Bag.ShortValues["SetDirtyFalse"].ToBoolean())
                {
                    if (!resetDirtyTag.HasValue)
                        resetDirtyTag = true;
                }

                // This list collects tag names (ClearOldMessages, SetDirtyTrue, SetDirtyFalse),
                // which are passed to AddTags below and not to AddHiddenFields.
                IList<string> hiddenFields = new List<string>();

                // Each call runs the same collection for one mode; when a result string is null or
                // empty, nothing is added to the builder for that mode.
                var disabledFieldsMainArtikel = GetDisabledFieldsMainArtikel(mainArtikelItem, dataContainer);
                var hiddenFieldsMainArtikel = GetHiddenFieldsMainArtikel(mainArtikelItem, dataContainer);
                var readOnlyFieldsMainArtikel = GetReadOnlyFieldsMainArtikel(mainArtikelItem, dataContainer);

                var repInfo = new RepresentationInformationBuilder();

                if (!string.IsNullOrEmpty(disabledFieldsMainArtikel))
                    repInfo.AddDisabledFields(disabledFieldsMainArtikel);

                if (!string.IsNullOrEmpty(hiddenFieldsMainArtikel))
                    repInfo.AddHiddenFields(hiddenFieldsMainArtikel);

                if (!string.IsNullOrEmpty(readOnlyFieldsMainArtikel))
                    repInfo.AddReadOnlyFields(readOnlyFieldsMainArtikel);

                // Clear OldMessages
                if (clearOldMessages.HasValue && clearOldMessages.Value)
                {
                    hiddenFields.Add("ClearOldMessages");
                }

                // Set and reset are exclusive: when both end up true, only SetDirtyTrue is
                // emitted. For example, null arguments with both SetDirtyTrue and SetDirtyFalse
                // set in the Bag yield just the SetDirtyTrue tag.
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
                    // The tags are joined into one separated string, the same form the field lists
                    // use.
                    var hfs = hiddenFields.CreateSeparetedString();
                    if (!string.IsNullOrEmpty(hfs))
                        repInfo.AddTags(hfs);
                }

                // The main container gets its information before any child row is processed, so a
                // failure in a child step leaves the main container already updated when the
                // exception is rethrown.
                dataContainer.SetRepresentationInformation(repInfo.BuildOnlyIfRequired());

                // AnalysenMerkmale
                SetRepresentationInformationArtikelAnalysenMerkmale(mainArtikelItem.ArtikelAnalysenMerkmale, dataContainer.Analysenmerkmale);

                // Referenzbewertungen
                var dtoChildName = "SelectedMerkmalBewertungen";
                // Rating rows go to the separate Bewertungen helper instead of through this
                // class's getters.
                RepresentationHelperArtikelAnalysenMerkmaleBewertungen.SetRepresentationInformationArtikelAnalysenMerkmaleSelectedBewertungen(mainArtikelItem.SelectedMerkmalBewertungen, dataContainer.SelectedMerkmalBewertungen, dtoChildName);

            }
            catch (Exception ex)
            {
                // The exception is logged and then rethrown with a bare throw, so the caller still
                // sees the original stack trace.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Does nothing when either the item list or the container set is null. Container rows
        /// drive the loop, so items without a matching row are ignored and rows without a matching
        /// item are left as they are.
        /// </summary>
        private static void SetRepresentationInformationArtikelAnalysenMerkmale(IList<ArtikelAnalysenMerkmaleItem> analysenMerkmale, DataContainerSet<ArtikelAnalysenMerkmaleDataContainer> analysenMerkmaleDataContainer)
        {
            if (analysenMerkmale != null && analysenMerkmaleDataContainer != null)
            {
                foreach (ArtikelAnalysenMerkmaleDataContainer dcPos in analysenMerkmaleDataContainer)
                {
                    // Matching compares the item's Bag "$uuid" string with the row's UuidValue.
                    // Items lacking a Bag or a "$uuid" entry never match, and when uuids repeat
                    // only the first item is used.
                    var analysenMerkmalItem = analysenMerkmale.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dcPos.UuidValue);
                    if (analysenMerkmalItem != null)
                    {
                        SetRepresentationInformationArtikelAnalysenMerkmal(dcPos, analysenMerkmalItem);
                    }
                }
            }
        }

        /// <summary>
        /// Sets representation information for one characteristic row from its disabled, hidden and
        /// read-only field strings; a null item leaves the row untouched.
        /// </summary>
        private static void SetRepresentationInformationArtikelAnalysenMerkmal(ArtikelAnalysenMerkmaleDataContainer dataContainer, ArtikelAnalysenMerkmaleItem analysenMerkmalItem)
        {
            if (analysenMerkmalItem == null)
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
        /// Returns the main article's disabled fields as one separated string. The main-article
        /// getters pass an empty DTO child name, while the row getters pass "Analysenmerkmale".
        /// </summary>
        private static string GetDisabledFieldsMainArtikel(ArtikelAnalysenMerkmaleMainArtikelItem item, ArtikelAnalysenMerkmaleMainArtikelDataContainer dc)
        {
            IList<string> disabledFields = new List<string>();

            var dtoChildName = "";

            disabledFields.AddRange(CheckFieldsRepesentationMainArtikel(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Disabled));

            return disabledFields.CreateSeparetedString();
        }

        /// <summary>
        /// Same as the main-article getter but for one characteristic row, using "Analysenmerkmale"
        /// as the DTO child name.
        /// </summary>
        private static string GetDisabledFieldsAnalysenMerkmal(ArtikelAnalysenMerkmaleItem item, ArtikelAnalysenMerkmaleDataContainer dc)
        {
            IList<string> disabledFields = new List<string>();

            var dtoChildName = "Analysenmerkmale";

            disabledFields.AddRange(CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Disabled));

            return disabledFields.CreateSeparetedString();
        }
        private static string GetHiddenFieldsMainArtikel(ArtikelAnalysenMerkmaleMainArtikelItem item, ArtikelAnalysenMerkmaleMainArtikelDataContainer dc)
        {
            IList<string> hiddenFields = new List<string>();

            var dtoChildName = "";

            hiddenFields.AddRange(CheckFieldsRepesentationMainArtikel(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Hidden));

            return hiddenFields.CreateSeparetedString();
        }

        private static string GetHiddenFieldsAnalysenMerkmal(ArtikelAnalysenMerkmaleItem item, ArtikelAnalysenMerkmaleDataContainer dc)
        {
            IList<string> hiddenFields = new List<string>();

            var dtoChildName = "Analysenmerkmale";

            hiddenFields.AddRange(CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Hidden));

            return hiddenFields.CreateSeparetedString();
        }

        /// <summary>
        /// The three main-article getters differ only in the FieldRepresentations mode they pass.
        /// </summary>
        private static string GetReadOnlyFieldsMainArtikel(ArtikelAnalysenMerkmaleMainArtikelItem item, ArtikelAnalysenMerkmaleMainArtikelDataContainer dc)
        {
            IList<string> readOnlyFields = new List<string>();

            var dtoChildName = "";

            readOnlyFields.AddRange(CheckFieldsRepesentationMainArtikel(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.ReadOnly));

            return readOnlyFields.CreateSeparetedString();
        }
        private static string GetReadOnlyFieldsAnalysenMerkmal(ArtikelAnalysenMerkmaleItem item, ArtikelAnalysenMerkmaleDataContainer dc)
        {
            IList<string> hiddenFields = new List<string>();

            var dtoChildName = "Analysenmerkmale";

            hiddenFields.AddRange(CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.ReadOnly));

            return hiddenFields.CreateSeparetedString();
        }
        /// <summary>
        /// For the main article the mode switch adds no names of its own. For every mode except
        /// None, the result is therefore whatever RepresentationHelperCommon.AddGridChildFields
        /// returns for the container and DTO child name.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationMainArtikel(ArtikelAnalysenMerkmaleMainArtikelItem item, ArtikelAnalysenMerkmaleMainArtikelDataContainer dc, string dtoChildName, RepresentationHelperCommon.FieldRepresentations representationMode)
        {
            IList<string> collectedFields = new List<string>();

            // None returns an empty list before the common helper is consulted.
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

            // The common helper receives the list built so far (still empty at this point), and
            // its result is appended to that list.
            collectedFields.AddRange(RepresentationHelperCommon.AddGridChildFields(collectedFields, dc, dtoChildName));

            return collectedFields;
        }

        /// <summary>
        /// Characteristic rows get their fields only from
        /// RepresentationHelperCommon.CheckFieldsRepesentationAnalysenMerkmal for the requested
        /// mode, and None yields an empty list.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationAnalysenMerkmal(ArtikelAnalysenMerkmaleItem item, ArtikelAnalysenMerkmaleDataContainer dc, string dtoChildName, RepresentationHelperCommon.FieldRepresentations representationMode)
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

            // The final argument is false here, whereas RepresentationHelperChargenAnalysen passes
            // true for its analysis rows.
            collectedFields.AddRange(RepresentationHelperCommon.CheckFieldsRepesentationAnalysenMerkmal(item, dc, dtoChildName, representationMode, false));

            return collectedFields;
        }

    }
}
