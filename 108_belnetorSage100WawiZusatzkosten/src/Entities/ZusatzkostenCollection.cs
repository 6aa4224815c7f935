using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// Charges of one document, keyed by CollectionKey. The key is assigned by the collection, so
    /// callers cannot choose it.
    /// </summary>
    public class ZusatzkostenCollection : System.Collections.ObjectModel.KeyedCollection<string, ZusatzkostenItem>, IDisposable
    {

        #region Field-Deklarationen
        private bool _disposed;
        private int _letzterIndex;
        private bool _dirty;
        private string _footprint = string.Empty;
        #endregion

        #region Konstruktoren

        public ZusatzkostenCollection()
        {
            _dirty = true;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Gibt den Zustand der Collection zurück ob Sie gespeichert oder neu geladen werden muss. Oder setzt diesen.
        /// </summary>
        public bool Dirty
        {
            // Once any item is dirty, the collection itself becomes dirty. It stays dirty until a
            // caller sets false, even if the item is later cleared.
            get
            {
                if (!_dirty)
                {
                    foreach (ZusatzkostenItem zusatzkostenItem in Items)
                    {
                        if (zusatzkostenItem.Dirty)
                        {
                            _dirty = true;
                            break;
                        }

                    }
                }

                return _dirty;
            }
            set
            {
                // Only clearing cascades. Setting true does not mark the items.
                if (!value)
                {
                    foreach (ZusatzkostenItem zusatzkostenItem in Items)
                        zusatzkostenItem.Dirty = value;
                }
                _dirty = value;
            }
        }

        #endregion

        #region Methoden

        #region Implemented abstract methods

        /// <summary>
        /// KeyedCollection asks for the key on every insert and replace. A blank key gets the next
        /// "#n", for example "#1", "#2", "#3". _letzterIndex is never reset, not even by Clear, so
        /// keys are not reused during the collection's life.
        /// </summary>
        protected override string GetKeyForItem(ZusatzkostenItem zkItem)
        {
            //wenn der Key leer ist, dann ist das neu. Neue Keys vergeben.
            if (string.IsNullOrEmpty(zkItem.CollectionKey))
            {
                _letzterIndex = _letzterIndex + 1;
                // The key is written back into the item, so later lookups return the same key.
                zkItem.CollectionKey = "#" + _letzterIndex;
            }

            return zkItem.CollectionKey;
        }

        public void SetParentReference(ZusatzkostenItem zkItem, bool resetSerialisierung)
        {
            zkItem.ParentCollection = this;
            if (resetSerialisierung)
                zkItem.SerialisierungAkiv = false;
        }

        public void ResetParentReference(bool mitSerialisierung, bool deep)
        {
            foreach (ZusatzkostenItem zk in this)
            {
                if (deep)
                    zk.ResetParentReference(mitSerialisierung, true);
                zk.ParentCollection = null;
                if (mitSerialisierung)
                    zk.SerialisierungAkiv = true;
            }
        }

        #endregion

        /// <summary>
        /// Fügt der Collection einen Eintrag hinzu.
        /// </summary>
        /// <param name="zkItem">Das ZusatzkostenItem welches hinzugefügt werden soll</param>
        public void Add(ZusatzkostenItem zkItem)
        {
            if (!(zkItem.ParentCollection == this))
                zkItem.ParentCollection = this;
            // Clearing the key forces a fresh key from this collection. An item taken from another
            // collection therefore loses its old key.
            if (!string.IsNullOrEmpty(zkItem.CollectionKey))
                zkItem.CollectionKey = string.Empty;
            base.Add(zkItem);

            _dirty = true;
        }

        /// <summary>
        /// Gibt einen Eintrag der Collection anhand des Index zurück oder setzt ihn.
        /// </summary>
        public new ZusatzkostenItem this[int index]
        {
            get { return (Items[index]); }
            // A replacement with a non-blank CollectionKey keeps that key. ParentCollection and
            // Dirty are not changed here.
            set { base[index] = value; }
        }

        /// <summary>
        /// Gibt einen Eintrag der Collection anhand des CollectionKeys zurück.
        /// </summary>
        public new ZusatzkostenItem this[string key]
        {
            get { return base[key]; }
        }


        /// <summary>
        /// Entfernt einen Zusatzkosten in einer Collection anhand des Indexwert
        /// </summary>
        /// <param name="index">CollectionIndex</param>
        public void RemoveByIndex(int index)
        {
            base.RemoveAt(index);

            _dirty = true;
        }

        /// <summary>
        /// Entfernt einen Zusatzkosten in einer Collection anhand des CollectionKeys
        /// </summary>
        /// <param name="key">CollectionKey</param>
        public void RemoveByKey(string key)
        {
            base.Remove(key);

            _dirty = true;
        }

        /// <summary>
        /// überschreibt die Geerbte Methode und ruft eine Erweiterte Methode auf, um _dirty zu setzen
        /// </summary>
        /// <param name="index">CollectionIndex</param>
        public new void Remove(int index)
        {
            // These members hide the base members with new. A call through a Collection reference
            // therefore goes to the base method and does not mark the collection dirty.
            RemoveByIndex(index);
        }

        /// <summary>
        /// überschreibt die Geerbte Methode und ruft eine Erweiterte Methode auf, um _dirty zu setzen
        /// </summary>
        /// <param name="key">CollectionKey</param>
        public new void Remove(string key)
        {
            RemoveByKey(key);
        }

        /// <summary>
        /// überschreibt die Geerbte Methode und ruft eine Erweiterte Methode auf, um _dirty zu setzen
        /// </summary>
        /// <param name="index">CollectionIndex</param>
        public new void RemoveAt(int index)
        {
            RemoveByIndex(index);
        }

        /// <summary>
        /// Setzt die Collection auf ihren Initialzustand zurück
        /// </summary>
        /// <returns>True wenn Funktion erfolgreich</returns>
        public bool Initialize()
        {
            try
            {
                // After clearing, the empty collection counts as saved. On failure the exception
                // is logged and rethrown.
                this.Clear();

                _dirty = false;
                return true;
            }
            catch (Exception exp)
            {
                TraceLog.LogException(exp);
                throw;
            }
        }

        /// <summary>
        /// clone eine Ganze Liste
        /// </summary>
        /// <returns></returns>
        public ZusatzkostenCollection Clone()
        {
            try
            {

                // The copy is dirty from its constructor. Add gives the copied items new keys from
                // "#1" upward, so originals with other keys compare unequal when mitCollectionKey
                // is true.
                ZusatzkostenCollection Template = new ZusatzkostenCollection();
                foreach (ZusatzkostenItem SourceTemplate in this)
                {
                    ZusatzkostenItem newItem = SourceTemplate.Clone(Template);
                    Template.Add(newItem);
                }

                return Template;

            }
            catch (Exception exp)
            {
                TraceLog.LogException(exp);
                throw;
            }
        }

        /// <summary>
        /// prüft die instanz ob das angegebene Objekt das gleiche ist.
        /// </summary>
        /// <param name="obj">das zu prüfende Objekt</param>
        /// <returns>true wenn gleich sonst false</returns>
        public virtual bool Equals(ZusatzkostenCollection obj, bool mitCollectionKey, bool deep)
        {
            if (obj == null) return false;

            return Equals(obj, this, mitCollectionKey, deep);
        }

        /// <summary>
        /// Prüft ob 2 Objekte die gleichen werte enthalten
        /// </summary>
        /// <param name="objA">Das erste Objekt</param>
        /// <param name="objB">Das 2. Objekt</param>
        /// <returns>true wenn 2 gleich sonst false</returns>
        public static bool Equals(ZusatzkostenCollection objA, ZusatzkostenCollection objB, bool mitCollectionKey, bool deep)
        {
            try
            {
                // Two nulls count as equal. Items are compared by position, so the same charges in
                // a different order are unequal.
                if (objA == null && objB == null) return true;

                if (objA == null || objB == null) return false;

                if (ReferenceEquals(objA, objB)) return true;

                if (objA.Count != objB.Count) return false;

                for (int itemIndex = 0; itemIndex < objA.Count; itemIndex++)
                {
                    if (!objA[itemIndex].Equals(objB[itemIndex], mitCollectionKey, deep))
                        return false;
                }



                return true;
            }
            catch (Exception exp)
            {
                TraceLog.LogException(exp);
                throw;
            }
        }

        public void RefreshItemId()
        {
            foreach (ZusatzkostenItem zkItem in this)
            {
                // Ids become positions counting from 1, in the current order. IndexOf searches the
                // list for each item.
                zkItem.SetId(this.IndexOf(zkItem) + 1);
            }
        }

        public string Footprint
        {
            get { return _footprint; }
        }

        /// <summary>
        /// Footprint stays empty until this is called. Comparing a stored footprint with
        /// GetFootprint for the same document reveals changes to the document or to the charges.
        /// </summary>
        public void SetFootprint(Mandant man, Beleg beleg)
        {
            _footprint = GetFootprint(man, beleg);
        }

        public string GetFootprint(Mandant man, Beleg beleg)
        {
            // Without a client or document the footprint is empty, not an exception.
            if (man == null) return string.Empty;
            if (beleg == null) return string.Empty;
            
            StringBuilder zkBuilder = new StringBuilder();
            try
            {

                zkBuilder.AppendFormat("Belegart: {0};", beleg.Belegart.Kennzeichen);
                zkBuilder.AppendFormat("Lieferbedingung: {0};", beleg.Lieferbedingung);
                zkBuilder.AppendFormat("Versandart: {0};", beleg.Versand);
                // AppendFormat uses the current culture, so dates and decimals are written
                // differently under other culture settings.
                zkBuilder.AppendFormat("Liefertermin: {0};", beleg.Liefertermin);
                zkBuilder.AppendFormat("Konto: {0};", beleg.A0Konto);
                zkBuilder.AppendFormat("KontoGruppe: {0};", beleg.Kontogruppe);
                // The A1 address is used when either its country or its postal code is filled.
                // Only when both are blank does the A0 address apply.
                if (string.IsNullOrWhiteSpace(beleg.A1Land) && string.IsNullOrWhiteSpace(beleg.A1Postleitzahl))
                {
                    zkBuilder.AppendFormat("Land: {0};", beleg.A0Land);
                    zkBuilder.AppendFormat("Plz: {0};", beleg.A0Postleitzahl);
                }
                else
                {
                    zkBuilder.AppendFormat("Land: {0};", beleg.A1Land);
                    zkBuilder.AppendFormat("Plz: {0};", beleg.A1Postleitzahl);
                }
                // Only article positions take part, so changes to other position types do not
                // alter the footprint.
                IList<BelegPosition> posList = beleg.Positionen.Where(x => x.Positionstyp == Positionstyp.Artikel).ToList();
                foreach (BelegPosition pos in posList)
                {
                    zkBuilder.AppendFormat("Pos.: {0};", pos.Positionsnummer);
                    zkBuilder.AppendFormat("Artikel: {0};", pos.Artikelnummer);
                    zkBuilder.AppendFormat("MengeBasis: {0};", pos.MengeBasis);
                    zkBuilder.AppendFormat("Wert: {0};", pos.GesamtpreisInternEW);
                    zkBuilder.AppendFormat("Gewicht: {0};", BasicFunctions.ArtikelGewicht(man, pos.Artikelnummer, pos.AuspraegungsHandle));
                }

                IList<ZusatzkostenItem> zkList = this.ToList();
                zkBuilder.AppendFormat("ZkAnzahl: {0};", zkList.Count);
                // Count and sums are included so that added, removed or recalculated charges
                // change the footprint.
                decimal zkSum = zkList.Sum(p => p.UmlageBasis);
                zkBuilder.AppendFormat("ZkUmlageBasisSum: {0};", zkSum);
                zkSum = zkList.Sum(p => p.GesamtBetragEw);
                zkBuilder.AppendFormat("ZkGesamtBetragEwSum: {0};", zkSum);
                return zkBuilder.ToString();
            }
            catch (Exception exp)
            {
                TraceLog.LogException(exp);
                throw;
            }
        }

        #endregion

        #region IDisposable-Methoden

        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;

            if (disposing)
            {
                // The items are disposed before the list is emptied. The _disposed flag makes
                // later calls do nothing.
                foreach (ZusatzkostenItem zk in Items)
                    zk.Dispose();

                Clear();
            }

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
