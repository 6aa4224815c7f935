/*
 * Ties an analysis characteristic from AnalysenMerkmaleBaseItem to one document position,
 * addressed by BelID and BelPosID, with user fields in abaPpsFaBelegePositionenAnalysenMerkmale.
 * Clone copies the item and gives the copy its own UserDefinedFields. Equality and the hash extend
 * the base class results with ID, BelID and BelPosID.
 */
using belnetor.Shared.Data;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    public class PpsFaBelegePositionenAnalysenMerkmaleItem : AnalysenMerkmaleBaseItem
    {
        public override string UserFieldClassTable => "abaPpsFaBelegePositionenAnalysenMerkmale";

        /// <summary>
        /// ID carries SqlIgnoreProperty but still counts in Equals and GetHashCode, so two items
        /// with the same data but different IDs are unequal.
        /// </summary>
        [SqlIgnoreProperty]
        public int ID { get; set; }

        public int BelID { get; set; }

        public int BelPosID { get; set; }

        [SqlIgnoreProperty]
        public string Bezeichnung { get; set; }

        #region Clone, memberwise equals, hashcode
        public PpsFaBelegePositionenAnalysenMerkmaleItem Clone()
        {
            var clone = (PpsFaBelegePositionenAnalysenMerkmaleItem)MemberwiseClone();
            // Replaces the member that MemberwiseClone carried over with the result of its own
            // Clone, so the two items stop sharing one user-field object.
            clone.UserDefinedFields = UserDefinedFields.Clone();
            return clone;
        }

        public bool Equals(PpsFaBelegePositionenAnalysenMerkmaleItem other)
        {
            return Equals(other, false, false, false);
        }

        /// <summary>
        /// All three flags reach only the base comparison; ID, BelID and BelPosID are then compared
        /// exactly.
        /// </summary>
        public bool Equals(PpsFaBelegePositionenAnalysenMerkmaleItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if ((object)other == null) return false;
            if (ReferenceEquals(this, other)) return true;

            var result = base.Equals(other, ignoreTimestamp, ignoreComputedProps, ignoreEmptyStrings);
            if (!result) return false;

            result = ID == other.ID &&
                BelID == other.BelID &&
                BelPosID == other.BelPosID;
            return result;
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            if (obj.GetType() != GetType()) return false;
            return Equals((PpsFaBelegePositionenAnalysenMerkmaleItem)obj);
        }

        public override int GetHashCode()
        {
            // Folds the three IDs into the base hash with multiply-by-397 and XOR, which wraps on
            // overflow in the default unchecked context.
            var result = base.GetHashCode();
            result = (result * 397) ^ ID;
            result = (result * 397) ^ BelID;
            result = (result * 397) ^ BelPosID;
            return result;
        }
        #endregion
    }
}
