/*
 * Extends the base analysis-characteristic item with a list of ratings, a list of repetitions, a
 * parameter bag and a form mode, all marked SqlIgnoreProperty. FillValues turns the typed actual,
 * target and tolerance values of an item into display strings. It picks the value kind from the
 * characteristic type, or, when no type is set, from which typed fields are filled. Clone and
 * Equals treat the two lists as owned children: a clone always gets fresh lists, and deep equality
 * compares them by count and by membership. Constructing with a Mandant loads the user-defined
 * fields through its main device before any base properties are copied in.
 */
using System;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;
using System.Linq;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.ChargenAnalysen;
using belnetor.RENROZO.ChargenAnalysen.Entities;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using belnetor.Shared.Data;
using belnetor.Shared.Tools;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.RENROZO.ChargenAnalysen.Entities
{
    public class ArtikelAnalysenMerkmaleItem : belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem, IEquatable<ArtikelAnalysenMerkmaleItem>
    {
        /// <summary>
        /// Backing field for Bag, which recreates it on first read if it is ever null.
        /// </summary>
        private ParameterBag _bag;

        public ArtikelAnalysenMerkmaleItem()
        {
            // Starts every instance with an empty bag, the ArtikelAnalysenMerkmale form mode and
            // non-null empty lists. Clone and Equals rely on these lists being non-null when they
            // call Any and Count.
            _bag = new ParameterBag();
            FormMode = ChargenAnalysenEnum.FormModesAnalysenmerkmale.ArtikelAnalysenMerkmale;
            Bewertungen = new List<ArtikelAnalysenMerkmaleBewertungItem>();
            Wiederholungen = new List<ArtikelAnalysenMerkmaleWiederholungItem>();
        }

        /// <summary>
        /// Runs the chain this(man) -&gt; this() first, so the defaults and the user fields are set
        /// before CopyProperties copies the base item's properties onto this instance.
        /// </summary>
        public ArtikelAnalysenMerkmaleItem(Mandant man, belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem baseItem) : this(man)
        {
            ReflectionHelper.CopyProperties(baseItem, this);
        }

        public ArtikelAnalysenMerkmaleItem(Mandant man) : this()
        {
            InitUserFields(man);
        }

        [SqlIgnoreProperty]
        public List<ArtikelAnalysenMerkmaleBewertungItem> Bewertungen { get; private set; }

        [SqlIgnoreProperty]
        public List<ArtikelAnalysenMerkmaleWiederholungItem> Wiederholungen { get; private set; }

        [SqlIgnoreProperty]
        public ParameterBag Bag
        {
            // Creates the bag lazily, so callers never get null even on an instance whose _bag was
            // cleared.
            get { return _bag ?? (_bag = new ParameterBag()); }
        }

        [SqlIgnoreProperty]
        public ChargenAnalysenEnum.FormModesAnalysenmerkmale FormMode { get; set; }


        /// <summary>
        /// Feltwerte auffüllen
        /// (Danach sind die formatierten Textwerte in den jeweiligen Properties vorhanden (IstwertText, etc)
        /// </summary>
        /// <param name="useInvariantCulture">Schaltet die Möglichkeit frei auch Datums, BDT's im ENU 1033 Format zu exportieren (Nicht im US Format, die Trennung der Felder erfolg aber immer im ENU 1033 Format)</param>
        public void FillValues(bool useInvariantCulture)
        {
            FillValues(this, useInvariantCulture);
        }

        /// <summary>
        /// Reads the typed values from item but writes the string properties of this instance, so
        /// another item's values can be formatted into this one. The FillValues(bool) overload
        /// passes this.
        /// </summary>
        public void FillValues(belnetor.RENROZO.ChargenAnalysen.Entities.ArtikelAnalysenMerkmaleItem item, bool useInvariantCulture)
        {
            // When the characteristic declares a type, that type alone decides which typed fields
            // are formatted, with the characteristic's Nks passed along.
            if (AnalysenMerkmal?.Type != null)
            {
                switch (AnalysenMerkmal.Type.Value)
                {
                    case UserDefinedFieldTypEnum.Date:
                        Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                    case UserDefinedFieldTypEnum.Text:
                        Istwert = item.IstwertText;
                        Sollwert = item.SollwertText;
                        ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                        ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                        break;
                    // Every type other than Date and Text formats the numeric fields, using the
                    // characteristic's own type.
                    default:
                        Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, AnalysenMerkmal.Type, AnalysenMerkmal?.Nks, useInvariantCulture);
                        break;
                }
            }
            else
            {
                // Zahl
                if (item.IstwertNum != null || item.SollwertNum != null || item.ToleranzAbsolutMinNum != null || item.ToleranzAbsolutMaxNum != null)
                {
                    // No type is known, so the kind is inferred in a fixed priority order: number,
                    // then date, then text, then decimal as a fallback. Any one non-null numeric
                    // field is enough to choose this branch. For example, if only SollwertNum is
                    // set, all four values are formatted as decimals, and the others from null.
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                }

                //  Datum?                
                else if ((item.IstwertDate.HasValue && DateTimeHelper.IsValidDateTime(item.IstwertDate.Value)) ||
                    (item.SollwertDate.HasValue && DateTimeHelper.IsValidDateTime(item.SollwertDate.Value)) ||
                    (item.ToleranzAbsolutMinDate.HasValue && DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMinDate.Value)) ||
                    (item.ToleranzAbsolutMaxDate.HasValue && DateTimeHelper.IsValidDateTime(item.ToleranzAbsolutMaxDate.Value)))
                {
                    // Reached only when no numeric field is set and at least one date passes
                    // DateTimeHelper.IsValidDateTime. A date that has a value but fails that check
                    // does not select this branch.
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxDate, UserDefinedFieldTypEnum.Date, AnalysenMerkmal?.Nks, useInvariantCulture);
                }

                //  Text?
                else if (!string.IsNullOrEmpty(item.IstwertText) || !string.IsNullOrEmpty(item.SollwertText) ||
                    !string.IsNullOrEmpty(item.ToleranzAbsolutMinText) || !string.IsNullOrEmpty(item.ToleranzAbsolutMaxText))
                {
                    // Text values are copied unformatted; empty or null text fields stay as they
                    // are.
                    Istwert = item.IstwertText;
                    Sollwert = item.SollwertText;
                    ToleranzAbsolutMin = item.ToleranzAbsolutMinText;
                    ToleranzAbsolutMax = item.ToleranzAbsolutMaxText;
                }

                //  Dezimalzahl
                else
                {
                    // Reached when no number, valid date or non-empty text is present, so the
                    // numeric fields formatted here are all null.
                    Istwert = BasicFunctions.FormatAnalysenWert(item.IstwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    Sollwert = BasicFunctions.FormatAnalysenWert(item.SollwertNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMin = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMinNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                    ToleranzAbsolutMax = BasicFunctions.FormatAnalysenWert(item.ToleranzAbsolutMaxNum, UserDefinedFieldTypEnum.Decimal, AnalysenMerkmal?.Nks, useInvariantCulture);
                }
            }
            // Runs after every branch above, typed or inferred. Any operator other than empty or
            // "=" is put in front of the actual value with a space: for example, operator "<" and
            // value "0,5" give "< 0,5".
            if (!string.IsNullOrEmpty(item.IstwertOperator) && !string.Equals(item.IstwertOperator, "="))
            {
                Istwert = item.IstwertOperator + " " + Istwert;
            }
        }

        /// <summary>
        /// The default clone is deep and gives the cloned ratings ID 0.
        /// </summary>
        public ArtikelAnalysenMerkmaleItem Clone()
        {
            return Clone(true, true);
        }

        public ArtikelAnalysenMerkmaleItem Clone(bool deep, bool resetId)
        {
            // MemberwiseClone is shallow, so the clone shares _bag and every other reference-typed
            // field with this instance. Only the two lists are replaced, so adding to or removing
            // from the clone's lists never touches the source lists.
            var item = (ArtikelAnalysenMerkmaleItem)MemberwiseClone();
            item.Bewertungen = new List<ArtikelAnalysenMerkmaleBewertungItem>();
            item.Wiederholungen = new List<ArtikelAnalysenMerkmaleWiederholungItem>();

            // A shallow clone returns empty lists rather than sharing or copying the children.
            if (!deep)
                return item;

            if (Bewertungen.Any())
            {
                foreach (var bewertung in Bewertungen)
                    item.Bewertungen.Add(bewertung.Clone());

                // Only the cloned ratings get ID 0; the cloned repetitions and the item itself
                // keep their IDs.
                if (resetId)
                {
                    foreach (var bewertung in item.Bewertungen)
                        bewertung.ID = 0;
                }
            }


            if (Wiederholungen.Any())
            {
                foreach (var bewertung in Wiederholungen)
                    item.Wiederholungen.Add(bewertung.Clone());
            }
            return item;
        }

        /// <summary>
        /// The IEquatable entry point compares deeply and ignores nothing.
        /// </summary>
        public bool Equals(ArtikelAnalysenMerkmaleItem other)
        {
            return Equals(other, true, false, false, false);
        }

        public bool Equals(ArtikelAnalysenMerkmaleItem other, bool deep, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if (other == null)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            // The base comparison runs first and applies the same ignore flags, so the lists are
            // only checked once the scalar properties already match.
            bool eq = base.Equals(other, ignoreTimestamp, ignoreComputedProps, ignoreEmptyStrings);

            if (!eq)
                return false;

            eq = FormMode == other.FormMode;

            if (!eq)
                return false;

            if (deep)
            {
                // The same list instance on both sides counts as equal without looking at its
                // elements.
                if (!ReferenceEquals(Bewertungen, other.Bewertungen))
                {
                    if (!Equals(Bewertungen.Count, other.Bewertungen.Count))
                        return false;

                    // Each rating here needs at least one equal rating in the other list. Matching
                    // uses Any over the whole other list, so the sort order does not change the
                    // result, and one element of the other list can match several here.
                    foreach (ArtikelAnalysenMerkmaleBewertungItem item in Bewertungen.OrderBy(p => p.ID).ThenBy(p => p.Bewertung))
                    {
                        if (!other.Bewertungen.Any(p => p.Equals(item, ignoreTimestamp, ignoreComputedProps, ignoreEmptyStrings)))
                        {
                            eq = false;
                            break;
                        }
                    }
                }

                // Repetitions follow the same rule: equal counts first, then each element needs an
                // equal element in the other list.
                if (!ReferenceEquals(Wiederholungen, other.Wiederholungen))
                {
                    if (!Equals(Wiederholungen.Count, other.Wiederholungen.Count))
                        return false;

                    foreach (ArtikelAnalysenMerkmaleWiederholungItem item in Wiederholungen.OrderBy(p => p.WiederholungsTyp))
                    {
                        if (!other.Wiederholungen.Any(p => p.Equals(item, ignoreTimestamp, ignoreComputedProps, ignoreEmptyStrings)))
                        {
                            eq = false;
                            break;
                        }
                    }
                }
            }

            if (!eq)
                return false;

            return true;
        }

        /// <summary>
        /// Requires the exact same runtime type, so a base-class instance or a subclass instance
        /// never compares equal to this one.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            if (obj.GetType() != GetType())
                return false;

            return Equals((ArtikelAnalysenMerkmaleItem)obj);
        }

        public override int GetHashCode()
        {
            // Only the base hash, the number of ratings and the form mode go into the hash. The
            // contents of the ratings and the repetitions are left out, so items that differ only
            // there can share a hash.
            int result = base.GetHashCode();

            // Combines the base hash, the number of ratings and the form mode, multiplying by 397
            // before each XOR.
            result = result * 397 ^ (Bewertungen != null ? Bewertungen.Count : 0);
            // The multiplications can overflow; in C#'s default unchecked context they wrap around
            // instead of throwing.
            result = result * 397 ^ (int)FormMode;

            return result;
        }

        private void InitUserFields(Mandant man)
        {
            // Needs a non-null Mandant with a MainDevice, and queries the user-defined fields on
            // its real connection and transaction, so it runs inside any transaction that is open.
            UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), UserDefinedFieldsClassName);
        }
    }
}
