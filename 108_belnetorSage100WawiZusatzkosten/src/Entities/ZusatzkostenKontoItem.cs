/*
 * Holds one editable record of Kto, KtoGruppe, Aktiv and Memo for a Mandant, identified by Id.
 * Dirty starts true in the constructor, and each setter raises it again only when the value really
 * changes. Initialize and SetId write fields directly and never touch Dirty.
 */
using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class ZusatzkostenKontoItem : IDisposable
    {
        #region Fields
        private bool _disposed;
        private short _mandant;
        private int _id;
        private string _kto;
        private string _ktoGruppe;
        private bool _aktiv;
        private string _memo;
        private bool _dirty;
        #endregion //Fields

        #region Constructor
        public ZusatzkostenKontoItem()
        {
            // Marks a fresh instance as unsaved even though no setter has reported a change yet.
            _dirty = true;
        }
        public ZusatzkostenKontoItem(short mandantId)
            : this()
        {
            // Runs after the parameterless constructor, so the defaults from Initialize land on an
            // instance that is already Dirty.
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
        public string Kto
        {
            get { return _kto; }
            set
            {
                // Ordinal, case-sensitive comparison: writing the same text again is ignored,
                // while replacing "" with null marks Dirty.
                if (string.Equals(value, _kto)) return;
                _kto = value;
                _dirty = true;
            }
        }
        public string KtoGruppe
        {
            get { return _ktoGruppe; }
            set
            {
                if (string.Equals(value, _ktoGruppe)) return;
                _ktoGruppe = value;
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
        /// Assigns Id without raising Dirty, in contrast to the Id setter.
        /// </summary>
        public void SetId(int newId)
        {
            _id = newId;
        }
        /// <summary>
        /// Sets Mandant, Aktiv true, and both Kto and KtoGruppe to "*"; Id and Memo keep their
        /// current values.
        /// </summary>
        public void Initialize(short mandantId)
        {
            _mandant = mandantId;
            _aktiv = true;
            _kto = "*";
            _ktoGruppe = "*";
        }
        public override string ToString()
        {
            // Mandant and Memo are not included in the text.
            return string.Format("ID: '{0}; Kto: '{1}'; 'KtoGruppe: '{2}'; 'Aktiv: '{3}'", _id, _kto, _ktoGruppe, _aktiv);
        }

        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Only flips _disposed; a repeated call returns at once and nothing is released or
            // cleared.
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
