/*
 * Records which repetition type applies to one characteristic of an article variant per Mandant,
 * with a row Timestamp. Equality runs through one configurable Equals overload that checks the key
 * numbers, then the two strings, then the Timestamp bytes. The parameterless and object overloads
 * both call it with every flag off. GetHashCode mixes all six members.
 */
using System;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    public class ArtikelAnalysenMerkmaleWiederholungItem : IEquatable<ArtikelAnalysenMerkmaleWiederholungItem>
    {
        public short Mandant { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungID { get; set; }

        public int MerkmalID { get; set; }

        public string WiederholungsTyp { get; set; }

        public byte[] Timestamp { get; set; }

        #region Clone, memberwise equals, hashcode
        /// <summary>
        /// Shallow copy: the clone and the original point to the same Timestamp array, so changing
        /// its bytes in place affects both.
        /// </summary>
        public ArtikelAnalysenMerkmaleWiederholungItem Clone()
        {
            return (ArtikelAnalysenMerkmaleWiederholungItem)MemberwiseClone();
        }

        public bool Equals(ArtikelAnalysenMerkmaleWiederholungItem other)
        {
            return Equals(other, ignoreTimestamp: false, ignoreComputedProps: false, ignoreEmptyStrings: false);
        }

        /// <summary>
        /// Each stage returns false as soon as it fails. With ignoreEmptyStrings, null and empty
        /// count as equal: Artikelnummer null against "" becomes "" against "" and passes, while
        /// the plain comparison fails.
        /// </summary>
        public bool Equals(ArtikelAnalysenMerkmaleWiederholungItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;

            //key
            var result = Mandant == other.Mandant &&
                AuspraegungID == other.AuspraegungID &&
                MerkmalID == other.MerkmalID;
            if (!result) return false;

            //Comparison can be used to compare empty strings agains nulls
            if (ignoreEmptyStrings)
            {
                result = (Artikelnummer ?? string.Empty) == (other.Artikelnummer ?? string.Empty) &&
                    (WiederholungsTyp ?? string.Empty) == (other.WiederholungsTyp ?? string.Empty);
            }
            else
            {
                result = Artikelnummer == other.Artikelnummer &&
                    WiederholungsTyp == other.WiederholungsTyp;
            }
            if (!result) return false;

            //not key
            if (!ignoreTimestamp) result = System.Collections.StructuralComparisons.StructuralEqualityComparer.Equals(Timestamp, other.Timestamp);
            if (!result) return false;

            return result;
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // The exact-type check keeps an instance of a derived class from comparing equal to an
            // instance of this class.
            if (obj.GetType() != GetType()) return false;
            return Equals((ArtikelAnalysenMerkmaleWiederholungItem)obj);
        }

        public override int GetHashCode()
        {
            int result = Mandant.GetHashCode();
            // Multiplying by 397 before each XOR spreads the earlier bits. Overflow wraps in the
            // default unchecked context, and null members contribute 0.
            result = (result * 397) ^ (Artikelnummer != null ? Artikelnummer.GetHashCode() : 0);
            result = (result * 397) ^ AuspraegungID;
            result = (result * 397) ^ MerkmalID;
            result = (result * 397) ^ (WiederholungsTyp != null ? WiederholungsTyp.GetHashCode() : 0);
            result = (result * 397) ^ (Timestamp != null ? System.Collections.StructuralComparisons.StructuralEqualityComparer.GetHashCode(Timestamp) : 0);
            return result;
        }
        #endregion
    }
}
