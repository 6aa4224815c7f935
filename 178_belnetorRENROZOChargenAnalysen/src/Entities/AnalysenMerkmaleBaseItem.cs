/*
 * Defines the abstract analysis-characteristic entity. It stores actual, target and absolute
 * tolerance bounds, each as numeric, text and date columns, plus unmapped string forms marked
 * SqlIgnoreProperty. Static comma-separated name lists give callers the properties to skip on
 * insert/update or in particular contexts. Equals runs in stages: key, numeric and date fields
 * first, then the stored texts, then the unmapped strings, then the byte-wise timestamp, then the
 * user-defined fields. Each stage is reached only if the one before matched. GetHashCode folds
 * almost the same fields with a multiply-and-xor chain that subclasses extend.
 */
using belnetor.Shared.Data;
using System;
using System.Linq;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// Subclasses supply UserFieldClassTable. Subclass Equals overloads start by calling the staged
    /// comparison here.
    /// </summary>
    public abstract class AnalysenMerkmaleBaseItem : UserDefinedFieldEntityBase, IEquatable<AnalysenMerkmaleBaseItem>
    {
        /// <summary>
        /// This static field hides the inherited one and is what Equals reads to decide whether
        /// user-defined fields take part. It is public and mutable, so assigning it changes
        /// comparison for every instance.
        /// </summary>
        public new static bool SupportsUserFields = true;

        [SqlIgnoreProperty]
        public abstract string UserFieldClassTable { get; }
        public override string UserDefinedFieldsClassName { get { return "abaAnalysenMerkmal"; } }

        public short Mandant { get; set; }
        public int MerkmalID { get; set; }
        public string Bezeichnung { get; set; }
        public string Testmethode { get; set; }


        /// <summary>
        /// The actual value is kept as three typed columns, numeric, text and date, next to the
        /// unmapped string Istwert below.
        /// </summary>
        public decimal? IstwertNum { get; set; }
        public string IstwertText { get; set; }
        public DateTime? IstwertDate { get; set; }
        [SqlIgnoreProperty]
        public string Istwert { get; set; }
        public string IstwertOperator { get; set; }
        public decimal? SollwertNum { get; set; }
        public decimal? ToleranzAbsolutMinNum { get; set; }
        public decimal? ToleranzAbsolutMaxNum { get; set; }

        public string SollwertText { get; set; }
        public string ToleranzAbsolutMinText { get; set; }
        public string ToleranzAbsolutMaxText { get; set; }

        public DateTime? SollwertDate { get; set; }
        public DateTime? ToleranzAbsolutMinDate { get; set; }
        public DateTime? ToleranzAbsolutMaxDate { get; set; }

        /// <summary>
        /// These unmapped strings are the counterparts of the typed target and tolerance columns.
        /// Equals compares them only when ignoreComputedProps is false.
        /// </summary>
        [SqlIgnoreProperty]
        public string Sollwert { get; set; }
        [SqlIgnoreProperty]
        public string ToleranzAbsolutMin { get; set; }
        [SqlIgnoreProperty]
        public string ToleranzAbsolutMax { get; set; }

        public byte[] Timestamp { get; set; }

        [SqlIgnoreProperty]
        public AnalysenMerkmaleItem AnalysenMerkmal { get; set; }

        /// <summary>
        /// Felder, die nicht per Insert/Update gefüllt werden können/dürfen/sollen
        /// </summary>
        [SqlIgnoreProperty]
        public static string SqlReadOnlyProperties
        {
            get
            {
                // The result is one comma-separated string,
                // "Sollwert,Istwert,ToleranzAbsolutMin,ToleranzAbsolutMax,Timestamp". Timestamp is
                // listed next to the unmapped strings.
                return string.Join(",", new string[] { "Sollwert", "Istwert", "ToleranzAbsolutMin", "ToleranzAbsolutMax", "Timestamp" });
            }
        }

        [SqlIgnoreProperty]
        public static string IgnorePropertiesStammdaten
        {
            get
            {
                // Lists every actual-value property, from operator through the three typed
                // columns, so they can be left out when master data is processed.
                return string.Join(",", new string[] { "IstwertOperator", "Istwert", "IstwertNum", "IstwertDate", "IstwertText" });
            }
        }

        [SqlIgnoreProperty]
        public static string IgnorePropertiesEkVk
        {
            get
            {
                // Returns exactly the same list as IgnorePropertiesStammdaten.
                return string.Join(",", new string[] { "IstwertOperator", "Istwert", "IstwertNum", "IstwertDate", "IstwertText" });
            }
        }

        public bool Equals(AnalysenMerkmaleBaseItem other)
        {
            // Default equality: nothing is ignored, and null and empty strings count as different.
            return Equals(other, false, false, false);
        }

        public bool Equals(AnalysenMerkmaleBaseItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;

            // Stage one uses lifted == on the nullable fields. null equals null, but null against
            // 0 or any date is unequal.
            bool equals = Mandant == other.Mandant
                && MerkmalID == other.MerkmalID
                && IstwertNum == other.IstwertNum && IstwertDate == other.IstwertDate
                && SollwertNum == other.SollwertNum && SollwertDate == other.SollwertDate
                && ToleranzAbsolutMinNum == other.ToleranzAbsolutMinNum
                && ToleranzAbsolutMaxNum == other.ToleranzAbsolutMaxNum
                && ToleranzAbsolutMinDate == other.ToleranzAbsolutMinDate && ToleranzAbsolutMaxDate == other.ToleranzAbsolutMaxDate;

            if (!equals)
                return false;


            // With ignoreEmptyStrings, null is turned into "" before comparing, so null and ""
            // match. "" and " " still differ.
            if (ignoreEmptyStrings)
            {
                equals = (Bezeichnung ?? string.Empty) == (other.Bezeichnung ?? string.Empty)
                    && (Testmethode ?? string.Empty) == (other.Testmethode ?? string.Empty)
                    && (IstwertOperator ?? string.Empty) == (other.IstwertOperator ?? string.Empty)
                    && (IstwertText ?? string.Empty) == (other.IstwertText ?? string.Empty)
                    && (SollwertText ?? string.Empty) == (other.SollwertText ?? string.Empty)
                    && (ToleranzAbsolutMinText ?? string.Empty) == (other.ToleranzAbsolutMinText ?? string.Empty)
                    && (ToleranzAbsolutMaxText ?? string.Empty) == (other.ToleranzAbsolutMaxText ?? string.Empty);

            }
            else
            {
                equals = Bezeichnung == other.Bezeichnung
                && Testmethode == other.Testmethode
                && IstwertOperator == other.IstwertOperator
                && IstwertText == other.IstwertText
                && SollwertText == other.SollwertText
                && ToleranzAbsolutMinText == other.ToleranzAbsolutMinText
                && ToleranzAbsolutMaxText == other.ToleranzAbsolutMaxText;
            }

            if (!equals)
                return false;

            // The else below belongs to the inner if. When ignoreComputedProps is true, the
            // text-stage result simply carries on.
            if (!ignoreComputedProps)
                if (ignoreEmptyStrings)
                {
                    equals = equals
                     && (Istwert ?? string.Empty) == (other.Istwert ?? string.Empty)
                    && (Sollwert ?? string.Empty) == (other.Sollwert ?? string.Empty)
                    && (ToleranzAbsolutMin ?? string.Empty) == (other.ToleranzAbsolutMin ?? string.Empty)
                    && (ToleranzAbsolutMax ?? string.Empty) == (other.ToleranzAbsolutMax ?? string.Empty);
                }
                else
                {
                    equals = equals
                        && Istwert == other.Istwert
                    && Sollwert == other.Sollwert
                    && ToleranzAbsolutMin == other.ToleranzAbsolutMin
                    && ToleranzAbsolutMax == other.ToleranzAbsolutMax;
                }

            // Timestamp is a byte array, so its contents are compared byte by byte.
            if (!ignoreTimestamp) equals = equals && System.Collections.StructuralComparisons.StructuralEqualityComparer.Equals(Timestamp, other.Timestamp);

            // Userdefinierte Felder
            if (equals && SupportsUserFields)
            {
                // Reached only when every earlier stage matched. The ignoreEmptyStrings flag is
                // passed through to the user-defined field comparison.
                equals = UserDefinedFields.IsIdentical(other.UserDefinedFields, ignoreEmptyStrings, true);
            }
            return equals;
        }

        /// <summary>
        /// Determines whether the specified object is equal to the current object.
        /// </summary>
        /// <param name="obj">Das zu vergleichende Objekt</param>
        /// <returns>
        /// true, wenn die übergebene Instanz identisch ist, sonst false.
        /// </returns>
        public override bool Equals(object obj)
        {
            if (ReferenceEquals(null, obj)) return false;
            if (ReferenceEquals(this, obj)) return true;
            // Requires the exact same runtime type, so a subclass instance never equals one of a
            // different subclass. The cast then selects the non-virtual overload above.
            if (obj.GetType() != GetType()) return false;
            return Equals((AnalysenMerkmaleBaseItem)obj);
        }


        /// <summary>
        /// Serves as a hash function for a particular type. 
        /// </summary>
        /// <returns>
        /// A hash code for the current <see cref="T:System.Object"/>.
        /// </returns>
        public override int GetHashCode()
        {
            int hashCode = 0;
            // Overflow wraps instead of throwing. Example: with Mandant 0 and MerkmalID 5, the
            // value is 0*397^5 = 5. A null Bezeichnung then gives 5*397^0 = 1985.
            unchecked
            {
                hashCode = Mandant.GetHashCode();
                hashCode = (hashCode * 397) ^ MerkmalID;
                hashCode = (hashCode * 397) ^ (Bezeichnung != null ? Bezeichnung.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (Testmethode != null ? Testmethode.GetHashCode() : 0);

                // Nullable values that are null contribute 0 here, as Nullable<T>.GetHashCode
                // returns 0 without a value.
                hashCode = (hashCode * 397) ^ IstwertNum.GetHashCode();
                hashCode = (hashCode * 397) ^ (IstwertText != null ? IstwertText.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ IstwertDate.GetHashCode();
                // The unmapped strings and Timestamp are always hashed, even though Equals can
                // skip them. User-defined fields are never hashed. The hash therefore matches only
                // the default, all-fields equality.
                hashCode = (hashCode * 397) ^ (Istwert != null ? Istwert.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (IstwertOperator != null ? IstwertOperator.GetHashCode() : 0);

                hashCode = (hashCode * 397) ^ SollwertNum.GetHashCode();
                hashCode = (hashCode * 397) ^ ToleranzAbsolutMinNum.GetHashCode();
                hashCode = (hashCode * 397) ^ ToleranzAbsolutMaxNum.GetHashCode();
                hashCode = (hashCode * 397) ^ (SollwertText != null ? SollwertText.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (ToleranzAbsolutMinText != null ? ToleranzAbsolutMinText.GetHashCode() : 0);

                hashCode = (hashCode * 397) ^ (ToleranzAbsolutMaxText != null ? ToleranzAbsolutMaxText.GetHashCode() : 0);

                hashCode = (hashCode * 397) ^ SollwertDate.GetHashCode();
                hashCode = (hashCode * 397) ^ ToleranzAbsolutMinDate.GetHashCode();
                hashCode = (hashCode * 397) ^ ToleranzAbsolutMaxDate.GetHashCode();
                hashCode = (hashCode * 397) ^ (Sollwert != null ? Sollwert.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (ToleranzAbsolutMin != null ? ToleranzAbsolutMin.GetHashCode() : 0);

                hashCode = (hashCode * 397) ^ (ToleranzAbsolutMax != null ? ToleranzAbsolutMax.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (Timestamp != null ? System.Collections.StructuralComparisons.StructuralEqualityComparer.GetHashCode(Timestamp) : 0);
            }
            return hashCode;
        }
    }
}
