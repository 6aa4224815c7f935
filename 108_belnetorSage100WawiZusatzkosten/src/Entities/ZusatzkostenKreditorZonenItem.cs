/*
 * Holds one editable record for a Mandant that pairs a Kreditor with a Zone, its Bezeichnung and
 * Gruppe, plus a Memo, identified by Id. Dirty starts true and setters raise it again only for a
 * differing value. Initialize and SetId bypass the setters and leave Dirty alone.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class ZusatzkostenKreditorZonenItem : IDisposable
    {
        #region Fields
        private bool _disposed;
        private short _mandant;
        private int _id;
        private string _kreditor;
        private string _zone;
        private string _bezeichnung;
        private string _gruppe;
        private string _memo;
        private bool _dirty;
        #endregion //Fields

        #region Constructor
        public ZusatzkostenKreditorZonenItem()
        {
            _dirty = true;
        }
        public ZusatzkostenKreditorZonenItem(short mandantId)
            : this()
        {
            // Called after the parameterless constructor, so Dirty is already true when Kreditor
            // gets its default.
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
        public string Kreditor
        {
            get { return _kreditor; }
            set
            {
                // string.Equals compares ordinally and case-sensitively, so changing "a" to "A"
                // marks Dirty.
                if (string.Equals(value, _kreditor)) return;
                _kreditor = value;
                _dirty = true;
            }
        }
        public string Zone
        {
            get { return _zone; }
            set
            {
                if (string.Equals(value, _zone)) return;
                _zone = value;
                _dirty = true;
            }
        }
        public string Bezeichnung
        {
            get { return _bezeichnung; }
            set
            {
                // Uses object.Equals with the old value first; for two strings this still ends in
                // ordinal, case-sensitive string equality, so it behaves like the other string
                // setters, including null matching only null.
                if (Equals(_bezeichnung, value)) return;
                _bezeichnung = value;
                _dirty = true;
            }
        }
        public string Gruppe
        {
            get { return _gruppe; }
            set
            {
                if (string.Equals(value, _gruppe)) return;
                _gruppe = value;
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
        /// Writes Id directly, leaving Dirty as it is.
        /// </summary>
        public void SetId(int newId)
        {
            _id = newId;
        }
        /// <summary>
        /// Sets only Mandant and Kreditor "*"; Zone, Bezeichnung and Gruppe stay null on a new
        /// instance.
        /// </summary>
        public void Initialize(short mandantId)
        {
            _mandant = mandantId;
            _kreditor = "*";
        }
        public override string ToString()
        {
            // Puts Bezeichnung in brackets after Zone; Mandant and Memo are left out.
            return string.Format("ID: '{0}; 'Zone: '{1}' ({2}); Gruppe: '{3}'; Kreditor: '{4}'", _id, _zone, _bezeichnung, _gruppe, _kreditor);
        }

        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Only records disposal; repeated calls return early and no field is cleared.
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
