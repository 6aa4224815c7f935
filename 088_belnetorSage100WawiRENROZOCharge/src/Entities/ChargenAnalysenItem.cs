/*
 * Holds one analysis row for a batch, extending the base analysis item with a parameter bag, a
 * form mode and a repetition number. The constructors chain in a fixed order. The parameterless
 * one creates the bag and sets the default form mode. The mandant overload then loads user-defined
 * fields through the mandant's connection and transaction. The third overload copies a charge
 * analysis item's values on top of that. FillValues turns the typed numeric, date or text values
 * into the display strings for Istwert, Sollwert and both tolerance bounds, then adds a comparison
 * operator to Istwert.
 */
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.ChargenAnalysen;
using belnetor.Sage100.Integration.Data;
using System;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    public class ChargenAnalysenItem : belnetor.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem
    {
        /// <summary>
        /// Created eagerly by the parameterless constructor, and recreated lazily by Bag if it is
        /// ever null.
        /// </summary>
        private Renlarex.OfficeLine.Shared.ParameterBag _bag = null;

        /// <summary>
        /// Every other constructor chains here, so the bag and the default form mode are set before
        /// anything else runs.
        /// </summary>
        public ChargenAnalysenItem()
        {
            _bag = new Renlarex.OfficeLine.Shared.ParameterBag();
            FormMode = belnetor.RENROZO.Chargen.ChargenAnalysenEnum.FormModesAnalysenmerkmale.ChargenAnalysen;
        }

        /// <summary>
        /// Runs this() first, then fills UserDefinedFields using the mandant's main device.
        /// </summary>
        public ChargenAnalysenItem(Renlarex.OfficeLine.Engine.Mandant man) : this()
        {
            InitUserFields(man);
        }

        /// <summary>
        /// The order of the chain matters: this(man) creates UserDefinedFields before CopyValues
        /// runs, and CopyValues copies user field values only into a collection that is not null.
        /// </summary>
        public ChargenAnalysenItem(Renlarex.OfficeLine.Engine.Mandant man, belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeAnalysenItem item) : this(man)
        {
            CopyValues(item);
        }

        [belnetor.Shared.Data.SqlIgnoreProperty]
        public Renlarex.OfficeLine.Shared.ParameterBag Bag { get => _bag ?? (_bag = new Renlarex.OfficeLine.Shared.ParameterBag()); }

        [belnetor.Shared.Data.SqlIgnoreProperty]
        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode { get; set; }

        public int? WiederholungsNummer { get; set; }

        private void CopyValues(belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge.ChargeAnalysenItem item)
        {
            // Reflection copies the matching properties first. The explicit assignments below then
            // set the Id properties, whose names on the source end in "ID" instead of "Id".
            belnetor.Shared.Tools.ReflectionHelper.CopyProperties(item, this);

            AnalysenId = item.AnalysenID;
            AuspraegungId = item.AuspraegungID;
            WiederholungsId = item.WiederholungsID;
            // Builds the key from Artikelnummer and Charge, as set by the reflection copy, plus
            // the AuspraegungId just assigned. It must therefore stay after those lines.
            AbaArtikelCharge = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeHelper.GetAbaArtikelChargeKey(Artikelnummer, AuspraegungId, Charge);

            UrsprungsAnalysenId = item.UrsprungsAnalysenID;
            ReferenceAnalysenId = item.ReferenceAnalysenID;

            IstAusserToleranz = item.IstAusserToleranz;

            // Stores a clone of the source's attribute instead of its reference. The step is
            // skipped when the source has no attribute.
            if (item.AnalysenMerkmal != null)
                AnalysenMerkmal = (belnetor.RENROZO.ChargenAnalysen.Entities.AnalysenMerkmaleItem)item.AnalysenMerkmal.Clone();

            // User field values are copied only when both collections exist and the source holds
            // at least one entry.
            if (UserDefinedFields != null && item.UserDefinedFields != null && item.UserDefinedFields.Any())
            {
                item.UserDefinedFields.CopyTo(UserDefinedFields);
            }
        }

        public ChargenAnalysenItem Clone()
        {
            // MemberwiseClone is shallow, so the copy shares _bag, AnalysenMerkmal and
            // UserDefinedFields with this instance.
            return (ChargenAnalysenItem)this.MemberwiseClone();
        }

        /// <summary>
        /// Formats this item's own typed values into its display properties.
        /// </summary>
        public void FillValues(bool useInvariantCulture)
        {
            FillValues(this, useInvariantCulture);
        }

        /// <summary>
        /// Reads the typed values from item but always writes to this instance. The attribute type
        /// and its Nks come from this instance, not from item.
        /// </summary>
        public void FillValues(belnetor.RENROZO.ChargenAnalysen.Entities.ChargenAnalysenItem item, bool useInvariantCulture)
        {
            if (AnalysenMerkmal is not null && AnalysenMerkmal.Type is not null)
            {
                // A Datum attribute formats the Date values. A Memotext attribute copies the Text
                // values unchanged. Every other type formats the Num values using the attribute's
                // type and Nks.
                switch (AnalysenMerkmal.Type.Value)
                {
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum:
                        Istwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        Sollwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertDate, AnalysenMerkmal?.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMin = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate, AnalysenMerkmal?.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMax = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, AnalysenMerkmal?.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                    case belnetor.Shared.Data.UserDefinedFieldTypEnum.Memotext:
                        Istwert = item.IstwertText;
                        Sollwert = item.SollwertText;
                        ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                        ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                        break;
                    default:
                        Istwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        Sollwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertNum, AnalysenMerkmal?.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMin = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, AnalysenMerkmal?.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMax = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, AnalysenMerkmal?.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                }
            }
            else
            {
                // Without an attribute type, the kind of value is inferred. Any numeric value
                // wins. Failing that, any valid date wins, then any non-empty text. If none of
                // these is present, the numeric formatting runs on null values.
                if (!item.IstwertNum.HasValue &&
                    !item.SollwertNum.HasValue &&
                    !item.ToleranzAbsolutMinNum.HasValue &&
                    !item.ToleranzAbsolutMaxNum.HasValue)
                {
                    // A date counts only if it has a value and passes IsValidDateTime. For
                    // example, if all Num values are null and only IstwertDate is set and valid,
                    // this takes the date branch, and all four values are formatted as Datum,
                    // including the null ones.
                    if ((!item.IstwertDate.HasValue || !Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(item.IstwertDate.Value)) &&
                        (!item.SollwertDate.HasValue || !Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(item.SollwertDate.Value)) &&
                        (!item.ToleranzAbsolutMinDate.HasValue || !Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMinDate.Value)) &&
                        (!item.ToleranzAbsolutMaxDate.HasValue || !Renlarex.Core.Tools.DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMaxDate.Value)))
                    {
                        if (String.IsNullOrEmpty(item.IstwertText) &&
                            String.IsNullOrEmpty(item.SollwertText) &&
                            String.IsNullOrEmpty(item.ToleranzAbsolutMinText) &&
                            String.IsNullOrEmpty(item.ToleranzAbsolutMaxText))
                        {
                            // All four Num values are null at this point, so this formats nulls as
                            // Fliesskomma. What a null becomes is up to FormatAnalysenWert.
                            Istwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                            Sollwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                            ToleranzAbsolutMin = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                            ToleranzAbsolutMax = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                        }
                        else
                        {
                            // At least one Text value is non-empty here, and all four are copied
                            // as they are, including empty ones.
                            Istwert = item.IstwertText;
                            Sollwert = item.SollwertText;
                            ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                            ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                        }
                    }
                    else
                    {
                        Istwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertDate, belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum, AnalysenMerkmal?.Nks, useInvariantCulture);
                        Sollwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertDate, belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMin = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate, belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMax = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, belnetor.Shared.Data.UserDefinedFieldTypEnum.Datum, AnalysenMerkmal?.Nks, useInvariantCulture);
                    }
                }
                else
                {
                    // At least one Num value is present here. For example, if only SollwertNum is
                    // 5, all four values are still formatted as Fliesskomma, and the three nulls
                    // pass through FormatAnalysenWert.
                    Istwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, belnetor.Shared.Data.UserDefinedFieldTypEnum.Fliesskomma, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
            }

            // This runs after every branch, memo text included. For example, an operator of "<"
            // with an Istwert of "0.5" gives "< 0.5". A null, empty or "=" operator leaves Istwert
            // unchanged.
            if (!string.IsNullOrEmpty(item.IstwertOperator) && !string.Equals(item.IstwertOperator, "="))
            {
                Istwert = string.Concat(item.IstwertOperator, " ", Istwert);
            }
        }

        private void InitUserFields(Renlarex.OfficeLine.Engine.Mandant man)
        {
            // Looks up the definitions by UserDefinedFieldsClassName on the main device's current
            // connection and transaction, so the load takes part in whatever transaction is open
            // there.
            UserDefinedFields = Shared.Data.UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserDefinedFieldsClassName);
        }
    }
}
