/*
 * Turns a charge analysis record into four display strings (actual, target, minimum tolerance and
 * maximum tolerance) and carries its own ParameterBag next to the inherited values. A new instance
 * can load the mandant's user field definitions first, then copy an existing ChargeAnalyseItem
 * into itself by reflection plus a separate user field copy. FillValues then reads an item's raw
 * numeric, date or text values and writes formatted strings into Istwert, Sollwert,
 * ToleranzAbsolutMin and ToleranzAbsolutMax. It picks the source by the AnalysenMerkmal type when
 * one is set, and by which values are present when none is, so AnalysenMerkmal must be assigned
 * before FillValues if the type is to decide the format.
 */
using belnetor.RENROZO.Chargen;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge
{
    /// <summary>
    /// Wrapper for the ChargeAnalysen class in the belnetor.RVB.
    /// </summary>
    public class ChargeAnalysenItem : ChargeAnalyseItem
    {
        /// <summary>
        /// Extra per-instance parameters; readonly, so the bag created in the default constructor
        /// is the one Bag returns for the whole life of the object.
        /// </summary>
        private readonly ParameterBag _bag;

        /// <summary> 
        /// Default-Constructor. 
        /// </summary> 
        public ChargeAnalysenItem()
        {
            _bag = new ParameterBag();
        }

        /// <summary>
        /// Constructor initializing the user defined fields based on the passed mandant.
        /// </summary>
        /// <param name="man">the mandant used to initialize the entity</param>
        public ChargeAnalysenItem(Mandant man)
            : this()
        {
            // Runs after the default constructor has created the bag, so an instance built from a
            // mandant has both the bag and a loaded user field collection.
            InitUserFields(man);
        }

        /// <summary>
        ///  Constructor copying the values from the passed item.
        /// </summary>
        /// <param name="man">the mandant used to initialize the entity</param>
        public ChargeAnalysenItem(Mandant man, ChargeAnalyseItem item)
            : this(man)
        {
            // Chained through the mandant constructor so the user field collection is loaded
            // before CopyValues copies field values into it.
            CopyValues(item);
        }

        public ParameterBag Bag { get { return _bag; } }

        /// <summary>
        /// try to convert only on wpf
        /// </summary>
        public string Sollwert { get; set; }

        /// <summary>
        /// try to convert only on wpf
        /// </summary>
        public string Istwert { get; set; }

        /// <summary>
        /// try to convert only on wpf
        /// </summary>
        public string ToleranzAbsolutMin { get; set; }

        /// <summary>
        /// try to convert only on wpf
        /// </summary>
        public string ToleranzAbsolutMax { get; set; }

        /// <summary>
        /// try to convert only on wpf
        /// </summary>
        public AnalysenMerkmaleItem AnalysenMerkmal { get; set; }

        /// <summary>
        /// Copies the values.
        /// </summary>
        /// <param name="item">The item.</param>
        public void CopyValues(ChargeAnalyseItem item)
        {
            // Copies the item's properties onto this instance through ReflectionHelper; the user
            // defined fields are handled separately below.
            ReflectionHelper.CopyProperties(item, this);

            // Field values are copied only when this instance has a collection to receive them and
            // the source has at least one field; a null or empty source leaves the current values
            // as they are.
            if (UserDefinedFields != null
                && item.UserDefinedFields != null
                && item.UserDefinedFields.Any())
            {
                item.UserDefinedFields.CopyTo(UserDefinedFields);
            }
        }

        /// <summary>
        /// Fills the display strings from this instance's own inherited raw values, for example
        /// after CopyValues has taken them from another item.
        /// </summary>
        public void FillValues(bool useInvariantCulture)
        {
            FillValues(this, useInvariantCulture);
        }

        /// <summary>
        /// Writes the four display strings from item's raw values; useInvariantCulture and the
        /// characteristic's Nks are passed unchanged to BasicFunctions.FormatAnalysenWert. Every
        /// path assigns all four strings, and the operator prefix is applied last.
        /// </summary>
        public void FillValues(ChargeAnalyseItem item, bool useInvariantCulture)
        {
            // A characteristic with a type decides the source; without one, the first group of raw
            // values that holds data is used.
            if (AnalysenMerkmal?.Type != null)
            {
                switch (AnalysenMerkmal.Type)
                {
                    // Date characteristics format the four date values with the characteristic's
                    // type and Nks.
                    case UserDefinedFieldTypEnum.Datetime:
                        Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertDate, AnalysenMerkmal.Type,
                            AnalysenMerkmal?.Nks, useInvariantCulture);
                        Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertDate, AnalysenMerkmal.Type,
                            AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate,
                            AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate,
                            AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                    // Text characteristics take the four text values as they are, without any
                    // formatting.
                    case UserDefinedFieldTypEnum.String:
                        Istwert = item.IstwertText;
                        Sollwert = item.SollwertText;
                        ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                        ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                        break;
                    // Every other type, Decimal included, formats the four numeric values with
                    // that type.
                    default:
                        Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, AnalysenMerkmal.Type,
                            AnalysenMerkmal?.Nks, useInvariantCulture);
                        Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, AnalysenMerkmal.Type,
                            AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum,
                            AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum,
                            AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                }
            }
            else
            {
                // Without a characteristic the priority is numbers, then valid dates, then
                // non-empty text: one non-null numeric value is enough to format all four numeric
                // values as Decimal, even if dates or texts are set as well.
                if (item.IstwertNum != null || item.SollwertNum != null || item.ToleranzAbsolutMinNum != null ||
                    item.ToleranzAbsolutMaxNum != null)
                {
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Decimal,
                        AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Decimal,
                        AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum,
                        UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum,
                        UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
                else if ((item.IstwertDate != null && DateTimeHelper.IsValidDateTime(item.IstwertDate.Value)) ||
                         (item.SollwertDate != null && DateTimeHelper.IsValidDateTime(item.SollwertDate.Value)) ||
                         (item.ToleranzAbsolutMinDate != null &&
                          DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMinDate.Value)) ||
                         (item.ToleranzAbsolutMaxDate != null &&
                          DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMaxDate.Value)))
                {
                    // Reached only when all four numbers are null; a date counts only if it is set
                    // and DateTimeHelper.IsValidDateTime accepts it, and then all four dates are
                    // formatted as Datetime.
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertDate, UserDefinedFieldTypEnum.Datetime,
                        AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertDate, UserDefinedFieldTypEnum.Datetime,
                        AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate,
                        UserDefinedFieldTypEnum.Datetime, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate,
                        UserDefinedFieldTypEnum.Datetime, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
                else if (!(string.IsNullOrEmpty(item.IstwertText) && string.IsNullOrEmpty(item.SollwertText) &&
                           string.IsNullOrEmpty(item.ToleranzAbsolutMinText) &&
                           string.IsNullOrEmpty(item.ToleranzAbsolutMaxText)))
                {
                    // Used when at least one of the four texts is non-empty; the texts are copied
                    // raw, so the empty ones stay empty or null.
                    Istwert = item.IstwertText;
                    Sollwert = item.SollwertText;
                    ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                    ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                }
                else
                {
                    // Nothing usable was found: all numbers are null, no date is valid and all
                    // texts are empty, so the null numeric values go to the Decimal formatter.
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Decimal,
                        AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Decimal,
                        AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum,
                        UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum,
                        UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
            }

            // A comparison operator other than "=" is put in front of the actual value only,
            // separated by a space: operator "<" with Istwert "0.5" gives "< 0.5". An empty, null
            // or "=" operator leaves Istwert unchanged.
            if (!string.IsNullOrEmpty(item.IstwertOperator) && !string.Equals(item.IstwertOperator, "="))
            {
                Istwert = item.IstwertOperator + " " + Istwert;
            }
        }

        /// <summary>
        /// Loads the definitions for UserDefinedFieldsClassName through the mandant's main device,
        /// using its current connection and transaction, and replaces any collection already
        /// assigned.
        /// </summary>
        private void InitUserFields(Mandant man)
        {
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(
                man.MainDevice.RealConnection(),
                man.MainDevice.RealTransaction(),
                UserDefinedFieldsClassName);
        }
    }
}
