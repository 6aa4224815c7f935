/*
 * One row of position settings, keyed by Mandant and Kennzeichen, with sixteen bool column flags.
 * Each setter compares the new value with the stored one and sets the dirty flag only on a real
 * change. InitializeAfterLoad, which the data class calls after reading and after each upsert,
 * saves the current key as the loaded key and clears the flag. HasPrimaryKeyChanged compares the
 * current key with the loaded key, so the data class can delete a row under its old key. The
 * loaded key and Dirty carry SqlIgnoreProperty, so they stay out of the column mapping.
 */
using belnetor.Shared.Data;
using System;

namespace belnetor.Mde.Grundlagen
{
    public class MdeBelegartenFreigabeEinstellungenPositionenItem
    {
        // Verfolgung von Änderungen.
        private bool _dirty;

        /// <summary>
        /// The key as it was at the last InitializeAfterLoad or CopyLoadValues; it is null before
        /// either runs, which makes HasLoadValues false for a new item.
        /// </summary>
        private short? _mandantLoad;
        private string _kennzeichenLoad;
        /// <summary>
        /// The current key; SetDefaultValues starts it at 0, and Kennzeichen at null.
        /// </summary>
        private short _mandant;
        private string _kennzeichen;
        /// <summary>
        /// Artikelnummer and AuspraegungId start as true through SetDefaultValues; the other
        /// fourteen flags start as false.
        /// </summary>
        private bool _artikelnummer;
        private bool _auspraegungId;
        private bool _bezeichnung1;
        private bool _bezeichnung2;
        private bool _liefertermin;
        private bool _mengeneinheit;
        private bool _einzelpreis;
        private bool _rabatt;
        private bool _stueckliste;
        private bool _standort;
        private bool _lager;
        private bool _lagerplatzId;
        private bool _charge;
        private bool _farbe;
        private bool _seriennummer;
        private bool _versandeinheit;

        #region Konstruktoren

        /// <summary>
        /// Erzeugt ein neues MdeBelegartenFreigabeEinstellungenPositionenItem-Objekt.
        /// </summary>
        public MdeBelegartenFreigabeEinstellungenPositionenItem()
        {
            // The defaults are written straight into the fields and bypass the setters, so a new
            // item is not dirty.
            SetDefaultValues();
        }

        #endregion

        #region Eigenschaften

        /// <summary>
        /// Zugriff auf den PK-Wert nach dem Laden. Bleibt erhalten, wenn der PK geändert wird,
        /// und kann benutzt werden, um die Datenbank zu aktualisieren.
        /// </summary>
        [SqlIgnoreProperty]
        public short? MandantLoad
        {
            // There is no setter; only InitializeAfterLoad and CopyLoadValues change this value.
            get { return _mandantLoad; }
        }

        /// <summary>
        /// Zugriff auf den PK-Wert nach dem Laden. Bleibt erhalten, wenn der PK geändert wird,
        /// und kann benutzt werden, um die Datenbank zu aktualisieren.
        /// </summary>
        [SqlIgnoreProperty]
        public string KennzeichenLoad
        {
            get { return _kennzeichenLoad; }
        }

        public short Mandant
        {
            get { return _mandant; }
            set
            {
                // Object.Equals compares the boxed values, so setting the value the property
                // already holds leaves Dirty unchanged. The bool setters below follow the same
                // rule.
                if (Object.Equals(value, _mandant))
                    return;
                _mandant = value;
                _dirty = true;
            }
        }

        public string Kennzeichen
        {
            get { return _kennzeichen; }
            set
            {
                // String equality is ordinal and case-sensitive here, so replacing 'VK' with 'vk'
                // marks the item dirty and counts as a key change. Null compared with null counts
                // as equal.
                if (Object.Equals(value, _kennzeichen))
                    return;
                _kennzeichen = value;
                _dirty = true;
            }
        }

        public bool Artikelnummer
        {
            get { return _artikelnummer; }
            set
            {
                if (Object.Equals(value, _artikelnummer))
                    return;
                _artikelnummer = value;
                _dirty = true;
            }
        }

        [SqlColumnNameProperty("AuspraegungID")]
        public bool AuspraegungId
        {
            get { return _auspraegungId; }
            set
            {
                if (Object.Equals(value, _auspraegungId))
                    return;
                _auspraegungId = value;
                _dirty = true;
            }
        }

        public bool Bezeichnung1
        {
            get { return _bezeichnung1; }
            set
            {
                if (Object.Equals(value, _bezeichnung1))
                    return;
                _bezeichnung1 = value;
                _dirty = true;
            }
        }

        public bool Bezeichnung2
        {
            get { return _bezeichnung2; }
            set
            {
                if (Object.Equals(value, _bezeichnung2))
                    return;
                _bezeichnung2 = value;
                _dirty = true;
            }
        }

