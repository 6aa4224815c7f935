using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// Header of a charge area. The document-type, delivery-term and shipping-method entries refer
    /// to its Id through their ZusatzkostenBereichId. Dirty tells whether it differs from what was
    /// last loaded or saved.
    /// </summary>
    public class ZusatzkostenBereichItem : IDisposable
    {
        private bool _disposed;
        private short _mandant;
        private int _id;
        private string _bereich;
        private string _bezeichnung;
        private bool _aktiv;
        private string _memo;
        private bool _dirty;

        /// <summary>
        /// A new area counts as unsaved until a caller clears Dirty.
        /// </summary>
        public ZusatzkostenBereichItem()
        {
            _dirty = true;
        }

        public ZusatzkostenBereichItem(short mandantId)
            : this()
        {
            // Initialize assigns the fields directly, so Dirty keeps the value set by the chained
            // constructor.
            Initialize(mandantId);
        }

        [SqlIgnoreProperty]
        public bool Dirty { get { return _dirty; } set { _dirty = value; } }

        #region utilized properties refering to the entity´s underlying Table representation

        /// <summary>
        /// Get or set the entity´s value of Id refering to the underlying table column named "ID".
        /// </summary>
        [SqlColumnNameProperty("ID")]
        public int Id
        {
            get { return _id; }
            set
            {
                // The setters mark the area dirty only on a real change. Assigning the current
                // value leaves Dirty unchanged.
                if (Equals(value, _id)) return;

                _id = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Get or set the entity´s value of Mandant refering to the underlying table column named "Mandant".
        /// </summary>
        public Int16 Mandant
        {
            get { return _mandant; }
            set
            {
                if (Equals(value, _mandant)) return;

                _mandant = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Get or set the entity´s value of Bereich refering to the underlying table column named "Bereich".
        /// </summary>
        public string Bereich
        {
            get { return _bereich; }
            set
            {
                // string.Equals compares ordinally and case-sensitively, so a change in letter
                // case alone marks the area dirty. Null equals null.
                if (string.Equals(value, _bereich)) return;

                _bereich = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Get or set the entity´s value of Bezeichnung refering to the underlying table column named "Bezeichnung".
        /// </summary>
        public string Bezeichnung
        {
            get { return _bezeichnung; }
            set
            {
                if (string.Equals(value, _bezeichnung)) return;

                _bezeichnung = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Get or set the entity´s value of Aktiv refering to the underlying table column named "Aktiv".
        /// </summary>
        public bool Aktiv
        {
            get { return _aktiv; }
            set
            {
                // Equals boxes both bools but compares their values, so setting the same flag
                // again does not mark the area dirty.
                if (Equals(value, _aktiv)) return;

                _aktiv = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Get or set the entity´s value of Memo refering to the underlying table column named "Memo".
        /// </summary>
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

        #endregion

        /// <summary>
        /// Sets the Id without touching Dirty, unlike the Id setter.
        /// </summary>
        public void SetId(int newId)
        {
            _id = newId;
        }

        public void Initialize(short mandantId)
        {
            _mandant = mandantId;
            // New areas start active. Bereich, Bezeichnung and Memo stay null until set.
            _aktiv = true;
        }

        public override string ToString()
        {
            return string.Format("ID: '{0}; 'Bereich: '{1}' ({2}); Aktiv: '{3}'",
                _id, _bereich, _bezeichnung, _aktiv);
        }

        #region IDisposable-Methoden

        /// <summary>
        /// Disposing only records the state. Repeated calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;

            _disposed = true;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
