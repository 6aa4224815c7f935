/*
 * Holds one editable record for a Mandant that ties a ZonenId to a Land and the postcode texts
 * PlzVon and PlzBis, identified by Id. New instances start Dirty and, through the mandant
 * constructor, get Land "DE". Setters raise Dirty only for differing values. PlzBis can be written
 * only from inside its assembly, and Initialize and SetId skip change tracking.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class ZusatzkostenKreditorZonenPlzItem : IDisposable
    {
        #region Fields
        private bool _disposed;
        private short _mandant;
        private int _id;
        private int _zonenId;
        private string _land;
        private string _plzVon;
        private string _plzBis;
        private string _memo;
        private bool _dirty;
        #endregion //Fields

        #region Constructor
        public ZusatzkostenKreditorZonenPlzItem()
        {
            _dirty = true;
        }
        public ZusatzkostenKreditorZonenPlzItem(short mandantId)
            : this()
        {
            // Chained after the parameterless constructor, so Dirty is already true when Land
            // receives its default.
            Initialize(mandantId);
        }
        #endregion //Constructor

        #region Properties
        [SqlIgnoreProperty]
        public bool Dirty { get { return _dirty; } set { _dirty = value; } }
        [SqlColumnNameProperty("ID")]
        public int Id
        {
            get { return _id; }
            set
            {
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
        [SqlColumnNameProperty("ZonenID")]
        public int ZonenId
        {
            get { return _zonenId; }
            set
            {
                // Equals(object, object) compares the boxed ints by value, so writing the same
                // ZonenId leaves Dirty alone.
                if (Equals(_zonenId, value)) return;
                _zonenId = value;
                _dirty = true;
            }
        }
        public string Land
        {
            get { return _land; }
            set
            {
                if (string.Equals(value, _land)) return;
                _land = value;
                _dirty = true;
            }
        }
        public string PlzVon
        {
            get { return _plzVon; }
            set
            {
                // PlzVon is kept as text and compared ordinally, so "01067" and "1067" are
                // different values and replacing one with the other marks Dirty.
                if (string.Equals(value, _plzVon)) return;
                _plzVon = value;
                _dirty = true;
            }
        }
        [SqlIgnoreProperty]
        public string PlzBis
        {
            get { return _plzBis; }
            // The internal setter limits writes to this assembly but still raises Dirty on a
            // change; unlike PlzVon, the property carries SqlIgnoreProperty.
            internal set
            {
                if (string.Equals(value, _plzBis)) return;
                _plzBis = value;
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
        public void SetId(int newId)
        {
            // Sets Id without marking Dirty.
            _id = newId;
        }
        /// <summary>
        /// Sets Mandant and Land "DE" directly; ZonenId, PlzVon and PlzBis keep their current
        /// values.
        /// </summary>
        public void Initialize(short mandantId)
        {
            _mandant = mandantId;
            _land = "DE";
        }
        public override string ToString()
        {
            // Reads Land and PlzVon through their getters; PlzBis, Mandant and Memo are not shown.
            return string.Format("ID: '{0}; 'ZonenId: '{1}'; Land: '{2}'; PlzVon: '{3}'", _id, _zonenId, Land, PlzVon);
        }

        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Only sets _disposed; a second call returns immediately.
            if (_disposed) return;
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
