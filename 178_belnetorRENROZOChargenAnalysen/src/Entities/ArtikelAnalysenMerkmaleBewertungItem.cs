/*
 * Defines an evaluation entry that ties a characteristic and article variant to an operator, a
 * value in numeric/text/date form and a display-only rating. Equality is staged in the same way as
 * the characteristic entities: identifiers and typed values, then operator and text, then the
 * unmapped Wert string, then the timestamp bytes. There are no user-defined fields.
 */
using System;
using System.Collections;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    public class ArtikelAnalysenMerkmaleBewertungItem : IEquatable<ArtikelAnalysenMerkmaleBewertungItem>
    {
        public short Mandant { get; set; }
        public int ID { get; set; }
        public int MerkmalID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }

        public string Operator { get; set; }

        /// <summary>
        /// Marked SqlIgnoreProperty, so it is not mapped. Equals compares it only when
        /// ignoreComputedProps is false.
        /// </summary>
        [SqlIgnoreProperty]
        public string Wert { get; set; } 
        public decimal? WertNum { get; set; }
        public string WertText { get; set; }
        public DateTime? WertDate { get; set; } 

        /// <summary>
        /// Die Bewertung hat keinen Bezug zur den Eigenschaften
        /// Operator, Wert, ohne Toleranz, mit absoluter Toleranz.
        /// Bedeutung der Bewertung nicht automatisch ausgewertet, dient der reinen Anzeige
        /// </summary>
        public decimal? Bewertung { get; set; }

        public byte[] Timestamp { get; set; }

        #region ICloneable Members

        /// <summary>
        /// MemberwiseClone is shallow, so the copy shares the same Timestamp array instance.
        /// </summary>
        public ArtikelAnalysenMerkmaleBewertungItem Clone()
        {
            return (ArtikelAnalysenMerkmaleBewertungItem)this.MemberwiseClone();
        }

        #endregion

        public bool Equals(ArtikelAnalysenMerkmaleBewertungItem other)
        {
            return Equals(other, false, false, false);
        }

        public bool Equals(ArtikelAnalysenMerkmaleBewertungItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;

            // Artikelnummer is compared in this first stage with plain ==, so ignoreEmptyStrings
            // does not apply to it. A null and an "" article number are unequal.
            bool equals = Mandant == other.Mandant
                && ID == other.ID
                && MerkmalID == other.MerkmalID
                && Artikelnummer == other.Artikelnummer
                && AuspraegungID == other.AuspraegungID
                && WertNum == other.WertNum && WertDate == other.WertDate
                && Bewertung == other.Bewertung;

            if (!equals)
                return false;

            if (ignoreEmptyStrings)
            {
                // With ignoreEmptyStrings, a null Operator equals an empty one.
                equals = (Operator ?? string.Empty) == (other.Operator ?? string.Empty)
                    && (WertText ?? string.Empty) == (other.WertText ?? string.Empty);
            }
            else
            {
                equals = Operator == other.Operator
                    && WertText == other.WertText;
            }

            if (!equals)
                return false;


            // When ignoreComputedProps is true, this block is skipped and equals stays true from
            // the text stage.
            if (!ignoreComputedProps)
                if (ignoreEmptyStrings)
                {
                    equals = (Wert ?? string.Empty) == (other.Wert ?? string.Empty);
                }
                else
                {
                    // Wert is compared exactly, so a null Wert differs from "".
                    equals = Wert == other.Wert;
                }

            if (!equals)
                return false;


            // Timestamp is compared by array content. With ignoreTimestamp, the result of the
            // earlier stages stands.
            if (!ignoreTimestamp) equals = StructuralComparisons.StructuralEqualityComparer.Equals(Timestamp, other.Timestamp);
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
            // Only the exact same runtime type can be equal. A subclass instance compared with
            // this class yields false.
            if (obj.GetType() != GetType()) return false;
            return Equals((ArtikelAnalysenMerkmaleBewertungItem)obj);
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
                // Same wrapping multiply-by-397 and xor chain as the other entities. The unmapped
                // Wert string is hashed as well.
                hashCode = Mandant.GetHashCode();
                hashCode = (hashCode * 397) ^ ID;
                hashCode = (hashCode * 397) ^ MerkmalID;
                hashCode = (hashCode * 397) ^ (Artikelnummer != null ? Artikelnummer.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ AuspraegungID;
                hashCode = (hashCode * 397) ^ (Wert != null ? Wert.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ (Operator != null ? Operator.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ WertNum.GetHashCode();
                hashCode = (hashCode * 397) ^ (WertText != null ? WertText.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ WertDate.GetHashCode();
                hashCode = (hashCode * 397) ^ Bewertung.GetHashCode();
                // A null Timestamp adds 0. Otherwise the bytes are hashed by content, so equal
                // arrays in separate instances give the same value.
                hashCode = (hashCode * 397) ^ (Timestamp != null ? StructuralComparisons.StructuralEqualityComparer.GetHashCode(Timestamp) : 0);
            }
            return hashCode;
        }
    }
}
