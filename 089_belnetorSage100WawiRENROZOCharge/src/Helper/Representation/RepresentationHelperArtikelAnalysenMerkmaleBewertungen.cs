/*
 * Works out which fields of each article-analysis-characteristic rating row are disabled, hidden
 * or read-only, and stores the result as representation information on that row's data container.
 * The entry method pairs each container with its item through the "$uuid" bag value. Each matched
 * row then runs three getters, which share one mode check. That check always collects grid child
 * fields; for Hidden and Disabled it also adds the value fields that do not fit the
 * characteristic's type and combo-box mode. Each field list is joined into a separated string and
 * handed to a RepresentationInformationBuilder.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.RealTimeData.Helper;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.DataContainers;
using belnetor.Shared.Data;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.Shared.SData;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.RTD.Helper.Representation
{
    public class RepresentationHelperArtikelAnalysenMerkmaleBewertungen
    {
        /// <summary>
        /// Liste der Positionen bearbeiten
        /// </summary>
        /// <param name="bewertungen">Artikel-Analysen-Bewertungen Liste</param>
        /// <param name="bewertungenDataContainer">Artikel-Analysen-Bewertung Data Container</param>
        ///<param name="dtoChildName">Name des DTO Feldes</param>
        internal static void SetRepresentationInformationArtikelAnalysenMerkmaleSelectedBewertungen(IList<ArtikelAnalysenMerkmaleBewertungItem> bewertungen, DataContainerSet<ArtikelAnalysenMerkmaleBewertungDataContainer> bewertungenDataContainer,  string dtoChildName)
        {
            // When either argument is null nothing is set. Containers without a matching item are
            // skipped, and this method leaves their representation information untouched.
            if (bewertungen != null && bewertungenDataContainer != null)
            {
                foreach (ArtikelAnalysenMerkmaleBewertungDataContainer dcPos in bewertungenDataContainer)
                {
                    // Matches the "$uuid" bag string against the container's UuidValue. Items
                    // without a bag or without that parameter never match, and if several items
                    // share a uuid only the first one is used.
                    ArtikelAnalysenMerkmaleBewertungItem item = bewertungen.FirstOrDefault(p => p.Bag != null && p.Bag.ExistParameter("$uuid") && p.Bag.StringValues["$uuid"] == dcPos.UuidValue);
                    if (item != null)
                    {
                        SetRepresentationInformationArtikelAnalysenMerkmalBewertung(dcPos, item, dtoChildName);
                    }
                }
            }
        }

        /// <summary>
        /// Eine Position des Artikel-Analysen-Merkmal setzen
        /// </summary>
        /// <param name="dataContainer">Artikel-Analysen-Bewertung Data Container</param>
        /// <param name="bewertungItem">Artikel-Analysen-Bewertung Item</param>
        ///<param name="dtoChildName">Name des DTO Feldes</param>
        private static void SetRepresentationInformationArtikelAnalysenMerkmalBewertung(ArtikelAnalysenMerkmaleBewertungDataContainer dataContainer, ArtikelAnalysenMerkmaleBewertungItem bewertungItem, string dtoChildName)
        {
            // Felder (Feld, Kind-Feld) aus den Feld-Hints und fallspezifsche Felder ermitteln
            string disabledFields = GetDisabledFieldsMerkmalBewertung(bewertungItem, dataContainer, dtoChildName);
            string hiddenFields = GetHiddenFieldsMerkmalBewertung(bewertungItem, dataContainer, dtoChildName);
            string readOnlyFields = GetReadOnlyFieldsMerkmalBewertung(bewertungItem, dataContainer, dtoChildName);

            // Each of the three strings is added only when non-empty, so a mode that yields no
            // fields contributes nothing to the builder.
            Renlarex.Shared.SData.Syndication.RepresentationInformationBuilder builder = new Renlarex.Shared.SData.Syndication.RepresentationInformationBuilder();

            //Hidden-, Disabled- und ReadOnly-Felder setzen
            if (!String.IsNullOrEmpty(disabledFields))
                builder.AddDisabledFields(disabledFields);

            if (!String.IsNullOrEmpty(hiddenFields))
                builder.AddHiddenFields(hiddenFields);

            if (!String.IsNullOrEmpty(readOnlyFields))
                builder.AddReadOnlyFields(readOnlyFields);

            // The result of BuildOnlyIfRequired is stored on the container even when no field list
            // was added to the builder.
            dataContainer.SetRepresentationInformation(builder.BuildOnlyIfRequired());
        }

        #region Artikel-Analysen-Merkmal-Bewertung
        /// <summary>
        /// Felder Artikel-Analysen-Merkmal Bewertung DTO ermitteln bzw. setzen
        /// </summary>
        /// <param name="item">Definition Item</param>
        /// <param name="dc">Definition Data Container</param>
        ///<param name="dtoChildName">Name des DTO Feldes</param>
        /// <returns>Felder</returns>
        private static string GetDisabledFieldsMerkmalBewertung(ArtikelAnalysenMerkmaleBewertungItem item, ArtikelAnalysenMerkmaleBewertungDataContainer dc, string dtoChildName)
        {
            // Collects the Disabled-mode fields and joins them into one separated string for the
            // builder.
            IList<string> fields = new List<string>();

            //H-Felder und fallspezifische Felder           
            fields.AddRange(CheckFieldsRepesentationMerkmalBewertung(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Disabled));

            return HelperFunctions.CreateSeparetedString(fields);
        }

        /// <summary>
        /// Felder Artikel-Analysen-Merkmal Bewertung DTO ermitteln bzw. setzen
        /// </summary>
        /// <param name="item">Definition Item</param>
        /// <param name="dc">Definition Data Container</param>
        ///<param name="dtoChildName">Name des DTO Feldes</param>
        /// <returns>Felder</returns>
        private static string GetHiddenFieldsMerkmalBewertung(ArtikelAnalysenMerkmaleBewertungItem item, ArtikelAnalysenMerkmaleBewertungDataContainer dc, string dtoChildName)
        {
            // Hidden mode gets exactly the same type- and combo-dependent fields as Disabled mode,
            // because the mode check handles both modes alike.
            IList<string> fields = new List<string>();

            //H-Felder und fallspezifische Felder           
            fields.AddRange(CheckFieldsRepesentationMerkmalBewertung(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.Hidden));

            return HelperFunctions.CreateSeparetedString(fields);
        }

        /// <summary>
        /// Felder Artikel-Analysen-Merkmal Bewertung DTO ermitteln bzw. setzen
        /// </summary>
        /// <param name="item">Definition Item</param>
        /// <param name="dc">Definition Data Container</param>
        ///<param name="dtoChildName">Name des DTO Feldes</param>
        /// <returns>Felder</returns>
        private static string GetReadOnlyFieldsMerkmalBewertung(ArtikelAnalysenMerkmaleBewertungItem item, ArtikelAnalysenMerkmaleBewertungDataContainer dc, string dtoChildName)
        {
            // ReadOnly mode skips the type-dependent fields, so only the grid child fields can end
            // up here.
            IList<string> fields = new List<string>();

            //H-Felder und fallspezifische Felder           
            fields.AddRange(CheckFieldsRepesentationMerkmalBewertung(item, dc, dtoChildName, RepresentationHelperCommon.FieldRepresentations.ReadOnly));

            return HelperFunctions.CreateSeparetedString(fields);
        }

        /// <summary>
        /// Felder der Artikel-Analysen-Merkmal Bewertung je nach Darstellungsmodus ermitteln.
        /// </summary>
        /// <param name="item">Definition Item</param>
        /// <param name="dc">Definition Data Container</param>
        /// <param name="dtoChildName">Name des DTO Feldes</param>
        ///<param name="representationMode">Modus, der bestimmt welche Felder ermittelt werden</param>
        /// <returns>Liste der einzelnen Felder</returns>
        private static IList<string> CheckFieldsRepesentationMerkmalBewertung(ArtikelAnalysenMerkmaleBewertungItem item, ArtikelAnalysenMerkmaleBewertungDataContainer dc, string dtoChildName, RepresentationHelperCommon.FieldRepresentations representationMode)
        {
            IList<string> fields = new List<string>();

            // nichts zu tun.
            if (representationMode == RepresentationHelperCommon.FieldRepresentations.None)
                return fields;

            // None of the cases adds a field. The mode only matters for the None early return
            // above and for the Hidden/Disabled check below.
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

            // fields is still empty at this point, so AddGridChildFields gets an empty list
            // together with the container and child name. Its result is the only content for
            // ReadOnly mode.
            fields.AddRange(RepresentationHelperCommon.AddGridChildFields(fields, dc, dtoChildName));

            //Zusätzliche Prüfungen für den Hidden- oder den Disabled-Mode
            if (representationMode == RepresentationHelperCommon.FieldRepresentations.Hidden || representationMode == RepresentationHelperCommon.FieldRepresentations.Disabled)
            {
                fields.AddRange(AddMerkmalBewertungHiddenFields(item, dc, dtoChildName));
            }

            // Return
            // ------
            return fields;
        }

        /// <summary>
        /// Versteckte Felder der Artikel-Analysen-Merkmal Bewertung ermitteln bzw. setzen
        /// </summary>
        /// <param name="item">Definition Item</param>
        /// <param name="dc">Definition Data Container</param>
        /// <param name="dtoChildName">Name des DTO Feldes</param>
        /// <returns>Versteckte Felder</returns>
        private static IList<string> AddMerkmalBewertungHiddenFields(ArtikelAnalysenMerkmaleBewertungItem item, ArtikelAnalysenMerkmaleBewertungDataContainer dc, string dtoChildName)
        {
            IList<string> fields = new List<string>();
            // When the characteristic has a Type, exactly one of the three flags is set. When the
            // item, its AnalysenMerkmal or the Type is missing, all three stay false, and the code
            // below then hides every value field of every variant plus Operator.
            bool typNotFound = false;
            bool typNumeric = false;
            bool typDate = false;

            if (item != null && item.AnalysenMerkmal != null && item.AnalysenMerkmal.Type.HasValue)
            {
                switch (item.AnalysenMerkmal.Type.Value)
                {
                    case UserDefinedFieldTypEnum.UF_Feldtyp_Datum:
                        typDate = true;
                        break;
                    case UserDefinedFieldTypEnum.UF_Feldtyp_FP:
                        typNumeric = true;
                        break;
                    // Any type other than date or floating point counts as typNotFound, which is
                    // the only case that leaves the WertText fields visible.
                    default:
                        typNotFound = true;
                        break;
                }
            }

            IList<string> dtoList = new List<string>();

            //Felder je nach (Feld-)Typ füllen.
            if (!typNotFound && !typDate && !typNumeric)
            {
                // Both branches add Operator, so Operator is hidden whenever typNumeric is false.
                // It is added once more further down, and the Distinct call removes the
                // duplicates.
                dtoList.Add("Operator");
            }
            else if (!typNumeric)
            {
                dtoList.Add("Operator");
            }

            // For every type but floating point the numeric fields and Operator are hidden.
            if (!typNumeric)
            {
                dtoList.Add("WertNum");
                dtoList.Add("WertNum_Cbo1");
                dtoList.Add("WertNum_Cbo2");
                dtoList.Add("Operator");

            }
            if (!typDate)
            {
                dtoList.Add("WertDate");
                dtoList.Add("WertDate_Cbo1");
                dtoList.Add("WertDate_Cbo2");
            }
            // The sense here is inverted compared to the two blocks above: the text fields are
            // hidden unless typNotFound is true, which means for date, floating point and a
            // missing type.
            if (!typNotFound)
            {
                dtoList.Add("WertText");
                dtoList.Add("WertText_Cbo1");
                dtoList.Add("WertText_Cbo2");
            }

            // This second pass picks the input variant from ComboBoxMode. A missing mode, or one
            // not above zero, keeps the plain fields; Custom keeps the _Cbo1 fields; any other
            // positive mode keeps the _Cbo2 fields.
            bool comboDefault = false;
            bool combo1 = false;
            bool combo2 = false;

            // Without a Type none of the combo flags is set, so all three variants are hidden,
            // which matches the first pass.
            if (item != null && item.AnalysenMerkmal != null && item.AnalysenMerkmal.Type.HasValue)
            {
                if (item.AnalysenMerkmal.ComboBoxMode.HasValue && item.AnalysenMerkmal.ComboBoxMode.Value > 0)
                {
                    if (item.AnalysenMerkmal.ComboBoxMode.Value == ChargenAnalysenEnum.AnalysenComboboxModes.Custom)
                    {
                        combo1 = true;
                    }
                    else
                    {
                        combo2 = true;
                    }
                }
                else
                {
                    comboDefault = true;
                }
            }


            // Each block hides the variant that was not chosen, for all three value kinds.
            // Combined with the type pass, at most one value field stays visible, plus Operator
            // for floating point.
            if (!comboDefault)
            {
                dtoList.Add("WertNum");
                dtoList.Add("WertDate");
                dtoList.Add("WertText");
            }

            if (!combo1)
            {
                dtoList.Add("WertNum_Cbo1");
                dtoList.Add("WertDate_Cbo1");
                dtoList.Add("WertText_Cbo1");
            }

            if (!combo2)
            {
                dtoList.Add("WertNum_Cbo2");
                dtoList.Add("WertDate_Cbo2");
                dtoList.Add("WertText_Cbo2");
            }

            // Example: Type UF_Feldtyp_FP with ComboBoxMode Custom. After Distinct this hides
            // WertDate, WertText and their _Cbo1/_Cbo2 fields, plus WertNum and WertNum_Cbo2. Only
            // Operator and WertNum_Cbo1 stay visible.
            fields.AddRange(dtoList.Distinct());

            // Without a child name only the plain field names are returned.
            if (String.IsNullOrWhiteSpace(dtoChildName))
                return fields;

            // With a child name, the grid-child helper gets dtoList itself rather than the
            // Distinct result. Its output is appended after the plain names.
            fields.AddRange(RepresentationHelperCommon.AddGridChildFields(dtoList, dc, dtoChildName));

            return fields;
        }
        #endregion
    }
}