        public bool Liefertermin
        {
            get { return _liefertermin; }
            set
            {
                if (Object.Equals(value, _liefertermin))
                    return;
                _liefertermin = value;
                _dirty = true;
            }
        }

        public bool Mengeneinheit
        {
            get { return _mengeneinheit; }
            set
            {
                if (Object.Equals(value, _mengeneinheit))
                    return;
                _mengeneinheit = value;
                _dirty = true;
            }
        }

        public bool Einzelpreis
        {
            get { return _einzelpreis; }
            set
            {
                if (Object.Equals(value, _einzelpreis))
                    return;
                _einzelpreis = value;
                _dirty = true;
            }
        }

        public bool Rabatt
        {
            get { return _rabatt; }
            set
            {
                if (Object.Equals(value, _rabatt))
                    return;
                _rabatt = value;
                _dirty = true;
            }
        }

        public bool Stueckliste
        {
            get { return _stueckliste; }
            set
            {
                if (Object.Equals(value, _stueckliste))
                    return;
                _stueckliste = value;
                _dirty = true;
            }
        }

        public bool Standort
        {
            get { return _standort; }
            set
            {
                if (Object.Equals(value, _standort))
                    return;
                _standort = value;
                _dirty = true;
            }
        }

        public bool Lager
        {
            get { return _lager; }
            set
            {
                if (Object.Equals(value, _lager))
                    return;
                _lager = value;
                _dirty = true;
            }
        }

        [SqlColumnNameProperty("LagerplatzID")]
        public bool LagerplatzId
        {
            get { return _lagerplatzId; }
            set
            {
                if (Object.Equals(value, _lagerplatzId))
                    return;
                _lagerplatzId = value;
                _dirty = true;
            }
        }

        public bool Farbe
        {
            get { return _farbe; }
            set
            {
                if (Object.Equals(value, _farbe))
                    return;
                _farbe = value;
                _dirty = true;
            }
        }

        public bool Charge
        {
            get { return _charge; }
            set
            {
                if (Object.Equals(value, _charge))
                    return;
                _charge = value;
                _dirty = true;
            }
        }

        public bool Seriennummer
        {
            get { return _seriennummer; }
            set
            {
                if (Object.Equals(value, _seriennummer))
                    return;
                _seriennummer = value;
                _dirty = true;
            }
        }

