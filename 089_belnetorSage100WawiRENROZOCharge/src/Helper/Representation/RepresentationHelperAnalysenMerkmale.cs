using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using Renlarex.Core.Tools;
using Renlarex.Shared.SData;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation
{
    /// <summary>
    /// Builds the representation information for one batch analysis characteristic on the live data
    /// form: which fields are disabled, hidden or read-only, plus optional tags for clearing
    /// messages and the dirty state.
    /// </summary>
    public class RepresentationHelperAnalysenMerkmale
    {
        /// <summary>
        /// A null or false flag adds no tag; clearOldMessages has no default, so callers must pass
        /// it even when they mean "no".
        /// </summary>
        public static void SetRepresentationInformation(AnalysenMerkmaleDataContainer dataContainer, AnalysenMerkmaleItem analysenMerkmal, bool? clearOldMessages, bool? setDirtyTag = null, bool? resetDirtyTag = null)
        {
            // Without an item there is nothing to derive, and the container's representation is
            // left as it was.
            if (analysenMerkmal == null)
                return;

            // Failures are logged and rethrown unchanged, so the caller still sees the original
            // exception and stack.
            try
            {
                #region Parameter abfragen

                // Dirty Parameter abfragen
                //=========================
                if (analysenMerkmal.Bag.ExistParameter("SetDirtyTrue") && Renlarex.Core.Tools.ConversionHelper.ToBoolean(analysenMerkmal.Bag.ShortValues["SetDirtyTrue"]))
                {
                    // A bag flag only fills an argument the caller left null; an explicit true or
                    // false from the caller always wins over the bag.
                    if (!setDirtyTag.HasValue)
                        setDirtyTag = true;
                }

                // Same rule as above: the bag can switch reset on only when the caller gave no
                // value.
                if (analysenMerkmal.Bag.ExistParameter("SetDirtyFalse") && Renlarex.Core.Tools.ConversionHelper.ToBoolean(analysenMerkmal.Bag.ShortValues["SetDirtyFalse"]))
                {
                    if (!resetDirtyTag.HasValue)
                        resetDirtyTag = true;
                }

                #endregion

                // Tags are collected first and joined into one separated string, because the
                // builder takes a single tag string.
                IList<string> tagList = new List<string>();

                // Felder (Feld, Kind-Feld) aus den Feld-Hints und fallspezifsche Felder ermitteln
                string disabledFields = GetDisabledFieldsMainAnalysenMerkmal(analysenMerkmal, dataContainer);
                // Hidden and read-only fields are worked out independently of the disabled ones,
                // so one field may appear in more than one list.
                string hiddenFields = GetHiddenFieldsMainAnalysenMerkmal(analysenMerkmal, dataContainer);
                // All three lists go through the same grid child check and differ only by the
                // representation mode passed in.
                string readOnlyFields = GetReadOnlyFieldsMainAnalysenMerkmal(analysenMerkmal, dataContainer);

                // Empty lists are skipped below, so the builder only receives modes that actually
                // name fields.
                Renlarex.Shared.SData.Syndication.RepresentationInformationBuilder builder = new Renlarex.Shared.SData.Syndication.RepresentationInformationBuilder();

                // Hidden-, Disabled- und ReadOnly-Felder setzen
                if (!String.IsNullOrEmpty(disabledFields))
                    builder.AddDisabledFields(disabledFields);

                if (!String.IsNullOrEmpty(hiddenFields))
                    builder.AddHiddenFields(hiddenFields);

                if (!String.IsNullOrEmpty(readOnlyFields))
                    builder.AddReadOnlyFields(readOnlyFields);

                // A null flag counts as false.
                if (clearOldMessages.HasValue && clearOldMessages.Value)
                {
                    tagList.Add("ClearOldMessages");
                }
                // Set and reset are exclusive: when both are true, only SetDirtyTrue is sent and
                // the reset is dropped.
                if (setDirtyTag.HasValue && setDirtyTag.Value)
                {
                    tagList.Add("SetDirtyTrue");
                }
                else if (resetDirtyTag.HasValue && resetDirtyTag.Value)
                {
                    tagList.Add("SetDirtyFalse");
                }

                // With no tags, AddTags is never called.
                if (tagList.Any())
                {
                    string sTags = HelperFunctions.CreateSeparetedString(tagList);
                    // Guards against the join helper returning an empty string even for a
                    // non-empty list.
                    if (!String.IsNullOrEmpty(sTags))
                        builder.AddTags(sTags);
                }

                // Representation
                // --------------
                dataContainer.SetRepresentationInformation(builder.BuildOnlyIfRequired());
            }
            catch (Exception ex)
            {
                // Logged here before rethrowing, so the failure is traced even if a caller
                // swallows it.
                TraceLog.LogException(ex);
                throw;
            }
        }


        #region Einzelne Felder setzen

        #region Analysen Merkmal

        /// <summary>
        /// Felder des Haupt DTO der Analysen Merkmal ermitteln bzw. setzen
        /// </summary>
        /// <param name="item">Merkmal Item</param>
        /// <param name="dc">Analysen Merkmal DataContainer</param>
        /// <returns>Felder</returns>
        private static string GetDisabledFieldsMainAnalysenMerkmal(AnalysenMerkmaleItem item, AnalysenMerkmaleDataContainer dc)
        {
            // The DTO child name is empty on this main DTO, so only fields of the main object are
            // produced.
            IList<string> fields = new List<string>();

            // Erstelle die Feldnamen einmalig und übergebe von Außen
            string dtoChildName = String.Empty;

            // H-Feld und fallspezifische Felder
            fields.AddRange(CheckFieldsRepesentationMainAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Disabled));

            return HelperFunctions.CreateSeparetedString(fields);
        }

        /// <summary>
        /// Felder des Haupt DTO der Analysen Merkmal ermitteln bzw. setzen
        /// </summary>
        /// <param name="item">Merkmal Item</param>
        /// <param name="dc">Analysen Merkmal DataContainer</param>
        /// <returns>Felder</returns>
        private static string GetHiddenFieldsMainAnalysenMerkmal(AnalysenMerkmaleItem item, AnalysenMerkmaleDataContainer dc)
        {
            IList<string> fields = new List<string>();

            // Erstelle die Feldnamen einmalig und übergebe von Außen 
            string dtoChildName = String.Empty;

            // H-Feld und fallspezifische Felder
            fields.AddRange(CheckFieldsRepesentationMainAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Hidden));

            return HelperFunctions.CreateSeparetedString(fields);
        }

        /// <summary>
        /// Felder des Haupt DTO der Analysen Merkmal ermitteln bzw. setzen
        /// </summary>
        /// <param name="item">Merkmal Item</param>
        /// <param name="dc">Analysen Merkmal DataContainer</param>
        /// <returns>Felder</returns>
        private static string GetReadOnlyFieldsMainAnalysenMerkmal(AnalysenMerkmaleItem item, AnalysenMerkmaleDataContainer dc)
        {
            IList<string> fields = new List<string>();

            // Erstelle die Feldnamen einmalig und übergebe von Außen 
            string dtoChildName = String.Empty;

            // H-Feld und fallspezifische Felder         
            fields.AddRange(CheckFieldsRepesentationMainAnalysenMerkmal(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.ReadOnly));

            return HelperFunctions.CreateSeparetedString(fields);
        }

        /// <summary>
        /// Felder des Main-DTO je nach Darstellungsmodus ermitteln.
        /// </summary>
        /// <param name="item">AnalysenMerkmal Item</param>
        /// <param name="dc">AnalysenMerkmal Data Container</param>
        /// <param name="dtoChildName">Name des DTO Feldes</param>
        /// <param name="representationMode">Modus, der bestimmt welche Felder ermittelt werden</param>
        /// <returns>Liste der einzelnen Felder</returns>
        private static IList<string> CheckFieldsRepesentationMainAnalysenMerkmal(AnalysenMerkmaleItem item, AnalysenMerkmaleDataContainer dc, string dtoChildName, RepresentationHelperCommon.FieldRepresentations representationMode)
        {
            IList<string> fields = new List<string>();


            // nichts zutun.
            if (representationMode == RepresentationHelperCommon.FieldRepresentations.None)
                return fields;

            // No mode adds its own fields here yet; every mode falls through to the shared grid
            // child check below.
            switch (representationMode)
            {
                case RepresentationHelperCommon.FieldRepresentations.Disabled:
                    {
                        break;
                    }
                case RepresentationHelperCommon.FieldRepresentations.Hidden:
                    {
                        break;
                    }
                case RepresentationHelperCommon.FieldRepresentations.ReadOnly:
                    {
                        break;
                    }
            }

            //Grid Felder prüfen und hinzufügen
            fields.AddRange(RepresentationHelperCommon.AddGridChildFields(fields, dc, dtoChildName));

            // Return
            // ------
            return fields;
        }
        #endregion

        #endregion
    }
}
