/*
 * Holds one editable record of Artikelnummer, Kostenart, Kreditor, Betrag, Prozentsatz, Sachkonto,
 * Gegenkonto, Aktiv and Memo for a Mandant, identified by Id and carrying a ZusatzkostenKontoId. A
 * new instance starts with Dirty true, and the mandant constructor then seeds defaults through
 * Initialize. Every public setter compares the new value with the stored one and sets Dirty only
 * when they differ. Initialize and both SetId overloads write the fields directly and leave Dirty
 * as it is, and nothing in this class sets Dirty back to false.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class ZusatzkostenKontoArtikelItem : IDisposable
    {
        #region Fields
        /// <summary>
        /// Set by Dispose(bool) so that any later Dispose call returns at once.
        /// </summary>
        private bool _disposed;
        private string _collectionKey;
        private short _mandant;
        private int _id;
        private int _zusatzkostenKontoId;
        private string _artikelnummer;
        private string _kostenart;
        private string _kreditor;
        private decimal _betrag;
        private decimal _prozentsatz;
        private string _sachkonto;
        private string _gegenkonto;
        private bool _aktiv;
        private string _memo;
        private bool _dirty;
        #endregion //Fields

        #region Constructor
        public ZusatzkostenKontoArtikelItem()
        {
            // Marks a fresh instance as unsaved, because the setters alone would miss it:
            // assigning Betrag = 0 to a new instance equals the field default and would not raise
            // Dirty.
            _dirty = true;
        }
        public ZusatzkostenKontoArtikelItem(short mandantId)
            : this()
        {
            // Runs after the chained parameterless constructor, so Dirty is already true and the
            // direct field writes in Initialize do not touch it.
            Initialize(mandantId);
        }
        #endregion //Constructor

        #region Properties
        [SqlIgnoreProperty]
        public string CollectionKey { get { return _collectionKey; } protected internal set { _collectionKey = value; } }
        [SqlIgnoreProperty]
        public bool Dirty { get { return _dirty; } set { _dirty = value; } }
        [SqlColumnNameProperty("ID")]
        public int Id
        {
            get { return _id; }
            set
            {
                // Equals(object, object) boxes both ints and compares their values, so writing the
                // current Id again leaves Dirty untouched.
                if (Equals(value, _id)) return;
                _id = value;
                _dirty = true;
            }
        }
        public short Mandant
        {
            get { return _mandant; }
            set
            {
                if (Equals(value, _mandant)) return;
                _mandant = value;
                _dirty = true;
            }
        }
        [SqlColumnNameProperty("ZusatzkostenKontoID")]
        public int ZusatzkostenKontoId
        {
            get { return _zusatzkostenKontoId; }
            set
            {
                if (Equals(value, _zusatzkostenKontoId)) return;
                _zusatzkostenKontoId = value;
                _dirty = true;
            }
        }
        public string Artikelnummer
        {
            get { return _artikelnummer; }
            set
            {
                // string.Equals is ordinal and case-sensitive: changing "abc" to "ABC" marks
                // Dirty, and null equals only null, so replacing "" with null also marks Dirty.
                if (string.Equals(value, _artikelnummer)) return;
                _artikelnummer = value;
                _dirty = true;
            }
        }
        public string Kostenart
        {
            get { return _kostenart; }
            set
            {
                if (string.Equals(value, _kostenart)) return;
                _kostenart = value;
                _dirty = true;
            }
        }
        public string Kreditor
        {
            get { return _kreditor; }
            set
            {
                if (string.Equals(value, _kreditor)) return;
                _kreditor = value;
                _dirty = true;
            }
        }
        public decimal Betrag
        {
            get { return _betrag; }
            set
            {
                // Decimal equality ignores scale, so setting 5.00 over a stored 5.0 counts as no
                // change: Dirty is not raised and the stored value keeps its old scale.
                if (Equals(value, _betrag)) return;
                _betrag = value;
                _dirty = true;
            }
        }
        public decimal Prozentsatz
        {
            get { return _prozentsatz; }
            set
            {
                if (Equals(value, _prozentsatz)) return;
                _prozentsatz = value;
                _dirty = true;
            }
        }
        public string Sachkonto
        {
            get { return _sachkonto; }
            set
            {
                if (string.Equals(value, _sachkonto)) return;
                _sachkonto = value;
                _dirty = true;
            }
        }
        public string Gegenkonto
        {
            get { return _gegenkonto; }
            set
            {
                if (string.Equals(value, _gegenkonto)) return;
                _gegenkonto = value;
                _dirty = true;
            }
        }
        public bool Aktiv
        {
            get { return _aktiv; }
            set
            {
                if (Equals(value, _aktiv)) return;
                _aktiv = value;
                _dirty = true;
            }
        }
        public string Memo
        {
            get { return _memo; }
            set
            {
                if (string.Equals(value, _memo)) return;
                _memo = value;
                _dirty = true;
            }
        }
        #endregion //Properties

        #region Methoden
        /// <summary>
        /// Writes Id without touching Dirty, unlike the Id setter.
        /// </summary>
        public void SetId(int newId)
        {
            _id = newId;
        }
        /// <summary>
        /// Overwrites Id and ZusatzkostenKontoId together, also leaving Dirty unchanged.
        /// </summary>
        public void SetId(int newId, int newZusatzkostenKontoId)
        {
            _id = newId;
            _zusatzkostenKontoId = newZusatzkostenKontoId;
        }
        /// <summary>
        /// Sets Mandant, Aktiv true and Kreditor "*" by direct field writes; calling it on an
        /// existing instance overwrites these three without marking Dirty, and all other fields
        /// keep their values.
        /// </summary>
        public void Initialize(short mandantId)
        {
            _mandant = mandantId;
            _aktiv = true;
            _kreditor = "*";
        }
        public override string ToString()
        {
            // Builds the text from two string.Format calls; Mandant, Sachkonto, Gegenkonto, Aktiv
            // and Memo are not part of it.
            return string.Format("ID: '{0}; ZKKtoID: '{1}'; 'Artikelnummer: '{2}'; 'Kostenart: '{3}'", _id, _zusatzkostenKontoId, _artikelnummer, _kostenart)
                + string.Format("; 'Kreditor: '{0}'; 'Betrag: '{1}'; 'Prozentsatz: '{2}'", _kreditor, _betrag, _prozentsatz);
        }

        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // The _disposed guard makes repeated calls no-ops; the disposing branch releases
            // nothing, so fields stay readable and writable afterwards.
            if (_disposed) return;
            if (disposing)
            {
            }

            _disposed = true;
        }
        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        public void Dispose()
        {
            // Bereinigungscode in Dispose(bool disposing) weiter oben ändern.
            Dispose(true);

            // auskommentieren, wenn der Finalizer überschrieben wird.
            GC.SuppressFinalize(this);
        }
        #endregion //Methoden
    }
}
