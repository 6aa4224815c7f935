/*
 * Builds lists of field names to hide or disable in an editor for analysis characteristics, based
 * on a representation mode, whether actual values are shown, the characteristic's data type and
 * its combo box mode. CheckFieldsRepesentationAnalysenMerkmal is the entry point. For Hidden and
 * Disabled it calls AddAnalysenMerkmalHiddenFields, which can in turn call AddGridChildFields to
 * add copies of the names prefixed with a DTO child name and a container UUID. The methods share
 * no state, and each call builds new lists. Results are not deduplicated, so a name can appear
 * more than once.
 */
using System.Collections.Generic;
using belnetor.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using AnalysenComboboxModes = belnetor.RENROZO.Chargen.ChargenAnalysenEnum.AnalysenComboboxModes;


namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation
{
    /// <summary>
    /// Holds no instance state; the members shown are a nested enum and static methods, so callers
    /// never need an instance.
    /// </summary>
    public class RepresentationHelperCommon
    {
        /// <summary>
        /// Only None and ReadOnly change behaviour without reaching the type-based hiding. None
        /// returns an empty list at once, and ReadOnly yields only the actual-value block.
        /// </summary>
        public enum FieldRepresentations : int
        {
            None = 0,
            Hidden = 1,
            ReadOnly = 2,
            Disabled = 3,
        }

        #region Child-Daten-Container

        /// <summary>
        /// Ergänzt die übergebenen Child-Fields um den für das ChildDto angegebenen Namen und die UUID des Containers
        /// </summary>
        /// <param name="childFields">die auszuweisenden Child-Fields</param>
        /// <param name="dc">der Daten-Container für einen item aus der Liste, der zugehörige UUID wird abgefragt</param>
        /// <param name="dtoChildName">der Name im Server-DTO (Klasse/Feld) für diese COntainer-Liste</param>
        /// <returns>
        /// ergänzte Liste mit Feldnamen im Format "dtoChildName|ContainerUUID|childFieldName"
        /// </returns>
        internal static IList<string> AddGridChildFields(IList<string> childFields, DataContainer dc, string dtoChildName)
        {
            // The result goes into a new list, so the names in childFields are copied with a
            // prefix rather than changed in place.
            var fields = new List<string>();
            // a. Basischecks
            if (string.IsNullOrWhiteSpace(dtoChildName)) return fields;
            // A null container gives an empty list, so AddAnalysenMerkmalHiddenFields then returns
            // only the unprefixed names.
            if (dc == null) return fields;
            // b. Zuordnungs-Teilstring
            string defaultName = dtoChildName + "|" + dc.UuidValue + "|";
            // For example, dtoChildName "Merkmale", a container UUID "abc" and a field
            // "SollwertNum" yield "Merkmale|abc|SollwertNum". An empty childFields gives an empty
            // result.
            childFields.ForEach(f => fields.Add(defaultName + f));
            return fields;
        }

        #endregion

        /// <summary>
        /// Wenn es Analysenmerkmale sind, können jenachdem wie es parameterisiert werden soll,
        /// verschiedene Felder editiert werden. Ausgewertet wird der Datentyp und der ComboBoxModus.
        /// für Analysenmerkmale mit Istwerten werden ProbenQuelle und ProbenPalette hidden gesetzt,
        /// wenn nicht MitProbenQuelle und MitProbenPalette gesetzt sind.
        /// </summary>
        /// <param name="item"></param>
        /// <param name="dc"></param>
        /// <param name="dtoChildName">wenn gesetzt bedeutet dass die Felder hierarchisch mit der bereits
        /// über history features gelieferten PosUuid erweitert werden sollen </param>
        /// <param name="representationMode"></param>
        /// <param name="mitIstwert">soll auch Istwert behandelt werden</param>
        internal static IList<string> CheckFieldsRepesentationAnalysenMerkmal(
            AnalysenMerkmaleBaseItem item,
            AnalysenMerkmaleBaseDataContainer dc,
            string dtoChildName,
            FieldRepresentations representationMode,
            bool mitIstwert)
        {
            IList<string> fields = new List<string>();
            // Returning here skips the actual-value block below as well, so None yields an empty
            // list even when mitIstwert is false.
            if (representationMode == FieldRepresentations.None) return fields;
            switch (representationMode)
            {
                case FieldRepresentations.Disabled:
                    // Only a missing item adds target-value fields here. With an item present,
                    // Disabled leaves the choice to AddAnalysenMerkmalHiddenFields in step 2.
                    if (item == null)
                    {
                        // add all soll-wert fields
                        fields.Add("SollwertNum");
                        fields.Add("SollwertNumBool");
                        fields.Add("SollwertDate");
                        fields.Add("SollwertText");
                        // The same actual-value names are added by step 1 below only when
                        // mitIstwert is false, so the two paths never both add them.
                        if (mitIstwert)
                        {
                            // add all istwert fields
                            fields.Add("IstwertNum");
                            fields.Add("IstwertNumBool");
                            fields.Add("IstwertDate");
                            fields.Add("IstwertText");
                            fields.Add("Istwert");
                            fields.Add("IstwertOperator");
                        }
                    }
                    break;
                case FieldRepresentations.Hidden:
                    // A null item or characteristic adds nothing here. Sample fields are hidden
                    // only when the characteristic does not enable them.
                    if (mitIstwert && item?.AnalysenMerkmal != null)
                    {
                        if (!item.AnalysenMerkmal.MitProbenPalette) fields.Add("ProbenPalette");
                        if (!item.AnalysenMerkmal.MitProbenQuelle) fields.Add("ProbenQuelle");
                    }

                    break;
                // ReadOnly adds nothing in the switch and is excluded from step 2, so its result
                // is the step 1 list alone, or empty when mitIstwert is true.
                case FieldRepresentations.ReadOnly:
                    break;
            }

            // 1. Istwert
            if (!mitIstwert)
            {
                // Without actual values, every actual-value and sample field is listed for every
                // mode except None.
                fields.Add("IstwertNum");
                fields.Add("IstwertNumBool");
                fields.Add("IstwertDate");
                fields.Add("IstwertText");
                fields.Add("Istwert");
                fields.Add("IstwertOperator");
                fields.Add("ProbenPalette");
                fields.Add("ProbenQuelle");
            }

            // 2. Wenn nicht visible dann auch die Child Items auf Wunsch hidden setzen
            if (representationMode == FieldRepresentations.Hidden ||
                representationMode == FieldRepresentations.Disabled)
            {
                // The combined list may repeat names. For example, Hidden with mitIstwert false on
                // a Logisch characteristic lists "IstwertNum" from step 1 and again from the
                // non-numeric block.
                fields.AddRange(AddAnalysenMerkmalHiddenFields(item, dc, dtoChildName));
            }

            return fields;
        }

        /// <summary>
        /// Ermittelt aufgrund der Merkmalsdefinition und Einstellungen im Analysen-Merkmal selber welche Felder auszulassen sind
        /// </summary>
        internal static IList<string> AddAnalysenMerkmalHiddenFields(AnalysenMerkmaleBaseItem item,
            AnalysenMerkmaleBaseDataContainer dc, string dtoChildName)
        {
            // a. Allgemeine Variablen
            IList<string> listResult = new List<string>();
            // When Type has a value, exactly one flag becomes true. When item, AnalysenMerkmal or
            // Type is null, all four stay false, and the blocks below then hide every typed field.
            bool kRec = false, kMem = false, kNum = false, kBool = false;

            // b. Prüfungen welcher Datentyp (Basisdefinition)
            if (item?.AnalysenMerkmal?.Type != null)
            {
                switch (item.AnalysenMerkmal.Type.Value)
                {
                    case UserDefinedFieldTypEnum.Datum:
                        kRec = true;
                        break;
                    case UserDefinedFieldTypEnum.Memo:
                        kMem = true;
                        break;
                    case UserDefinedFieldTypEnum.Logisch:
                        kBool = true;
                        break;
                    // Every type value other than Datum, Memo and Logisch is treated as numeric,
                    // so its numeric fields stay visible.
                    default:
                        kNum = true;
                        break;
                }
            }

            // c. Evtl. sollt Operator ausgeblendet werden?
            IList<string> fields = new List<string>();
            // This is reached only when no type is known. The non-numeric block below then adds
            // "IstwertOperator" a second time.
            if (!kNum && !kBool && !kRec && !kMem)
            {
                fields.Add("IstwertOperator");
            }

            // Feldnamenkonstruktion allgemein
            if (!kNum)
            {
                // Each of these blocks hides all fields of a type that does not apply. With a
                // known type, three of the four blocks run. For Logisch they add 13 + 12 + 12 = 37
                // names.
                fields.Add("SollwertNum");
                fields.Add("ToleranzAbsolutMinNum");
                fields.Add("ToleranzAbsolutMaxNum");
                fields.Add("SollwertNum_Cbo1");
                fields.Add("ToleranzAbsolutMinNum_Cbo1");
                fields.Add("ToleranzAbsolutMaxNum_Cbo1");
                fields.Add("SollwertNum_Cbo2");
                fields.Add("ToleranzAbsolutMinNum_Cbo2");
                fields.Add("ToleranzAbsolutMaxNum_Cbo2");
                // Listing the operator here hides it for Datum, Memo and Logisch. It stays visible
                // only for numeric characteristics.
                fields.Add("IstwertOperator");
                fields.Add("IstwertNum");
                fields.Add("IstwertNum_Cbo1");
                fields.Add("IstwertNum_Cbo2");
            }

            if (!kBool)
            {
                // The boolean variants use the NumBool suffix and are hidden for every type except
                // Logisch.
                fields.Add("SollwertNumBool");
                fields.Add("ToleranzAbsolutMinNumBool");
                fields.Add("ToleranzAbsolutMaxNumBool");
                fields.Add("SollwertNumBool_Cbo1");
                fields.Add("ToleranzAbsolutMinNumBool_Cbo1");
                fields.Add("ToleranzAbsolutMaxNumBool_Cbo1");
                fields.Add("SollwertNumBool_Cbo2");
                fields.Add("ToleranzAbsolutMinNumBool_Cbo2");
                fields.Add("ToleranzAbsolutMaxNumBool_Cbo2");
                fields.Add("IstwertNumBool");
                fields.Add("IstwertNumBool_Cbo1");
                fields.Add("IstwertNumBool_Cbo2");
            }

            if (!kRec)
            {
                // Date fields stay visible only when the flag set for Datum is true.
                fields.Add("SollwertDate");
                fields.Add("ToleranzAbsolutMinDate");
                fields.Add("ToleranzAbsolutMaxDate");
                fields.Add("SollwertDate_Cbo1");
                fields.Add("ToleranzAbsolutMinDate_Cbo1");
                fields.Add("ToleranzAbsolutMaxDate_Cbo1");
                fields.Add("SollwertDate_Cbo2");
                fields.Add("ToleranzAbsolutMinDate_Cbo2");
                fields.Add("ToleranzAbsolutMaxDate_Cbo2");
                fields.Add("IstwertDate");
                fields.Add("IstwertDate_Cbo1");
                fields.Add("IstwertDate_Cbo2");
            }

            if (!kMem)
            {
                // Text fields stay visible only for Memo characteristics.
                fields.Add("SollwertText");
                fields.Add("ToleranzAbsolutMinText");
                fields.Add("ToleranzAbsolutMaxText");
                fields.Add("SollwertText_Cbo1");
                fields.Add("ToleranzAbsolutMinText_Cbo1");
                fields.Add("ToleranzAbsolutMaxText_Cbo1");
                fields.Add("SollwertText_Cbo2");
                fields.Add("ToleranzAbsolutMinText_Cbo2");
                fields.Add("ToleranzAbsolutMaxText_Cbo2");
                fields.Add("IstwertText");
                fields.Add("IstwertText_Cbo1");
                fields.Add("IstwertText_Cbo2");
            }

            // Check Combo-Box-Modus, Wert 0 ist Standard-Text-Feld, Wert 1-2 dann eben Combo-Box-Definition
            // hier ist gleich noch eine Prüfung für die hidden FIelder des jeweiligen Datentypes 
            // - wird diese benötigt sind sie nicht hidden
            if (item?.AnalysenMerkmal?.Type != null && item.AnalysenMerkmal.ComboBoxMode != null &&
                item.AnalysenMerkmal.ComboBoxMode.Value > 0)
            {
                // Custom hides the plain and _Cbo2 fields of the active type, leaving only the
                // _Cbo1 fields editable. For Logisch with Custom, 8 names are added to the 37
                // above, giving 45. SollwertNumBool_Cbo1, both NumBool_Cbo1 tolerances and
                // IstwertNumBool_Cbo1 remain.
                if (item.AnalysenMerkmal.ComboBoxMode.Value == AnalysenComboboxModes.Custom)
                {
                    // Because exactly one flag is true when a type exists, only one of these four
                    // blocks runs.
                    if (kNum)
                    {
                        fields.Add("SollwertNum");
                        fields.Add("ToleranzAbsolutMinNum");
                        fields.Add("ToleranzAbsolutMaxNum");
                        fields.Add("SollwertNum_Cbo2");
                        fields.Add("ToleranzAbsolutMinNum_Cbo2");
                        fields.Add("ToleranzAbsolutMaxNum_Cbo2");
                        fields.Add("IstwertNum");
                        fields.Add("IstwertNum_Cbo2");
                    }
                    if (kBool)
                    {
                        fields.Add("SollwertNumBool");
                        fields.Add("ToleranzAbsolutMinNumBool");
                        fields.Add("ToleranzAbsolutMaxNumBool");
                        fields.Add("SollwertNumBool_Cbo2");
                        fields.Add("ToleranzAbsolutMinNumBool_Cbo2");
                        fields.Add("ToleranzAbsolutMaxNumBool_Cbo2");
                        fields.Add("IstwertNumBool");
                        fields.Add("IstwertNumBool_Cbo2");
                    }
                    if (kRec)
                    {
                        fields.Add("SollwertDate");
                        fields.Add("ToleranzAbsolutMinDate");
                        fields.Add("ToleranzAbsolutMaxDate");
                        fields.Add("SollwertDate_Cbo2");
                        fields.Add("ToleranzAbsolutMinDate_Cbo2");
                        fields.Add("ToleranzAbsolutMaxDate_Cbo2");
                        fields.Add("IstwertDate");
                        fields.Add("IstwertDate_Cbo2");
                    }
                    if (kMem)
                    {
                        fields.Add("SollwertText");
                        fields.Add("ToleranzAbsolutMinText");
                        fields.Add("ToleranzAbsolutMaxText");
                        fields.Add("SollwertText_Cbo2");
                        fields.Add("ToleranzAbsolutMinText_Cbo2");
                        fields.Add("ToleranzAbsolutMaxText_Cbo2");
                        fields.Add("IstwertText");
                        fields.Add("IstwertText_Cbo2");
                    }
                }
                else
                {
                    // Any other mode above zero hides the plain and _Cbo1 fields of the active
                    // type, so the _Cbo2 fields remain visible.
                    if (kNum)
                    {
                        fields.Add("SollwertNum");
                        fields.Add("ToleranzAbsolutMinNum");
                        fields.Add("ToleranzAbsolutMaxNum");
                        fields.Add("SollwertNum_Cbo1");
                        fields.Add("ToleranzAbsolutMinNum_Cbo1");
                        fields.Add("ToleranzAbsolutMaxNum_Cbo1");
                        fields.Add("IstwertNum");
                        fields.Add("IstwertNum_Cbo1");
                    }
                    if (kBool)
                    {
                        fields.Add("SollwertNumBool");
                        fields.Add("ToleranzAbsolutMinNumBool");
                        fields.Add("ToleranzAbsolutMaxNumBool");
                        fields.Add("SollwertNumBool_Cbo1");
                        fields.Add("ToleranzAbsolutMinNumBool_Cbo1");
                        fields.Add("ToleranzAbsolutMaxNumBool_Cbo1");
                        fields.Add("IstwertNumBool");
                        fields.Add("IstwertNumBool_Cbo1");
                    }
                    if (kRec)
                    {
                        fields.Add("SollwertDate");
                        fields.Add("ToleranzAbsolutMinDate");
                        fields.Add("ToleranzAbsolutMaxDate");
                        fields.Add("SollwertDate_Cbo1");
                        fields.Add("ToleranzAbsolutMinDate_Cbo1");
                        fields.Add("ToleranzAbsolutMaxDate_Cbo1");
                        fields.Add("IstwertDate");
                        fields.Add("IstwertDate_Cbo1");
                    }
                    if (kMem)
                    {
                        fields.Add("SollwertText");
                        fields.Add("ToleranzAbsolutMinText");
                        fields.Add("ToleranzAbsolutMaxText");
                        fields.Add("SollwertText_Cbo1");
                        fields.Add("ToleranzAbsolutMinText_Cbo1");
                        fields.Add("ToleranzAbsolutMaxText_Cbo1");
                        fields.Add("IstwertText");
                        fields.Add("IstwertText_Cbo1");
                    }
                }
            }
            else
            {
                // With no combo box mode, both combo variants of the active type are hidden and
                // the plain field remains. When item or type is missing, all four blocks run, and
                // they repeat _Cbo names already added above.
                if (kNum || item == null || item.AnalysenMerkmal?.Type == null)
                {
                    {
                        fields.Add("SollwertNum_Cbo1");
                        fields.Add("ToleranzAbsolutMinNum_Cbo1");
                        fields.Add("ToleranzAbsolutMaxNum_Cbo1");
                        fields.Add("SollwertNum_Cbo2");
                        fields.Add("ToleranzAbsolutMinNum_Cbo2");
                        fields.Add("ToleranzAbsolutMaxNum_Cbo2");
                        fields.Add("IstwertNum_Cbo1");
                        fields.Add("IstwertNum_Cbo2");
                    }
                }
                // A null item or type makes each of these conditions true regardless of the flags,
                // so all combo fields are listed.
                if (kBool || item == null || item.AnalysenMerkmal?.Type == null)
                {
                    {
                        fields.Add("SollwertNumBool_Cbo1");
                        fields.Add("ToleranzAbsolutMinNumBool_Cbo1");
                        fields.Add("ToleranzAbsolutMaxNumBool_Cbo1");
                        fields.Add("SollwertNumBool_Cbo2");
                        fields.Add("ToleranzAbsolutMinNumBool_Cbo2");
                        fields.Add("ToleranzAbsolutMaxNumBool_Cbo2");
                        fields.Add("IstwertNumBool_Cbo1");
                        fields.Add("IstwertNumBool_Cbo2");
                    }
                }
                if (kRec || item == null || item.AnalysenMerkmal?.Type == null)
                {
                    {
                        fields.Add("SollwertDate_Cbo1");
                        fields.Add("ToleranzAbsolutMinDate_Cbo1");
                        fields.Add("ToleranzAbsolutMaxDate_Cbo1");
                        fields.Add("SollwertDate_Cbo2");
                        fields.Add("ToleranzAbsolutMinDate_Cbo2");
                        fields.Add("ToleranzAbsolutMaxDate_Cbo2");
                        fields.Add("IstwertDate_Cbo1");
                        fields.Add("IstwertDate_Cbo2");
                    }
                }
                if (kMem || item == null || item.AnalysenMerkmal?.Type == null)
                {
                    {
                        fields.Add("SollwertText_Cbo1");
                        fields.Add("ToleranzAbsolutMinText_Cbo1");
                        fields.Add("ToleranzAbsolutMaxText_Cbo1");
                        fields.Add("SollwertText_Cbo2");
                        fields.Add("ToleranzAbsolutMinText_Cbo2");
                        fields.Add("ToleranzAbsolutMaxText_Cbo2");
                        fields.Add("IstwertText_Cbo1");
                        fields.Add("IstwertText_Cbo2");
                    }
                }
            }

            // Add to overall list...
            listResult.AddRange(fields);

            // 3. Child-Felder (bei dtoChildName != null)
            // Den kann man einfach erweitern mit den Pos-Uuid-Infos
            if (string.IsNullOrWhiteSpace(dtoChildName)) return listResult;
            // The prefixed copies are added alongside the plain names rather than replacing them,
            // so the caller receives both forms. A null dc adds nothing here.
            listResult.AddRange(AddGridChildFields(fields, dc, dtoChildName));
            // The returned list may contain duplicates from overlapping blocks. Callers that need
            // unique names must filter them.
            return listResult;
        }
    }
}
