/*
 * Describes a load carrier record as a user-defined-field entity under the class name
 * "Ladungstraeger", holding client, identifier, descriptive texts, nullable dimensions and
 * weights, an active flag and a type. Properties marked with SqlIgnoreProperty hold
 * booking-related values: booking ID, causer, shipping unit, document year, a count factor and a
 * calculation method. CollectionKey combines carrier and type into a string key. Equals compares a
 * chosen subset of the fields. Clone gives a shallow copy.
 */
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    public class LadungstraegerItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Ladungstraeger";

        /// <summary>
        /// Zero in this backing field means "not set"; the AnzahlFaktor getter maps it to 1.
        /// </summary>
        private int _anzahlFaktor = 0;

        public short Mandant { get; set; }
        public string Ladungstraeger { get; set; }
        public string Bezeichnung { get; set; }
        public string Matchcode { get; set; }
        public decimal? Laenge { get; set; }
        public decimal? Breite { get; set; }
        public decimal? Hoehe { get; set; }
        public decimal? Volumen { get; set; }
        public decimal? Raumgewicht { get; set; }
        public decimal? Gewicht { get; set; }
        public decimal? Lademeter { get; set; }
        public string Artikelnummer { get; set; }
        public decimal? GewichtsFaktor { get; set; }
        public short? Aktiv { get; set; }
        public decimal? WandHoehe { get; set; }

        public Ladungstraegertyp Typ { get; set; }

        [SqlIgnoreProperty]
        public int BuchungID { get; set; }
        [SqlIgnoreProperty]
        public LadungstraegerVerursacher Verursacher { get; set; }
        public int Anzahl { get; set; }
        [SqlIgnoreProperty]
        public long Versandeinheit { get; set; }
        [SqlIgnoreProperty]
        public short BelegJahr { get; set; }
        [SqlIgnoreProperty]
        public int AnzahlFaktor
        {
            get
            {
                // The getter writes back 1 whenever the stored value is 0, whether from the
                // default or an explicit set, so reading never yields 0; negative values are
                // returned unchanged.
                if (_anzahlFaktor == 0)
                    _anzahlFaktor = 1;

                return _anzahlFaktor;
            }
            set { _anzahlFaktor = value; }
        }
        [SqlIgnoreProperty]
        public LadungstraegerBerechnungsart Berechnungsart { get; set; }

        [SqlIgnoreProperty]
        public string CollectionKey
        {
            get
            {
                if (!string.IsNullOrEmpty(this.Ladungstraeger))
                {
                    // The key is Ladungstraeger, a colon, then Typ formatted with its ToString;
                    // for example "EUR" and a type printing as "Standard" give "EUR:Standard".
                    return string.Format("{0}:{1}", this.Ladungstraeger, this.Typ);
                }
                else
                {
                    // A null or empty Ladungstraeger makes reading the key throw, so the carrier
                    // must be assigned before the item is keyed.
                    throw new System.InvalidOperationException("Please define Ladungstraeger first");
                }
            }
        }

        /// <summary>
        /// Compares Typ, Mandant, the master-data fields, the user-defined fields and Anzahl; Aktiv
        /// and all SqlIgnoreProperty-marked properties are not compared. This overload takes the
        /// concrete type and sits beside object.Equals.
        /// </summary>
        public bool Equals(LadungstraegerItem item)
        {
            if (item == null) return false;
            if (object.ReferenceEquals(this, item)) return true;
            if (!(Typ == item.Typ)) return false;
            if (!(Mandant == item.Mandant)) return false;
            if (this.Ladungstraeger != item.Ladungstraeger) return false;
            if (this.Bezeichnung != item.Bezeichnung) return false;
            if (this.Matchcode != item.Matchcode) return false;
            // Lifted decimal? comparison: two nulls count as equal, null against a value as
            // unequal, and decimal equality ignores scale, so 1.0 equals 1.00.
            if (this.Laenge != item.Laenge) return false;
            if (this.Breite != item.Breite) return false;
            if (this.Hoehe != item.Hoehe) return false;
            if (this.Gewicht != item.Gewicht) return false;
            if (this.Raumgewicht != item.Raumgewicht) return false;
            if (this.Volumen != item.Volumen) return false;
            if (this.Lademeter != item.Lademeter) return false;
            if (this.Artikelnummer != item.Artikelnummer) return false;
            if (this.GewichtsFaktor != item.GewichtsFaktor) return false;
            if (this.WandHoehe != item.WandHoehe) return false;
            // Equality of the user-defined fields is left to that container's own Equals.
            if (!UserDefinedFields.Equals(item.UserDefinedFields)) return false;
            if (!(Anzahl == item.Anzahl)) return false;
            return true;
        }

        /// <summary>
        /// MemberwiseClone copies every field, base-class fields included; reference-typed members
        /// end up shared between original and copy, not duplicated.
        /// </summary>
        public LadungstraegerItem Clone()
        {
            return (LadungstraegerItem)this.MemberwiseClone();
        }
    }
}