        public bool Versandeinheit
        {
            get { return _versandeinheit; }
            set
            {
                if (Object.Equals(value, _versandeinheit))
                    return;
                _versandeinheit = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Timestamp has no change check, so assigning it never marks the item dirty, and Equals
        /// ignores it.
        /// </summary>
        public Byte[] Timestamp { get; set; }
        #endregion

        #region Methoden

        /// <summary>
        /// Verfolgung von Änderungen am Datenobjekt.
        /// Kann benutzt werden, um entscheiden können, ob Update für die Datenbank nötig ist.
        /// </summary>
        [SqlIgnoreProperty]
        public bool Dirty
        {
            // True after any setter changed a value since construction or the last
            // InitializeAfterLoad. Loaded-key changes do not affect it.
            get { return _dirty; }
        }

        /// <summary>
        /// Init-Code, der nach dem Laden des Objektes aufgerufen werden muss.
        /// </summary>
        public void InitializeAfterLoad()
        {
            // From here on, HasPrimaryKeyChanged stays false until Mandant or Kennzeichen is set
            // to a different value. A null Kennzeichen is stored as null, so HasLoadValues stays
            // false.
            _mandantLoad = Mandant;
            _kennzeichenLoad = Kennzeichen;
            _dirty = false;
        }

        /// <summary>
        /// Kopiert die PK-Werte vom übergegebenen Objekt in das aktuelle Objekt.
        /// </summary>
        /// <param name="source">Das Objekt, von dem die PK-Werte kopiert werden sollen.</param>
        public void CopyLoadValues(MdeBelegartenFreigabeEinstellungenPositionenItem source)
        {
            // Only the loaded key is taken from source; the current values and the dirty flag stay
            // as they are. A newly built item given an existing row's loaded key is then treated
            // by an upsert as a moved row.
            _mandantLoad = source.MandantLoad;
            _kennzeichenLoad = source.KennzeichenLoad;
        }

        /// <summary>
        /// Gibt an, ob im aktuellen Objekt PK-Werte nach dem Laden vorhanden sind.
        /// </summary>
        /// <returns>True, wenn PK-Werte nach dem Laden vorhanden sind. False bei ungültigen Werten.</returns>
        public bool HasLoadValues()
        {
            // Both parts are required: a loaded Mandant without a loaded Kennzeichen counts as
            // having no loaded key.
            if (_mandantLoad == null)
                return false;
            if (_kennzeichenLoad == null)
                return false;

            return true;
        }

        /// <summary>
        /// Gibt an, ob sich ein PK-Wert im aktuellen Objekt geändert hat (True), im Gegensatz zum Wert nach dem Laden (False).
        /// </summary>
        /// <returns>True, wenn ein PK geändert wurde, andernfalls false.</returns>
        public bool HasPrimaryKeyChanged()
        {
            // Without a loaded key, the key counts as unchanged, so a never-loaded item is never
            // treated as moved. For example, loaded (1,'A') with current (1,'B') returns true, and
            // current (1,'A') returns false.
            if (!HasLoadValues())
                return false;
            // GetValueOrDefault cannot fall back to 0 here, because HasLoadValues has just
            // confirmed that the loaded Mandant is not null.
            if (!Object.Equals(_mandant, _mandantLoad.GetValueOrDefault()))
                return true;
            if (!Object.Equals(_kennzeichen, _kennzeichenLoad))
                return true;
            return false;
        }

        /// <summary>
        /// Übeprüft zwei MdeBelegartenFreigabeEinstellungenPositionenItem-Objekte auf Gleichheit.
        /// </summary>
        /// <param name="objA">Das erste MdeBelegartenFreigabeEinstellungenPositionenItem-Objekt.</param>
        /// <param name="objB">Das zweite MdeBelegartenFreigabeEinstellungenPositionenItem-Objekt.</param>
        /// <returns>True, wenn die beiden Objekte übereinstimmen, andernfalls false.</returns>
        public static bool Equals(MdeBelegartenFreigabeEinstellungenPositionenItem objA, MdeBelegartenFreigabeEinstellungenPositionenItem objB)
        {
            // Two nulls give false, not true. Otherwise the method compares the key and all
            // sixteen flags, and ignores Timestamp, Dirty and the loaded key.
            if (objA == null || objB == null)
                return false;
            if (Object.ReferenceEquals(objA, objB))
                return true;
            if (!Object.Equals(objA.Mandant, objB.Mandant))
                return false;
            if (!Object.Equals(objA.Kennzeichen, objB.Kennzeichen))
                return false;
            if (!Object.Equals(objA.Artikelnummer, objB.Artikelnummer))
                return false;
            if (!Object.Equals(objA.AuspraegungId, objB.AuspraegungId))
                return false;
            if (!Object.Equals(objA.Bezeichnung1, objB.Bezeichnung1))
                return false;
            if (!Object.Equals(objA.Bezeichnung2, objB.Bezeichnung2))
                return false;
            if (!Object.Equals(objA.Liefertermin, objB.Liefertermin))
                return false;
            if (!Object.Equals(objA.Mengeneinheit, objB.Mengeneinheit))
                return false;
            if (!Object.Equals(objA.Einzelpreis, objB.Einzelpreis))
                return false;
            if (!Object.Equals(objA.Rabatt, objB.Rabatt))
                return false;
            if (!Object.Equals(objA.Stueckliste, objB.Stueckliste))
                return false;
            if (!Object.Equals(objA.Standort, objB.Standort))
                return false;
            if (!Object.Equals(objA.Lager, objB.Lager))
                return false;
            if (!Object.Equals(objA.LagerplatzId, objB.LagerplatzId))
                return false;
            if (!Object.Equals(objA.Farbe, objB.Farbe))
                return false;
            if (!Object.Equals(objA.Charge, objB.Charge))
                return false;
            if (!Object.Equals(objA.Seriennummer, objB.Seriennummer))
                return false;
            if (!Object.Equals(objA.Versandeinheit, objB.Versandeinheit))
                return false;
            return true;
        }

        /// <summary>
        /// Erstellt eine Kopie des aktuellen MdeBelegartenFreigabeEinstellungenPositionenItem-Objekts.
        /// </summary>
        /// <returns>Ein MdeBelegartenFreigabeEinstellungenPositionenItem-Objekt.</returns>
        public MdeBelegartenFreigabeEinstellungenPositionenItem Clone()
        {
            // MemberwiseClone makes a shallow copy: the loaded key and the dirty flag are copied
            // along, and the Timestamp array is shared by reference rather than duplicated.
            MdeBelegartenFreigabeEinstellungenPositionenItem copy = (MdeBelegartenFreigabeEinstellungenPositionenItem)this.MemberwiseClone();
            return copy;
        }
        private void SetDefaultValues()
        {
            // Zero is already the default for short. Only the two true flags actually change the
            // value a new instance starts with.
            _mandant = 0;
            _artikelnummer = true;
            _auspraegungId = true;
        }
        #endregion
    }
}
