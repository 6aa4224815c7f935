using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// One shipping-method entry of a charge area, linked to the area through
    /// ZusatzkostenBereichId. Dirty tells whether it differs from what was last loaded or saved.
    /// </summary>
    public class ZusatzkostenBereicheVersandartenItem : IDisposable
    {
        private bool _disposed;
        private short _mandant;
        private int _id;
        private string _versandart;
        private int _zusatzkostenBereichId;
        private bool _dirty;

        /// <summary>
        /// A new entry counts as unsaved until a caller clears Dirty.
        /// </summary>
        public ZusatzkostenBereicheVersandartenItem()
        {
            _dirty = true;
        }

        public ZusatzkostenBereicheVersandartenItem(short mandantId)
            : this()
        {
            // Initialize assigns the fields directly and leaves Dirty set by the chained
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
                // The setters mark the entry dirty only on a real change. Assigning the current
                // value leaves Dirty as it is.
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
        /// Get or set the entity´s value of Versandart refering to the underlying table column named "Versandart".
        /// </summary>
        public string Versandart
        {
            get { return _versandart; }
            set
            {
                // The comparison is ordinal and case-sensitive, so a change in letter case alone
                // marks the entry dirty. Null equals null.
                if (string.Equals(value, _versandart)) return;

                _versandart = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Get or set the entity´s value of ZusatzkostenBereichId refering to the underlying table column named "ZusatzkostenBereichID".
        /// </summary>
        [SqlColumnNameProperty("ZusatzkostenBereichID")]
        public int ZusatzkostenBereichId
        {
            get { return _zusatzkostenBereichId; }
            set
            {
                if (Equals(_zusatzkostenBereichId, value)) return;

                _zusatzkostenBereichId = value;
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
            // A new entry starts with "*" instead of null.
            _versandart = "*";
        }

        public override string ToString()
        {
            return string.Format("ID: '{0}; ZkBereichId: '{1}'; 'Versandart: '{2}'",
                                 _id, _zusatzkostenBereichId, _versandart);
        }

        #region IDisposable-Methoden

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
