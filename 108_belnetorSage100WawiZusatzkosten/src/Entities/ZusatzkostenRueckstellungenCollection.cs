using System;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// Speichert Elemente vom Typ <see cref="ZusatzkostenRueckstellungenItem"/>
    /// </summary>
    public class ZusatzkostenRueckstellungenCollection : KeyedCollection<string, ZusatzkostenRueckstellungenItem>, IDisposable
    {
        #region Methods (8)

        // Public Methods (4)

        /// <summary>
        /// Fügt ein neues Element vom Typ <see cref="ZusatzkostenRueckstellungenItem"/> hinzu
        /// </summary>
        /// <param name="item"></param>
        public new void Add(ZusatzkostenRueckstellungenItem item)
        {
            //Abfrage, ob CollectionKey leer ist
            if (!string.IsNullOrEmpty(item.CollectionKey))
                //leeren, da der Schlüssel später erzeugt wird
                item.CollectionKey = string.Empty;

            //Element hinzufügen
            base.Add(item);
        }

        /// <summary>
        /// Entfernt das <see cref="ZusatzkostenRueckstellungenItem"/> anhand des eindeutigen SchlŸssels
        /// </summary>
        /// <param name="key">der Schlüssel des TWawiZusatzkostenRueckstellungen</param>
        public void RemoveByKey(string key)
        {
            //Element entfernen
            Remove(key);
        }

        // Protected Methods (2)

        /// <summary>
        /// Gibt einen eindeutigen SchlŸssel für das Element in der Collection zurŸck
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        protected override string GetKeyForItem(ZusatzkostenRueckstellungenItem item)
        {
            //Abfrage, ob CollectionKey leer ist
            if (string.IsNullOrEmpty(item.CollectionKey))
            {
                //_letzterIndex um 1 erhöhen
                _letzterIndex++;
                //CollectionKey erzeugen (#1)
                item.CollectionKey = string.Format("#{0}", _letzterIndex.ToString());
            }

            // Keys run "#1", "#2", and so on per collection instance. Numbers freed by removal are
            // never reused, so a key never comes back within one instance.
            return item.CollectionKey;
        }

        /// <summary>
        /// Gibt die Ressourcen frei
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // Dispose runs only once.
            if (!_disposedValue)
            {
                // ClearItems also empties the key lookup. The counter is not reset, so later
                // additions continue the numbering.
                if (disposing)
                {
                    //Liste leeren
                    ClearItems();
                }
            }

            _disposedValue = true;
        }
        #endregion Methods

        #region IDisposable Members

        #region Fields (2)

        /// <summary>Ist diese Collection schon freigegeben worden?</summary>
        private bool _disposedValue;
        /// <summary>zuletzt vergebene laufende Nummer für den Schlüssel</summary>
        private int _letzterIndex;
        #endregion Fields

        #region Methods (1)

        // Public Methods (1)

        /// <summary>
        /// Gibt die Ressourcen frei
        /// </summary>
        public void Dispose()
        {
            //Ressourcen freigeben
            Dispose(true);
            //Finalisierung f├╝r dieses Objekt unterdr├╝cken
            GC.SuppressFinalize(this);
        }

        #endregion Methods

        #endregion IDisposable Members
    }
}
