/*
 * Represents the analysis result of one batch together with its comparison rules, with user fields
 * tied to the dalnoViaAnalysen table. The configurable Equals first delegates to the base
 * comparison with the same flags. It then checks the numeric and date members, then the twelve
 * string members, and stops at the first mismatch. The other two Equals overloads call it with
 * every flag off. GetHashCode chains the base hash with most members of this class.
 */
using System;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// Analysis result for one batch. User fields are stored in dalnoViaAnalysen.
    /// </summary>
    public class ChargenAnalysenItem : AnalysenMerkmaleBaseItem, IEquatable<ChargenAnalysenItem>
    {
        /// <summary>
        /// Only the table name is overridden here; UserDefinedFieldsClassName keeps whatever the
        /// base class returns.
        /// </summary>
        public override string UserFieldClassTable => "dalnoViaAnalysen";

        public int AnalysenId { get; set; }

        public string AbaArtikelCharge { get; set; }

        public string Artikelnummer { get; set; }

        public int AuspraegungId { get; set; }
        public string Charge { get; set; }
        public string Bemerkungen { get; set; }
        public decimal? Bewertung { get; set; }
        public string Bearbeiter { get; set; }
        public DateTime? Datum { get; set; }
        public string StatusBearbeiter { get; set; }
        public DateTime? StatusDatum { get; set; }

        public int? WiederholungsId { get; set; }
        public string WiederholungsTyp { get; set; }

        public string AnalysenReferenz { get; set; }
        public string AnalysenReferenzBezeichnung { get; set; }

        public int? UrsprungsAnalysenId { get; set; }
        public string UrsprungsAnalysenText { get; set; }

        public int? ReferenceAnalysenId { get; set; }

        public short? IstAusserToleranz { get; set; }

        public string ProbenPalette { get; set; }

        public string ProbenQuelle { get; set; }

        #region Memberwise Equals, HashCode
        public bool Equals(ChargenAnalysenItem other)
        {
            return Equals(other, false, false, false);
        }

        /// <summary>
        /// ignoreTimestamp and ignoreComputedProps are only passed on to the base comparison; this
        /// class applies just ignoreEmptyStrings itself.
        /// </summary>
        public bool Equals(ChargenAnalysenItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            // The cast to object makes this a reference null check instead of a call to any
            // overloaded == operator.
            if ((object)other == null) return false;
            if (ReferenceEquals(this, other)) return true;

            var result = base.Equals(other, ignoreTimestamp, ignoreComputedProps, ignoreEmptyStrings);
            if (!result) return false;

            // Nullable members use lifted equality, so null equals only null: Bewertung null
            // against 0 fails. StatusDatum is the exception, because GetValueOrDefault turns null
            // into DateTime.MinValue. Null and MinValue therefore match for StatusDatum, while
            // Datum null against MinValue does not.
            result = AnalysenId == other.AnalysenId &&
                AuspraegungId == other.AuspraegungId &&
                Bewertung == other.Bewertung &&
                WiederholungsId == other.WiederholungsId &&
                UrsprungsAnalysenId == other.UrsprungsAnalysenId &&
                ReferenceAnalysenId == other.ReferenceAnalysenId &&
                IstAusserToleranz == other.IstAusserToleranz &&
                Datum == other.Datum &&
                DateTime.Equals(StatusDatum.GetValueOrDefault(), other.StatusDatum.GetValueOrDefault());
            if (!result) return false;

            // With the flag set, each string is first coalesced to empty, so Bemerkungen null
            // against "" passes. Without the flag the same pair fails, because string == treats
            // null and empty as different.
            if (ignoreEmptyStrings)
            {
                result = (Artikelnummer ?? string.Empty) == (other.Artikelnummer ?? string.Empty) &&
                    (Charge ?? string.Empty) == (other.Charge ?? string.Empty) &&
                    (AbaArtikelCharge ?? string.Empty) == (other.AbaArtikelCharge ?? string.Empty) &&
                    (Bemerkungen ?? string.Empty) == (other.Bemerkungen ?? string.Empty) &&
                    (WiederholungsTyp ?? string.Empty) == (other.WiederholungsTyp ?? string.Empty) &&
                    (AnalysenReferenz ?? string.Empty) == (other.AnalysenReferenz ?? string.Empty) &&
                    (AnalysenReferenzBezeichnung ?? string.Empty) == (other.AnalysenReferenzBezeichnung ?? string.Empty) &&
                    (UrsprungsAnalysenText ?? string.Empty) == (other.UrsprungsAnalysenText ?? string.Empty) &&
                    (ProbenPalette ?? string.Empty) == (other.ProbenPalette ?? string.Empty) &&
                    (ProbenQuelle ?? string.Empty) == (other.ProbenQuelle ?? string.Empty) &&
                    (Bearbeiter ?? string.Empty) == (other.Bearbeiter ?? string.Empty) &&
                    (StatusBearbeiter ?? string.Empty) == (other.StatusBearbeiter ?? string.Empty);
            }
            else
            {
                result = Artikelnummer == other.Artikelnummer &&
                    Charge == other.Charge &&
                    AbaArtikelCharge == other.AbaArtikelCharge &&
                    Bemerkungen == other.Bemerkungen &&
                    WiederholungsTyp == other.WiederholungsTyp &&
                    AnalysenReferenz == other.AnalysenReferenz &&
                    AnalysenReferenzBezeichnung == other.AnalysenReferenzBezeichnung &&
                    UrsprungsAnalysenText == other.UrsprungsAnalysenText &&
                    ProbenPalette == other.ProbenPalette &&
                    ProbenQuelle == other.ProbenQuelle &&
                    Bearbeiter == other.Bearbeiter &&
                    StatusBearbeiter == other.StatusBearbeiter;
            }
            return result;
        }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (ReferenceEquals(this, obj)) return true;
            // The exact-type check keeps a derived instance from comparing equal to a plain
            // ChargenAnalysenItem.
            if (obj.GetType() != GetType()) return false;
            return Equals((ChargenAnalysenItem)obj);
        }

        /// <summary>
        /// Starts from the base hash and folds in each member with multiply-by-397 and XOR, letting
        /// overflow wrap in the default unchecked context. Null strings give 0, and nullable value
        /// members hash through their own GetHashCode, which also gives 0 for null. Datum,
        /// StatusDatum, AnalysenReferenz, AnalysenReferenzBezeichnung, Bearbeiter and
        /// StatusBearbeiter are left out, so items that differ only in those members share a hash.
        /// </summary>
        public override int GetHashCode()
        {
            var result = base.GetHashCode();
            result = (result * 397) ^ AnalysenId;
            result = (result * 397) ^ (Artikelnummer != null ? Artikelnummer.GetHashCode() : 0);
            result = (result * 397) ^ AuspraegungId;
            result = (result * 397) ^ (Charge != null ? Charge.GetHashCode() : 0);
            result = (result * 397) ^ (AbaArtikelCharge != null ? AbaArtikelCharge.GetHashCode() : 0);
            result = (result * 397) ^ (Bemerkungen != null ? Bemerkungen.GetHashCode() : 0);
            result = (result * 397) ^ Bewertung.GetHashCode();
            result = (result * 397) ^ WiederholungsId.GetHashCode();
            result = (result * 397) ^ (WiederholungsTyp != null ? WiederholungsTyp.GetHashCode() : 0);
            result = (result * 397) ^ UrsprungsAnalysenId.GetHashCode();
            result = (result * 397) ^ (UrsprungsAnalysenText != null ? UrsprungsAnalysenText.GetHashCode() : 0);
            result = (result * 397) ^ ReferenceAnalysenId.GetHashCode();
            result = (result * 397) ^ (IstAusserToleranz != null ? IstAusserToleranz.GetHashCode() : 0);
            result = (result * 397) ^ (ProbenPalette != null ? ProbenPalette.GetHashCode() : 0);
            result = (result * 397) ^ (ProbenQuelle != null ? ProbenQuelle.GetHashCode() : 0);

            return result;
        }
        #endregion
    }
}
