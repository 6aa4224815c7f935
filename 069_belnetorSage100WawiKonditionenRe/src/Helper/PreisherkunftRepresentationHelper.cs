/*
 * Works out which fields of a price-origin entry screen, and of each of its grid rows, are
 * disabled, hidden or read-only, and writes this as representation information onto the matching
 * data containers. SetRepresentationInformation is the entry point: it handles the Erfassung-level
 * container and adds tags for clearing messages and for setting or resetting the dirty state. It
 * then pairs each PreisherkunftCollection container with its item by uuid. For each level and
 * mode, a Check method collects field names, a Get method joins them into one separated string,
 * and the builder receives only the non-empty strings.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Renlarex.Core.Data;
using Renlarex.OfficeLine.Shared;
using Renlarex.Shared.SData;
using Renlarex.Shared.SData.Syndication;

using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.Konditionen.Preisherkunft;
using belnetor.Sage100.Wawi.Konditionen.RealTimeData.DataContainers;

using static belnetor.Sage100.RealTimeData.Helper.RepresentationHelper;

using ConversionHelper = Renlarex.Core.Tools.ConversionHelper;

namespace belnetor.Sage100.Wawi.Konditionen.RealTimeData.Helper {

    public static class PreisherkunftRepresentationHelper {

        #region Fields (3) 

        /// <summary>
        /// Process-wide switches that affect every caller: each one adds Beleg and Position at
        /// Erfassung level, and BetragManuell on each row, to its mode, on top of the rules below.
        /// </summary>
        public static bool TestHiddenFields;
        public static bool TestReadonlyFields;
        public static bool TestDisabledFields;

        #endregion Fields 

        #region Methods (3) 

        #region presentation

        /// <summary>
        /// clearOldMessages, setDirtyTag and resetDirtyTag are tri-state. A null dirty flag leaves
        /// the decision to the matching entry in the Erfassung's bag, while a null clearOldMessages
        /// adds no tag.
        /// </summary>
        public static void SetRepresentationInformation(PreisherkunftErfassung preisherkunft
            , PreisherkunftErfassungDataContainer dataContainer, bool? clearOldMessages
            ,bool? setDirtyTag = null,bool? resetDirtyTag = null) {
            IList<string> tags = new List<string>();
            if (preisherkunft != null) {
                // Bag values only fill parameters the caller left null, so an explicit false from
                // the caller beats a 'SetDirtyTrue' bag entry.
                if(preisherkunft.Bag.ExistParameter("SetDirtyTrue") && 
                    ConversionHelper.ToBoolean(preisherkunft.Bag.ShortValues["SetDirtyTrue"])) {
                    if (setDirtyTag == null) setDirtyTag = true;
                }
                if(preisherkunft.Bag.ExistParameter("SetDirtyFalse") &&
                    ConversionHelper.ToBoolean(preisherkunft.Bag.ShortValues["SetDirtyFalse"])) {
                    if (resetDirtyTag == null) resetDirtyTag = true;
                }
            }

            try {
                string disabledFields = GetDisabledHiddenReadOnlyFieldsPreisherkunftErfassung(
                    preisherkunft, dataContainer, FieldRepresentations.Disabled);
                string hiddenFields = GetDisabledHiddenReadOnlyFieldsPreisherkunftErfassung(
                    preisherkunft, dataContainer, FieldRepresentations.Hidden);
                string readOnlyFields = GetDisabledHiddenReadOnlyFieldsPreisherkunftErfassung(
                    preisherkunft, dataContainer, FieldRepresentations.ReadOnly);

                var rib = new RepresentationInformationBuilder();
                if(!String.IsNullOrEmpty(disabledFields))
                    rib.AddDisabledFields(disabledFields);
                if(!String.IsNullOrEmpty(hiddenFields))
                    rib.AddHiddenFields(hiddenFields);
                if(!String.IsNullOrEmpty(readOnlyFields))
                    rib.AddReadOnlyFields(readOnlyFields);
                if(clearOldMessages != null && clearOldMessages.Value) {
                    tags.Add("ClearOldMessages");
                }
                var isDirty1 = HelperFunctions.GetDataServiceContextTagValue2(dataContainer, "IsDirty");
                var isDirty2 = HelperFunctions.GetDataServiceContextTagValue(dataContainer, "IsDirty");
                // SetDirtyTrue takes precedence: a bag 'SetDirtyTrue' plus a caller's
                // resetDirtyTag true still sends only 'SetDirtyTrue'.
                if(setDirtyTag != null && setDirtyTag.Value) {
                    tags.Add("SetDirtyTrue");
                } else if(resetDirtyTag != null && resetDirtyTag.Value) {
                    tags.Add("SetDirtyFalse");
                }
                if(tags.Any()) {
                    var tagsStr = HelperFunctions.CreateSeparetedString(tags);
                    if(!String.IsNullOrEmpty(tagsStr))
                        rib.AddTags(tagsStr);
                }

                // The Erfassung-level container is updated before the null check, so a null
                // preisherkunft still gets its tags and any test-flag fields, though its rows are
                // skipped.
                dataContainer.SetRepresentationInformation(rib.BuildOnlyIfRequired());
                if(preisherkunft == null) return;

                SetRepresentationInformationPreisherkunft(preisherkunft.PreisherkunftCollection
                    , dataContainer.PreisherkunftCollection, preisherkunft.NurLesen);
            } catch (Exception exc) {
                TraceLog.LogException(exc);
                throw;
            }
        }

        /// <summary>
        /// Pairs rows by the '$uuid' string in each item's bag against the container's UuidValue.
        /// Items without a bag or uuid never match, and a container with no matching item gets no
        /// representation call. With duplicate uuids, the first item in list order is used, and
        /// null lists do nothing.
        /// </summary>
        private static void SetRepresentationInformationPreisherkunft(IList<PreisherkunftItem> items,
          DataContainerSet<PreisherkunftDataContainer> dcSet, bool nurLesen) {
            if(items != null && dcSet != null) {
                foreach(var dc in dcSet) {
                    var item = items.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dc.UuidValue);
                    if(item != null) {
                        SetRepresentationInformationPreisherkunft(item, dc, nurLesen);
                    }
                }
            }
        }

        /// <summary>
        /// Runs the same three-mode build per row, with the Erfassung's NurLesen passed down so
        /// read-only rules can apply to every row.
        /// </summary>
        private static void SetRepresentationInformationPreisherkunft(PreisherkunftItem item
            , PreisherkunftDataContainer dataContainer, bool nurLesen) {
            if(item == null) return;
            var disabledFields
                = GetDisabledHiddenReadOnlyFieldsPreisherkunft(
                    item, dataContainer, FieldRepresentations.Disabled, nurLesen);
            var hiddenFields
                = GetDisabledHiddenReadOnlyFieldsPreisherkunft(
                    item, dataContainer, FieldRepresentations.Hidden, nurLesen);
            var readOnlyFields
                = GetDisabledHiddenReadOnlyFieldsPreisherkunft(
                    item, dataContainer, FieldRepresentations.ReadOnly, nurLesen);
            var rib = new RepresentationInformationBuilder();
            if(!String.IsNullOrEmpty(disabledFields))
                rib.AddDisabledFields(disabledFields);
            if(!String.IsNullOrEmpty(hiddenFields))
                rib.AddHiddenFields(hiddenFields);
            if(!String.IsNullOrEmpty(readOnlyFields))
                rib.AddReadOnlyFields(readOnlyFields);
            dataContainer.SetRepresentationInformation(rib.BuildOnlyIfRequired());
        }
        #endregion

        /// <summary>
        /// Erfassung fields sit at the top level, so an empty child name is passed on to the
        /// grid-child step.
        /// </summary>
        private static string GetDisabledHiddenReadOnlyFieldsPreisherkunftErfassung(PreisherkunftErfassung item
            , PreisherkunftErfassungDataContainer dc, FieldRepresentations representationMode) {
            var fields = new List<string>();
            fields.AddRange(CheckFieldsRepesentationPreisherkunftErfassung(
                item, dc, "", representationMode));
            return HelperFunctions.CreateSeparetedString(fields);
        }

        private static string GetDisabledHiddenReadOnlyFieldsPreisherkunft(PreisherkunftItem item
            , PreisherkunftDataContainer dc
            , FieldRepresentations representationMode, bool nurLesen) {
            var fields = new List<string>();
            // Row fields live under this child collection name, which the grid-child step
            // receives.
            string dtoChildName = "PreisherkunftCollection";
            fields.AddRange(CheckFieldsRepesentationPreisherkunft(item, dc, dtoChildName, 
                representationMode, nurLesen));
            return HelperFunctions.CreateSeparetedString(fields);
        }

        /// <summary>
        /// Collects field names for one mode without removing duplicates: TestHiddenFields plus
        /// MitPosInfo gives Position twice in Hidden mode.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationPreisherkunftErfassung(
            PreisherkunftErfassung item, PreisherkunftErfassungDataContainer dc
            , string dtoChildName, FieldRepresentations representationMode) {
            var fields = new List<string>();
            // None returns before the switch, so neither the mode rules nor the grid-child fields
            // apply.
            if(representationMode == FieldRepresentations.None) return fields;
            switch(representationMode) {
                case FieldRepresentations.Disabled:
                    if(TestDisabledFields) {
                        fields.Add("Beleg");
                        fields.Add("Position");
                    }
                    
                    break;
                case FieldRepresentations.Hidden:
                    if(TestHiddenFields) {
                        fields.Add("Beleg");
                        fields.Add("Position");
                    }

                    // When MitPosInfo is true, Position, Menge and MengeNks are hidden; a null
                    // item hides none of them.
                    bool allShown = item != null && item.MitPosInfo;
                    if(allShown) {
                        fields.Add("Position");
                        fields.Add("Menge");
                        fields.Add("MengeNks");
                    }

                    break;
                case FieldRepresentations.ReadOnly:
                    if(TestReadonlyFields) {
                        fields.Add("Beleg");
                        fields.Add("Position");
                    }
                    break;
            }
            // Whatever AddGridChildFields returns for this list, container and child name is
            // appended to the collected names.
            fields.AddRange(RepresentationHelper.AddGridChildFields(fields, dc, dtoChildName));
            return fields;
        }

        /// <summary>
        /// Row-level counterpart: hidden fields depend on GridPosType, read-only fields depend on
        /// the discount type and on nurLesen, and disabled fields depend only on the test flag.
        /// </summary>
        private static IList<string> CheckFieldsRepesentationPreisherkunft(PreisherkunftItem item
            , PreisherkunftDataContainer dc, string dtoChildName, 
            FieldRepresentations representationMode, bool nurLesen) {
            var fields = new List<string>();
            if(representationMode == FieldRepresentations.None) return fields;
            switch(representationMode) {
                case FieldRepresentations.Disabled:
                    if(TestDisabledFields) {
                        fields.Add("BetragManuell");
                    }

                    break;
                case FieldRepresentations.Hidden:
                    if(TestHiddenFields) {
                        fields.Add("BetragManuell");
                    }
                    // Hidden columns depend on row type; an ArtikelPreis row, for example, hides
                    // Prozentsatz and ProzentsatzManuell but leaves Betrag and BetragManuell
                    // shown. UndefinedPreisherkunft and unlisted types hide nothing extra.
                    if(item != null) {
                        switch(item.GridPosType) {
                            case PreisherkunftPosTypes.ArtikelPreis:
                                fields.Add("Prozentsatz");
                                fields.Add("ProzentsatzManuell");
                                break;
                            case PreisherkunftPosTypes.Absolutrabatt:
                                fields.Add("BetragManuell");
                                fields.Add("Prozentsatz");
                                fields.Add("ProzentsatzManuell");
                                break;
                            // Discount-type rows hide BetragManuell, and also hide Betrag when
                            // their Preisherkunft is TemplateKopftext.
                            case PreisherkunftPosTypes.ArtikelRabattTyp:
                                fields.Add("BetragManuell");
                                switch(item.Preisherkunft) {
                                    case PreisherkunftTyp.TemplateKopftext:
                                        fields.Add("Betrag");
                                        break;
                                }
                                break;
                            // Rows of these two types hide the eight columns below, including
                            // every amount and percentage column.
                            case PreisherkunftPosTypes.TemplateInfoPosition:
                            case PreisherkunftPosTypes.Verkaufsinfo:
                                fields.Add("Ebene");
                                fields.Add("Betrag");
                                fields.Add("BetragManuell");
                                fields.Add("Prozentsatz");
                                fields.Add("ProzentsatzManuell");
                                fields.Add("ME");
                                fields.Add("Abzug");
                                fields.Add("Gesamt");
                                break;
                            case PreisherkunftPosTypes.PosRabatt:
                                fields.Add("BetragManuell");
                                fields.Add("Prozentsatz");
                                fields.Add("ProzentsatzManuell");
                                fields.Add("Abzug");
                                break;
                            case PreisherkunftPosTypes.Nachkomma:
                                fields.Add("BetragManuell");
                                fields.Add("Prozentsatz");
                                fields.Add("ProzentsatzManuell");
                                break;
                            case PreisherkunftPosTypes.UndefinedPreisherkunft:
                                break;
                        }
                    }

                    break;
                case FieldRepresentations.ReadOnly:
                    if(TestReadonlyFields) {
                        fields.Add("BetragManuell");
                    }
                    // A discount-type row gets ProzentsatzManuell read-only only when its
                    // Preisherkunft is LeerProzentPix, VKProzentPix or EKProzentPix; other row
                    // types gain nothing here.
                    if(item != null) {
                        PreisherkunftPosTypes posType = item.GridPosType;
                        switch(posType) {
                            case PreisherkunftPosTypes.ArtikelRabattTyp:
                                PreisherkunftTyp preisherkunft = item.Preisherkunft;
                                switch(preisherkunft) {
                                    case PreisherkunftTyp.LeerProzentPix:
                                    case PreisherkunftTyp.VKProzentPix:
                                    case PreisherkunftTyp.EKProzentPix:
                                        fields.Add("ProzentsatzManuell");
                                        break;
                                }
                                break;
                        }
                    }
                    // NurLesen makes both manual columns read-only on every row regardless of
                    // type, so an ArtikelRabattTyp row of type VKProzentPix lists
                    // ProzentsatzManuell twice.
                    if(nurLesen) {
                        fields.Add("BetragManuell");
                        fields.Add("ProzentsatzManuell");
                    }
                    break;
            }
            // As at Erfassung level, the grid-child result is appended; None mode returns before
            // reaching this.
            fields.AddRange(RepresentationHelper.AddGridChildFields(fields, dc, dtoChildName));
            return fields;
        }

        #endregion Methods 

    }
} //namespace
