/*
 * Extends the abstract characteristic with article-specific settings: article number, variant,
 * interval settings, mandatory-value mode, display order and flags. Equals first delegates to the
 * base staged comparison with the same flags, so timestamp, computed strings and user fields are
 * handled there. It then compares its own fields. GetHashCode starts from the base hash and folds
 * in the added fields.
 */
using System;
using belnetor.Shared.Tools;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    public class ArtikelAnalysenMerkmaleItem : AnalysenMerkmaleBaseItem, IEquatable<ArtikelAnalysenMerkmaleItem>
    {
        /// <summary>
        /// Names the table used for this subclass's user-defined fields, in place of the abstract
        /// base member.
        /// </summary>
        public override string UserFieldClassTable { get { return "abaArtikelAnalysenMerkmale"; } }

        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        /// <summary>
        /// These nullable shorts compare with lifted ==, so two nulls match, but null and 0 do not.
        /// </summary>
        public short? AnalyseIntervall { get; set; }
        public short? AnalyseIntervallCounter { get; set; }
        public short? AnalyseIntervallModus { get; set; } 
        public short? PflichtwertModus { get; set; }
        public short? AnzeigeIndex { get; set; } 
        public bool Aktiv { get; set; }
        public bool Vererbbar { get; set; }
        public bool MDE { get; set; }
        public bool MitBelegdruck { get; set; } 

        [SqlIgnoreProperty]
        public string ArtMerkmal { get; set; }

        [SqlIgnoreProperty]
        public string Bezeichnung { get; set; } 

        #region ICloneable Members
        /// <summary>
        /// MemberwiseClone copies references, so UserDefinedFields is replaced with its own clone.
        /// Editing user fields on the copy then leaves the original untouched. Timestamp and
        /// AnalysenMerkmal stay shared.
        /// </summary>
        public ArtikelAnalysenMerkmaleItem Clone()
        {
            ArtikelAnalysenMerkmaleItem item = (ArtikelAnalysenMerkmaleItem)MemberwiseClone();
            item.UserDefinedFields = UserDefinedFields.Clone();
            return item;
        }
        #endregion

        public bool Equals(ArtikelAnalysenMerkmaleItem other)
        {
            return Equals(other, false, false, false);
        }
        public bool Equals(ArtikelAnalysenMerkmaleItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;

            // The base comparison runs first with identical flags. The flags affect only that
            // part, since the fields below are always compared.
            bool equals = base.Equals(other, ignoreTimestamp, ignoreComputedProps, ignoreEmptyStrings);
            if (!equals)
                return false;

            equals = AuspraegungID == other.AuspraegungID &&
                     AnalyseIntervall == other.AnalyseIntervall && 
                     AnalyseIntervallCounter == other.AnalyseIntervallCounter && 
                     AnalyseIntervallModus == other.AnalyseIntervallModus && 
                     PflichtwertModus == other.PflichtwertModus && 
                     AnzeigeIndex == other.AnzeigeIndex && 
                     Aktiv == other.Aktiv && 
                     Vererbbar == other.Vererbbar && 
                     MDE == other.MDE && 
                     MitBelegdruck == other.MitBelegdruck;

            if (ignoreEmptyStrings)
            {
                // Null and "" article numbers or ArtMerkmal values match only in this branch.
                equals = equals && (Artikelnummer ?? string.Empty) == (other.Artikelnummer ?? string.Empty)
                    && (ArtMerkmal ?? string.Empty) == (other.ArtMerkmal ?? string.Empty);
            }
            else
            {
                equals = equals && Artikelnummer == other.Artikelnummer
                    && ArtMerkmal == other.ArtMerkmal;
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
            // Exact runtime type is required. The cast selects the ArtikelAnalysenMerkmaleItem
            // overload rather than the base one.
            if (obj.GetType() != GetType()) return false;
            return Equals((ArtikelAnalysenMerkmaleItem)obj);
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
            unchecked
            {
                // Seeding with base.GetHashCode() brings in the base fields, including the
                // unmapped strings and timestamp bytes. A null nullable field below contributes 0.
                hashCode = base.GetHashCode();
                hashCode = (hashCode * 397) ^ (Artikelnummer != null ? Artikelnummer.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ AuspraegungID;
                hashCode = (hashCode * 397) ^ (ArtMerkmal != null ? ArtMerkmal.GetHashCode() : 0);

                hashCode = (hashCode * 397) ^ AnalyseIntervall.GetHashCode();
                hashCode = (hashCode * 397) ^ AnalyseIntervallCounter.GetHashCode();
                hashCode = (hashCode * 397) ^ AnalyseIntervallModus.GetHashCode();
                hashCode = (hashCode * 397) ^ PflichtwertModus.GetHashCode();
                hashCode = (hashCode * 397) ^ AnzeigeIndex.GetHashCode();

                hashCode = (hashCode * 397) ^ Aktiv.GetHashCode();
                hashCode = (hashCode * 397) ^ Vererbbar.GetHashCode();
                hashCode = (hashCode * 397) ^ MDE.GetHashCode();
                hashCode = (hashCode * 397) ^ MitBelegdruck.GetHashCode();
            }
            return hashCode;
        }
    }
}
