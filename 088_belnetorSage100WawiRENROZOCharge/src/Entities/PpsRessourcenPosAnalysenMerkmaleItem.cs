/*
 * Wraps a base analysis-characteristic item for the PPS resource list, adding a lazily available
 * parameter bag, a form mode and user-defined fields loaded through the client's main device. The
 * constructors chain as copy constructor, then Mandant constructor, then parameterless
 * constructor, so the bag and form mode are set first, user fields are loaded next, and properties
 * of the base item are copied last. FillValues turns the typed date, text or numeric source values
 * of an item into the four display strings Istwert, Sollwert, ToleranzAbsolutMin and
 * ToleranzAbsolutMax. It then prefixes the actual value with its comparison operator.
 */
using belnetor.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using AbAufrVposChargenEnum = belnetor.RENROZO.Chargen.ChargenAnalysenEnum;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    public class PpsRessourcenPosAnalysenMerkmaleItem : global::belnetor.RENROZO.ChargenAnalysen.Entities.PpsRessourcenPosAnalysenMerkmaleItem
    {
        /// <summary>
        /// Set in the parameterless constructor, which every other constructor reaches. Bag still
        /// rebuilds it on demand if it is ever null.
        /// </summary>
        private ParameterBag _bag;

        public PpsRessourcenPosAnalysenMerkmaleItem()
        {
            _bag = new ParameterBag();
            // Every instance starts in the PpsRessourcenliste form mode, whichever constructor is
            // used. Callers change it afterwards through the setter.
            FormMode = AbAufrVposChargenEnum.FormModesAnalysenmerkmale.PpsRessourcenliste;
        }

        /// <summary>
        /// Copying runs after InitUserFields in the chain, so any property the copy sets replaces
        /// the value the earlier constructors gave it.
        /// </summary>
        public PpsRessourcenPosAnalysenMerkmaleItem(Mandant man, global::belnetor.RENROZO.ChargenAnalysen.Entities.PpsRessourcenPosAnalysenMerkmaleItem baseItem) : this(man)
        {
            ReflectionHelper.CopyProperties(baseItem, this);
        }

        /// <summary>
        /// man is dereferenced in InitUserFields, so a null Mandant throws here.
        /// </summary>
        public PpsRessourcenPosAnalysenMerkmaleItem(Mandant man) : this()
        {
            InitUserFields(man);
        }

        [SqlIgnoreProperty]
        public ParameterBag Bag => _bag ?? (_bag = new ParameterBag());

        [SqlIgnoreProperty]
        public AbAufrVposChargenEnum.FormModesAnalysenmerkmale FormMode { get; set; }

        /// <summary>
        /// Uses this instance both as the source of the typed values and as the target of the
        /// formatted strings.
        /// </summary>
        public void FillValues(bool useInvariantCulture)
        {
            FillValues(this, useInvariantCulture);
        }

        /// <summary>
        /// The field type always comes from this instance's AnalysenMerkmal, never from item's,
        /// while the raw values come from item. So item can be any base entity whose typed fields
        /// should be shown with this characteristic's settings.
        /// </summary>
        public void FillValues(global::belnetor.RENROZO.ChargenAnalysen.Entities.PpsRessourcenPosAnalysenMerkmaleItem item, bool useInvariantCulture)
        {
            if (this.AnalysenMerkmal?.Type is not null)
            {
                var cboox = this.AnalysenMerkmal.ComboBoxMode;
                switch (this.AnalysenMerkmal.Type)
                {
                    // For a Zeit characteristic only the Date fields are read and formatted, and
                    // any numeric or text values on item are ignored.
                    case UserDefinedFieldTypEnum.Zeit:
                        {
                            this.Istwert =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertDate, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.Sollwert =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertDate, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.ToleranzAbsolutMin =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.ToleranzAbsolutMax =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);
                            break;
                        }
                    // Text values are taken as they are, with no formatting and no Nks.
                    case UserDefinedFieldTypEnum.Text:
                        {
                            this.Istwert = item.IstwertText;
                            this.Sollwert = item.SollwertText;
                            this.ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                            this.ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                            break;
                        }
                    // Every other type reads the Num fields and passes the characteristic's actual
                    // type through, so the formatter can tell the non-text, non-time types apart.
                    default:
                        {
                            this.Istwert =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertNum, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.Sollwert =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertNum, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.ToleranzAbsolutMin =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.ToleranzAbsolutMax =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, this.AnalysenMerkmal.Type, this.AnalysenMerkmal?.Nks, useInvariantCulture);
                            break;
                        }
                }
            }
            else
            {
                // With no known type, the source is guessed by priority: numeric, then valid date,
                // then non-empty text, then numeric again. A single non-null value of a kind is
                // enough to pick that kind for all four outputs. For example, if only SollwertNum
                // is 2.5, all four are formatted as Numeric, including the three null ones.
                if (item.IstwertNum is not null
                    || item.SollwertNum is not null
                    || item.ToleranzAbsolutMinNum is not null
                    || item.ToleranzAbsolutMaxNum is not null)
                {
                    this.Istwert =
                        belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                    this.Sollwert =
                        belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                    this.ToleranzAbsolutMin =
                        belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                    this.ToleranzAbsolutMax =
                        belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);
                }
                else
                {
                    // A date counts only when it is non-null and passes
                    // DateTimeHelper.IsValidDateTime. A date present but failing that check does
                    // not select this branch and falls through to the text test.
                    if ((item.IstwertDate is not null && DateTimeHelper.IsValidDateTime(item.IstwertDate.Value))
                    || (item.SollwertDate is not null && DateTimeHelper.IsValidDateTime(item.SollwertDate.Value))
                    || (item.ToleranzAbsolutMinDate is not null && DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMinDate.Value))
                    || (item.ToleranzAbsolutMaxDate is not null && DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMaxDate.Value)))
                    {
                        this.Istwert =
                            belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertDate, UserDefinedFieldTypEnum.Zeit, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                        this.Sollwert =
                            belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertDate, UserDefinedFieldTypEnum.Zeit, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                        this.ToleranzAbsolutMin =
                            belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate, UserDefinedFieldTypEnum.Zeit, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                        this.ToleranzAbsolutMax =
                            belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, UserDefinedFieldTypEnum.Zeit, this.AnalysenMerkmal?.Nks, useInvariantCulture);
                    }
                    else
                    {
                        // Empty strings are treated like null here, so four empty texts fall
                        // through to the final numeric branch.
                        if (!string.IsNullOrEmpty(item.IstwertText)
                        || !string.IsNullOrEmpty(item.SollwertText)
                        || !string.IsNullOrEmpty(item.ToleranzAbsolutMinText)
                        || !string.IsNullOrEmpty(item.ToleranzAbsolutMaxText))
                        {
                            this.Istwert = item.IstwertText;
                            this.Sollwert = item.SollwertText;
                            this.ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                            this.ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                        }
                        else
                        {
                            // Reached only when no numeric, valid date or non-empty text value
                            // exists. All four Num values are null here, so the outputs are
                            // whatever FormatAnalysenWert yields for null with Numeric.
                            this.Istwert =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.Sollwert =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.ToleranzAbsolutMin =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);

                            this.ToleranzAbsolutMax =
                                belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, UserDefinedFieldTypEnum.Numeric, this.AnalysenMerkmal?.Nks, useInvariantCulture);
                        }
                    }
                }
            }

            // Only Istwert gets the operator, and "=" is left out as implied. For example,
            // operator "<" with Istwert "5,00" gives "< 5,00". The comparison is ordinal, and this
            // step runs after every branch above, including the text ones.
            if (!string.IsNullOrEmpty(item.IstwertOperator) && !string.Equals(item.IstwertOperator, "="))
            {
                this.Istwert = item.IstwertOperator + " " + this.Istwert;
            }
        }

        /// <summary>
        /// MemberwiseClone makes a shallow copy, so the clone shares the same ParameterBag,
        /// AnalysenMerkmal and UserDefinedFields references as the original.
        /// </summary>
        public PpsRessourcenPosAnalysenMerkmaleItem Clone()
        {
            return (PpsRessourcenPosAnalysenMerkmaleItem)MemberwiseClone();
        }

        /// <summary>
        /// Loads the field definitions for UserDefinedFieldsClassName using the main device's
        /// connection and transaction, so it takes part in any transaction open on that device at
        /// construction time.
        /// </summary>
        private void InitUserFields(Mandant man)
        {
            this.UserDefinedFields =
                UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserDefinedFieldsClassName);
        }
    }
}
