using System;
using System.Collections.ObjectModel;
using System.Linq;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// Sammelliste für <see cref="ZusatzkostenReferenz"/>.
    /// </summary>
    /// <seealso cref="System.Collections.ObjectModel.KeyedCollection&lt;System.String, belnetor.Sage100.Wawi.Zusatzkosten.Entities.ZusatzkostenReferenz&gt;" />
    /// <seealso cref="System.IDisposable" />
    public class ZusatzkostenReferenzCollection : KeyedCollection<string, ZusatzkostenReferenz>, IDisposable
    {
        #region Fields
        private bool _disposed;
        /// <summary>
        /// The counter only grows, so keys of removed items are never handed out again.
        /// </summary>
        private int _letzterIndex;

        #endregion //Fields

        #region Methoden
        protected override string GetKeyForItem(ZusatzkostenReferenz item)
        {
            // KeyedCollection asks for the key on insert and on replace. A keyless item gets "#n"
            // stored on itself; the third keyless item added becomes "#3".
            if (string.IsNullOrEmpty(item.CollectionKey))
            {
                _letzterIndex++;
                item.CollectionKey = "#" + _letzterIndex.ToString();
            }
            return (item.CollectionKey);
        } // protected override string GetKeyForItem(ZusatzkostenReferenz item)

        /// <summary>
        /// Adds the specified item.
        /// </summary>
        /// <param name="item">The item.</param>
        /// <exception cref="System.ArgumentNullException">item</exception>
        public new void Add(ZusatzkostenReferenz item)
        {
            if (item == null)
                throw new System.ArgumentNullException("item");
            // Any existing key is dropped, so every added item gets a fresh "#n". An item taken
            // from another collection is re-keyed here.
            if (!string.IsNullOrEmpty(item.CollectionKey))
                item.CollectionKey = string.Empty;
            base.Add(item);
        }

        public new ZusatzkostenReferenz this[int index]
        {
            get { return base[index]; }
            // Unlike Add, the setter keeps a key the new item already carries. If that key belongs
            // to another entry, the base class throws ArgumentException.
            set { base[index] = value; }
        } // public new ZusatzkostenReferenz this[int index]
        public new ZusatzkostenReferenz this[string key]
        {
            // A missing key throws KeyNotFoundException.
            get { return base[key]; }
        } // public new ZusatzkostenReferenz this[string key]

        #region Remove
        /// <summary>
        /// Entfernen per Index.
        /// </summary>
        /// <param name="index">Der Index</param>
        public void RemoveByIndex(int index)
        {
            // An index outside 0..Count-1 throws ArgumentOutOfRangeException.
            base.RemoveAt(index);
        } // public void RemoveByIndex(int index)
        /// <summary>
        /// Entfernen per Business-Key.
        /// </summary>
        /// <param name="key">Der Business-Key</param>
        public void RemoveByKey(string key)
        {
            // An unknown key makes the base Remove return false, and that result is discarded, so
            // no error is raised.
            base.Remove(key);
        } // public void RemoveByKey(string key)
        /// <summary>
        /// Entfernen per Index;übername von von <see cref="Collection"/>.
        /// </summary>
        /// <param name="index">Der Index</param>
        public new void Remove(int index)
        {
            RemoveByIndex(index);
        } // public new void Remove(int index)
        /// <summary>
        /// Entfernen per Business-Key;übername von von <see cref="Collection"/>.
        /// </summary>
        /// <param name="key">Der Business-Key</param>
        public new void Remove(string key)
        {
            RemoveByKey(key);
        } // public new void Remove(string key)
        /// <summary>
        /// Entfernen per Index;übername von von <see cref="Collection"/>.
        /// </summary>
        /// <param name="index">Der Index</param>
        public new void RemoveAt(int index)
        {
            RemoveByIndex(index);
        } // public new void RemoveAt(int index)
        #endregion //Remove

        /// <summary>
        /// Überprüft, ob die Kollektion ein bestimmtes Element enthält.
        /// </summary>
        /// <param name="typ">Der Referenztyp des zu ueberpruefenden Elements.</param>
        /// <param name="belId">Die Beleg-ID des zu ueberpruefenden Elements.</param>
        /// <param name="belPosId">Die Belegpositions-ID des zu ueberpruefenden Elements.</param>
        /// <returns>
        ///   <c>true</c> wenn das Element in der Kollektion vorhanden ist, ansonsten <c>false</c>.
        /// </returns>
        public bool Contains(string typ, int belId, int belPosId)
        {
            // Linear search by type, BelId and BelPosId, not by CollectionKey. Only the type
            // comparison ignores case.
            return this.Any(p => p.ReferenzBelId == belId && p.ReferenzBelPosId == belPosId && string.Equals(p.ReferenzTyp, typ, StringComparison.InvariantCultureIgnoreCase));
        } // public bool Contains(string typ, int belId, int belPosId)
        #endregion //Methoden

        #region IDisposable
        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Repeated calls return here, so Dispose can be called more than once.
            if (_disposed) return;
            if (disposing)
            {
                //dispose managed state (managed objects).
                this.Clear();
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
        #endregion //IDisposable
    }
}
