/*
 * Links an analysis characteristic from AnalysenMerkmaleBaseItem to one resource position through
 * BelPosID, with user fields in abaPpsRessourcenPosAnalysenMerkmale. It follows the same scheme as
 * the document-position item: Clone duplicates UserDefinedFields, and Equals and GetHashCode
 * extend the base results, here with ID and BelPosID only.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    public class PpsRessourcenPosAnalysenMerkmaleItem : AnalysenMerkmaleBaseItem, IEquatable<PpsRessourcenPosAnalysenMerkmaleItem>
    {
        public override string UserFieldClassTable => "abaPpsRessourcenPosAnalysenMerkmale";

        [SqlIgnoreProperty]
        public int ID { get; set; }

        public int BelPosID { get; set; }

        [SqlIgnoreProperty]
        public string Bezeichnung { get; set; }

        #region Clone, memberwise equals, hashcode
        public PpsRessourcenPosAnalysenMerkmaleItem Clone()
        {
            var clone = (PpsRessourcenPosAnalysenMerkmaleItem)MemberwiseClone();
            // Gives the copy its own UserDefinedFields through Clone instead of the one
            // MemberwiseClone carried over, so the two items stop sharing it.
            clone.UserDefinedFields = UserDefinedFields.Clone();
            return clone;
        }

        public bool Equals(PpsRessourcenPosAnalysenMerkmaleItem other)
        {
            return Equals(other, false, false, false);
        }

        /// <summary>
        /// The flags go only to the base comparison; ID and BelPosID are then compared exactly.
        /// </summary>
        public bool Equals(PpsRessourcenPosAnalysenMerkmaleItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if ((object)other == null) return false;
            if (ReferenceEquals(this, other)) return true;

            var result = base.Equals(other, ignoreTimestamp, ignoreComputedProps, ignoreEmptyStrings);
            if (!result) return false;

            result = ID == other.ID &&
                BelPosID == other.BelPosID;
            return result;
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            return Equals((PpsRessourcenPosAnalysenMerkmaleItem)obj);
        }

        public override int GetHashCode()
        {
            // Folds ID and BelPosID into the base hash with multiply-by-397 and XOR, which wraps
            // on overflow in the default unchecked context.
            var result = base.GetHashCode();
            result = (result * 397) ^ ID;
            result = (result * 397) ^ BelPosID;
            return result;
        }
        #endregion
    }
}
