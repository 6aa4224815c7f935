using belnetor.Shared.Tools;
using belnetor.RENROZO.Chargen;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.ChargenAnalysen.Entities
{
    /// <summary>
    /// Characteristic master data with user-defined fields. Equality, hashing and copying are built
    /// by hand over the listed properties.
    /// </summary>
    public class AnalysenMerkmaleItem : AnalyseMerkmalItem, System.IEquatable<AnalysenMerkmaleItem>
    {
        /// <summary>
        /// Hides the inherited static flag. The Equals below reads this field, so user-defined
        /// fields are compared while it stays true.
        /// </summary>
        public new static bool SupportsUserFields = true;
        public override string UserDefinedFieldsClassName { get { return "abaAnalysenMerkmal"; } }

        /// <summary>
        /// Initialisiert eine neue Instanz der <see cref="AnalysenMerkmaleItem"/> Klasse.
        /// </summary>
        public AnalysenMerkmaleItem()
        {
            // These defaults apply before any copy. Properties that CopyValues does not overwrite
            // keep them.
            this.Nullable = true;
            this.Aktiv = -1;
            this.MitBelegdruck = true;
            this.MDE = 0;
        }

        /// <summary>
        /// Copy-Ctor
        /// </summary>
        /// <param name="item"></param>
        public AnalysenMerkmaleItem(AnalyseMerkmalItem item) : this()
        {
            // this() runs first, so CopyValues overwrites the defaults and does not replace them.
            this.CopyValues(item);
        }

        /// <summary>
        /// Diese Methode erzeugt einen neuen Klon des bestehenden Objekts
        /// </summary>
        /// <returns></returns>
        public AnalysenMerkmaleItem Clone()
        {
            // MemberwiseClone is shallow, so reference-type members such as the Timestamp array
            // are shared with the original.
            return (AnalysenMerkmaleItem)MemberwiseClone();
        }
        /// <summary>
        /// Fügt die Werte von item in die bestehende Insteanz ein.
        /// </summary>
        /// <param name="item"></param>
        public void CopyValues(AnalyseMerkmalItem item)
        {
            ReflectionHelper.CopyProperties(item, this);
            // These two are assigned after the reflective copy, so they always end up with item's
            // values, whatever the copy did with them.
            base.ComboBoxMode = item.ComboBoxMode;
            base.Type = item.Type;
        }

        /// <summary>
        /// Gibt an, ob die aktuelle Objektinstanz mit einem anderen Objekt gleicher Art identisch ist.
        /// Alle Felder werden berücksichtigt.
        /// </summary>
        /// <param name="other">Ein Objekt, das mit diesem Objekt verglichen werden soll.</param>
        /// <returns>
        /// true, wenn das aktuelle Objekt gleich dem Parameter other ist, ansonsten false.
        /// </returns>
        public bool Equals(AnalysenMerkmaleItem other)
        {
            return Equals(other, false, false, false);
        }

        /// <summary>
        /// Gibt an, ob die aktuelle Objektinstanz mit einem anderen Objekt gleicher Art identisch ist.
        /// </summary>
        /// <param name="other">Ein Objekt, das mit diesem Objekt verglichen werden soll.</param>
        /// <param name="ignoreTimestamp">Gibt an, ob das Feld <see cref="Timestamp"/> ignoriert werden soll</param>
        /// <param name="ignoreComputedProps">Gibt an, ob benannte Felder ignoriert werden sollen</param>
        /// <param name="ignoreEmptyStrings"></param>
        /// <returns>
        /// true, wenn das aktuelle Objekt gleich dem Parameter other ist, ansonsten false.
        /// </returns>
        public bool Equals(AnalysenMerkmaleItem other, bool ignoreTimestamp, bool ignoreComputedProps, bool ignoreEmptyStrings)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            // Checks run in stages and return on the first mismatch: value-type fields first, then
            // the texts, then Timestamp, then the user-defined fields.
            bool equals = Mandant == other.Mandant
                && MerkmalID == other.MerkmalID
                && MerkmalGruppe == other.MerkmalGruppe
                && Aktiv == other.Aktiv
                && Nks == other.Nks
                && Type == other.Type
                && Size == other.Size
                && ComboBoxMode == other.ComboBoxMode
                && MDE == other.MDE
                && MitBelegdruck == other.MitBelegdruck
                && ComboBoxLimitToList == other.ComboBoxLimitToList
                && Nullable == other.Nullable
                && AnzeigeIndex == other.AnzeigeIndex
                && MitProbenPalette == other.MitProbenPalette
                && MitProbenQuelle == other.MitProbenQuelle
                && IstBewertungRelativ == other.IstBewertungRelativ;
            if (!equals)
                return false;

            // With ignoreEmptyStrings, null and an empty string count as equal for the three text
            // properties.
            if (ignoreEmptyStrings)
            {
                equals = (Bezeichnung ?? string.Empty) == (other.Bezeichnung ?? string.Empty)
                    && (Testmethode ?? string.Empty) == (other.Testmethode ?? string.Empty)
                    && (ComboBoxSource ?? string.Empty) == (other.ComboBoxSource ?? string.Empty);
            }
            else
            {
                equals = Bezeichnung == other.Bezeichnung
                    && Testmethode == other.Testmethode
                    && ComboBoxSource == other.ComboBoxSource;
            }

            if (!equals)
                return false;

            // Timestamp is a byte array, so its contents are compared element by element. It is
            // equal if both are null or both hold the same bytes. If the timestamp is ignored, the
            // result of the text stage stands.
            if (!ignoreTimestamp) equals = System.Collections.StructuralComparisons.StructuralEqualityComparer.Equals(Timestamp, other.Timestamp);

            // Userdefinierte Felder
            if (equals && SupportsUserFields)
            {
                // Reached only when all other stages matched.
                equals = UserDefinedFields.IsIdentical(other.UserDefinedFields, true, true);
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
            // Requires the exact runtime type, so a subclass instance never equals an instance of
            // this class, and the comparison stays symmetric.
            if (obj.GetType() != GetType()) return false;
            return Equals((AnalysenMerkmaleItem)obj);
        }


        /// <summary>
        /// Serves as a hash function for a particular type. 
        /// </summary>
        /// <returns>
        /// A hash code for the current <see cref="T:System.Object"/>.
        /// </returns>
        public override int GetHashCode()
        {
            // Each step computes h = h * 397 ^ next, and unchecked lets overflow wrap around. For
            // example, h = 5 with MerkmalID = 3 gives 1985 ^ 3 = 1986. Timestamp is always
            // included, so only the default Equals is bound to agree with this hash; the overloads
            // that ignore fields can call two objects equal that hash differently. The hash
            // changes whenever a property changes, so an instance should not be changed while it
            // is stored in a hashed collection.
            int hashCode = 0;
            unchecked
            {
                hashCode = Mandant.GetHashCode();
                hashCode = (hashCode * 397) ^ MerkmalID;
                hashCode = (hashCode * 397) ^ (Bezeichnung != null ? Bezeichnung.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ MerkmalGruppe.GetHashCode();
                hashCode = (hashCode * 397) ^ (Testmethode != null ? Testmethode.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ Aktiv.GetHashCode();
                hashCode = (hashCode * 397) ^ MDE.GetHashCode();
                hashCode = (hashCode * 397) ^ MitBelegdruck.GetHashCode();
                hashCode = (hashCode * 397) ^ Nks.GetHashCode();
                hashCode = (hashCode * 397) ^ Type.GetHashCode();
                hashCode = (hashCode * 397) ^ Size.GetHashCode();
                hashCode = (hashCode * 397) ^ ComboBoxMode.GetHashCode();
                hashCode = (hashCode * 397) ^ (ComboBoxSource != null ? ComboBoxSource.GetHashCode() : 0);
                hashCode = (hashCode * 397) ^ ComboBoxLimitToList.GetHashCode();
                hashCode = (hashCode * 397) ^ Nullable.GetHashCode();
                hashCode = (hashCode * 397) ^ AnzeigeIndex.GetHashCode();
                hashCode = (hashCode * 397) ^ MitProbenPalette.GetHashCode();
                hashCode = (hashCode * 397) ^ MitProbenQuelle.GetHashCode();
                hashCode = (hashCode * 397) ^ IstBewertungRelativ.GetHashCode();
                hashCode = (hashCode * 397) ^ (Timestamp != null ? System.Collections.StructuralComparisons.StructuralEqualityComparer.GetHashCode(Timestamp) : 0);
            }
            return hashCode;
        }
    }
}
