/*
 * Extends the base evaluation item with a parameter bag and an attached characteristic, and builds
 * the display string Wert from the item's numeric, date or text value. FillValues picks the source
 * field by the characteristic's type, or by whichever value is present when no type is set. It
 * formats that value through BasicFunctions.FormatAnalysenWert with the characteristic's decimal
 * places and prefixes any operator other than "=". AnalysenMerkmal should be assigned before
 * FillValues so that the type and decimal places are used.
 */
namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    using Renlarex.OfficeLine.Shared;
    using belnetor.Shared.Data;
    using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
    using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities;
    using Renlarex.Core.Tools;
    using belnetor.Shared.Tools;

    public class ArtikelAnalysenMerkmaleBewertungItem : belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleBewertungItem
    {
        #region Fields

        /// <summary>
        /// Created by the default constructor, and the Bag getter recreates it when null, so Bag
        /// never returns null.
        /// </summary>
        private ParameterBag _bag;

        #endregion

        #region Constructors

        public ArtikelAnalysenMerkmaleBewertungItem()
        {
            _bag = new ParameterBag();
        }

        public ArtikelAnalysenMerkmaleBewertungItem(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleBewertungItem baseItem)
            : this()
        {
            // Runs after this() has created the bag, then copies the base item's properties onto
            // the new instance.
            ReflectionHelper.CopyProperties(baseItem, this);
        }

        #endregion

        #region Properties

        [SqlIgnoreProperty]
        public ParameterBag Bag
        {
            get { return _bag ?? (_bag = new ParameterBag()); }
        }

        [SqlIgnoreProperty]
        public AnalysenMerkmaleItem AnalysenMerkmal { get; set; }

        #endregion

        #region Public Methods

        public void FillValues(bool useInvariantCulture = false)
        {
            this.FillValues(this, useInvariantCulture);
        }

        /// <summary>
        /// Values are read from item, but the result always goes into this instance's Wert and uses
        /// this instance's AnalysenMerkmal.
        /// </summary>
        public void FillValues(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleBewertungItem item, bool useInvariantCulture)
        {
            if (AnalysenMerkmal?.Type != null)
            {
                switch (AnalysenMerkmal.Type.Value)
                {
                    case UserDefinedFieldTypEnum.Date:
                        Wert = BasicFunctions.FormatAnalysenWert(item.WertDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                    case UserDefinedFieldTypEnum.Text:
                        Wert = item.WertText;
                        break;
                    // Any type other than Date or Text is treated as numeric and formats WertNum.
                    default:
                        Wert = BasicFunctions.FormatAnalysenWert(item.WertNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                }
            }
            else
            {
                // Prüfung auf Typ Number, Date, Text zwecks Darstellung
                if (item.WertNum.HasValue)
                {
                    Wert = BasicFunctions.FormatAnalysenWert(item.WertNum, UserDefinedFieldTypEnum.Number, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
                else if (item.WertDate.HasValue && DateTimeHelper.IsValidDateTime(item.WertDate.Value))
                {
                    Wert = BasicFunctions.FormatAnalysenWert(item.WertDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
                else if (!string.IsNullOrEmpty(item.WertText))
                {
                    Wert = item.WertText;
                }
                else
                {
                    // Reached when no value is set, so a null WertNum is handed to the formatter
                    // as a number.
                    Wert = BasicFunctions.FormatAnalysenWert(item.WertNum, UserDefinedFieldTypEnum.Number, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
            }

            // For example, Operator "<" with Wert "5" gives "< 5", while "=" or an empty operator
            // leaves Wert unchanged.
            if (!string.IsNullOrEmpty(item.Operator) && !string.Equals(item.Operator, "="))
            {
                Wert = $"{item.Operator} {Wert}";
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Because this hides the base Clone with new, a call through a base-type reference runs
        /// the base method instead.
        /// </summary>
        public new ArtikelAnalysenMerkmaleBewertungItem Clone()
        {
            // MemberwiseClone leaves the original and the clone sharing one ParameterBag, and only
            // AnalysenMerkmal is replaced by its own copy.
            var clone = this.MemberwiseClone() as ArtikelAnalysenMerkmaleBewertungItem;
            if (this.AnalysenMerkmal != null) clone.AnalysenMerkmal = this.AnalysenMerkmal.Clone();
            return clone;
        }

        #endregion
    }
}
