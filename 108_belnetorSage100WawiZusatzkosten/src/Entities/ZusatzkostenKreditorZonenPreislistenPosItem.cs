/*
 * Holds one editable price line for a Mandant, identified by Id: the PreislistenId it carries, a
 * Kostenart, and the decimals AbMenge and Einzelpreis. Dirty starts true and setters raise it only
 * for real changes. Initialize and SetId write fields directly and leave Dirty as it is.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class ZusatzkostenKreditorZonenPreislistenPosItem : IDisposable
    {
        #region Fields
        private bool _disposed;
        private short _mandant;
        private int _id;
        private int _preislistenId;
        private string _kostenart;
        private decimal _abMenge;
        private decimal _einzelpreis;
        private bool _dirty;
        #endregion //Fields

        #region Constructor
        public ZusatzkostenKreditorZonenPreislistenPosItem()
        {
            // Marks a fresh instance as unsaved, since setting AbMenge or Einzelpreis to 0 would
            // equal the default and not raise Dirty.
            _dirty = true;
        }
        public ZusatzkostenKreditorZonenPreislistenPosItem(short mandantId)
            : this()
        {
            // Chained after the parameterless constructor, so Kostenart "*" is set on an instance
            // that is already Dirty.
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
        [SqlColumnNameProperty("PreislistenID")]
        public int PreislistenId
        {
            get { return _preislistenId; }
            set
            {
                // Compares the boxed ints by value; writing the current PreislistenId changes
                // nothing.
                if (Equals(_preislistenId, value)) return;
                _preislistenId = value;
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
        public decimal AbMenge
        {
            get { return _abMenge; }
            set
            {
                // decimal.Equals ignores scale, so 10.0 replacing 10.00 counts as unchanged: Dirty
                // is not raised and the old scale stays stored.
                if (decimal.Equals(value, _abMenge)) return;
                _abMenge = value;
                _dirty = true;
            }
        }
        public decimal Einzelpreis
        {
            get { return _einzelpreis; }
            set
            {
                // Same scale-blind comparison as AbMenge, so 2.5 and 2.50 count as equal.
                if (decimal.Equals(value, _einzelpreis)) return;
                _einzelpreis = value;
                _dirty = true;
            }
        }
        #endregion //Properties

        #region Methoden
        public void SetId(int newId)
        {
            // Assigns Id directly; Dirty stays as it is.
            _id = newId;
        }
        /// <summary>
        /// Sets Mandant and Kostenart "*"; AbMenge and Einzelpreis stay 0 on a new instance.
        /// </summary>
        public void Initialize(short mandantId)
        {
            _mandant = mandantId;
            _kostenart = "*";
        }
        public override string ToString()
        {
            // Lists every field except Mandant.
            return string.Format("ID: '{0}'; PreislistenId: '{1}'; Kostenart: '{2}'; AbMenge: '{3}'; Einzelpreis: '{4}'", _id, _preislistenId, _kostenart, _abMenge, _einzelpreis);
        }

        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Only marks disposal; a second call returns early.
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
