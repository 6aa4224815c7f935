using System;
using System.Collections.ObjectModel;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using System.Linq;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
	/// <summary>
	/// Auflistung von Zusatzkosten in einer KeyedCollection.
	/// Schl├╝ssel ist CollectionKey des ZusatzkostenReferenzErfassungZkItems
	/// </summary>
	public class ZusatzkostenReferenzErfassungZkCollection : KeyedCollection<string, ZusatzkostenReferenzErfassungZkItem>, IDisposable
	{
		#region Members
		/*Protected Overrides*/
		/// <summary>
		/// Schl├╝sselwert f├╝r das <paramref name="item"/> ermitteln
		/// </summary>
		/// <param name="item">Element in Collection</param>
		/// <returns>Eindeutiger Schl├╝ssel f├╝r Element in Collection</returns>
		protected override string GetKeyForItem(ZusatzkostenReferenzErfassungZkItem item)
		{
			//Abfrage, ob CollectionKey leer ist
			if (string.IsNullOrEmpty(item.CollectionKey))
				//CollectionKey erzeugen
				item.CollectionKey = Guid.NewGuid().ToString();

			// The generated GUID stays on the item, so the same key is returned every time
			// KeyedCollection asks for it.
			return item.CollectionKey;
		}
		/*Public*/
		/// <summary>
		/// Neue ZusatzkostenReferenzErfassungZkItem hinzuf├╝gen
		/// </summary>
		/// <param name="item">neue ZusatzkostenReferenzErfassungZkItem-Element</param>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="item"/> ist <see langword="null"/> (method.paramNullNotAllowed)
		/// </exception>
		public new void Add(ZusatzkostenReferenzErfassungZkItem item)
		{
			// Rejected here so that GetKeyForItem is never called with null.
			if (item == null) throw new ArgumentNullException("item");

			// The old key is cleared so that each Add assigns a new GUID, even for a clone or for
			// an item taken from another collection.
			if (!string.IsNullOrEmpty(item.CollectionKey))
				//CollectionKey s├żubern, da wird vom der Collection gesetzt werden
				item.CollectionKey = string.Empty;

			//Element hinzuf├╝gen
			base.Add(item);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungZkItem anhand des Index liefern.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungZkItem welche geliefert werden sollen</param>
		/// <returns>ZusatzkostenReferenzErfassungZkItem mit dem angegebenen Index oder null wenn keins exisitert.</returns>
		public new ZusatzkostenReferenzErfassungZkItem this[int index]
		{
			// Indices outside 0 to Count-1 raise ArgumentOutOfRangeException.
			get
			{
				return base[index];
			}
			// The setter keeps an existing key on the new item; only an empty key gets a GUID,
			// unlike Add, which always assigns a new one.
			set
			{
				base[index] = value;
			}
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungZkItem anhand des Schl├╝ssels liefern.
		/// </summary>
		/// <param name="key">Collection-Schl├╝ssel des TWawiZusatzkostenRueckstellungen welche geliefert werden sollen</param>
		/// <returns>ZusatzkostenReferenzErfassungZkItem mit dem angegebenen Schl├╝ssel oder null wenn keins exisitert.</returns>
		public new ZusatzkostenReferenzErfassungZkItem this[string key]
		{
			get
			{
				// An unknown key raises KeyNotFoundException instead of returning null.
				return base[key];
			}
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungZkItem am angegebenen Position entfernen.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungZkItem welche entfernt werden sollen</param>
		public void RemoveByIndex(int index)
		{
			//Element entfernen
			base.RemoveAt(index);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungZkItem mit dem angegebenen Schl├╝ssel entfernen.
		/// </summary>
		/// <param name="key">Collection-Schl├╝ssel des TWawiZusatzkostenRueckstellungen welche entfernt werden sollen</param>
		public void RemoveByKey(string key)
		{
			//Element entfernen
			base.Remove(key);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungZkItem am angegebenen Position entfernen.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungZkItem welche entfernt werden sollen</param>
		public new void Remove(int index)
		{
			// Removal by position always goes through RemoveByIndex.
			this.RemoveByIndex(index);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungZkItem mit dem angegebenen Schl├╝ssel entfernen.
		/// </summary>
		/// <param name="key">Collection-Schl├╝ssel des ZusatzkostenReferenzErfassungZkItem welche entfernt werden sollen</param>
		public new void Remove(string key)
		{
			// The base method's result is ignored, so an unknown key is removed silently as a
			// no-op.
			this.RemoveByKey(key);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungZkItem am angegebenen Position entfernen.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungZkItem welche entfernt werden sollen</param>
		public new void RemoveAt(int index)
		{
			// Hides the base RemoveAt so that it also goes through RemoveByIndex.
			this.RemoveByIndex(index);
		}
		/*Bool*/
		/// <summary>
		/// Pr├╝ft anhand der Referenzfelder, ob die Quellreferenz schon existiert.
		/// </summary>
		/// <param name="typ">zu pr├╝fender Typ</param>
		/// <param name="belId">zu pr├╝fende BelID</param>
		/// <param name="belPosId">zu pr├╝fende BelPosID</param>
		/// <returns><see langword="true" />, wenn der angegebene Eintrag bereits existiert, ansonsten <see langword="false" /></returns>
		public bool ContainsReferenzQuelle(string typ, int belId, int belPosId)
		{
			// Entries without a source reference are skipped. The IDs are compared exactly and the
			// type is compared case-insensitively. An empty collection gives false.
			return this.Any(p => p.ZusatzkostenReferenzQuelle != null 
                && p.ZusatzkostenReferenzQuelle.ReferenzBelId == belId 
                && p.ZusatzkostenReferenzQuelle.ReferenzBelPosId == belPosId 
                && String.Equals(p.ZusatzkostenReferenzQuelle.ReferenzTyp, typ, StringComparison.InvariantCultureIgnoreCase));
		}
		/// <summary>
		/// Pr├╝ft anhand der Referenzfelder, ob die Zielreferenz schon existiert.
		/// </summary>
		/// <param name="typ">zu pr├╝fender Typ</param>
		/// <param name="belId">zu pr├╝fende BelID</param>
		/// <param name="belPosId">zu pr├╝fende BelPosID</param>
		/// <returns><see langword="true" />, wenn der angegebene Eintrag bereits existiert, ansonsten <see langword="false" /></returns>
		public bool ContainsReferenzZiel(string typ, int belId, int belPosId)
		{
			// The same rule as for the source reference, applied to the target reference.
			return this.Any(p => p.ZusatzkostenReferenzZiel != null 
                && p.ZusatzkostenReferenzZiel.ReferenzBelId == belId 
                && p.ZusatzkostenReferenzZiel.ReferenzBelPosId == belPosId 
                && String.Equals(p.ZusatzkostenReferenzZiel.ReferenzTyp, typ, StringComparison.InvariantCultureIgnoreCase));
		}
		/*Protected Virtual*/
		/// <summary>
		/// Ressourcen freigeben
		/// </summary>
		/// <param name="disposing">dispose "managed" Ressourcen?</param>
		protected virtual void Dispose(bool disposing)
		{
			// Dispose runs only once.
			if (_disposed) return;
			// Only the list is cleared; the cost entries themselves are not disposed.
			if (disposing)
			{
				//Liste leeren
				Clear();
			}
			//"managed" Ressourcen freigegeben
			_disposed = true;
		}
		#endregion Members
		#region Constructors
		/// <summary>
		/// Standardkonstruktor
		/// </summary>
		public ZusatzkostenReferenzErfassungZkCollection()
		{}
		#endregion Constructors
		#region IDisposable Members
		/*Public Virtual*/
		/// <summary>
		/// Dispose() aufrufen, um Ressourcen freizugeben.
		/// </summary>
		public void Dispose()
		{
			//Ressourcen freigeben
			Dispose(true);
			//Finalisierung f├╝r dieses Objekt unterdr├╝cken
			GC.SuppressFinalize(this);
		}
		/// <summary>Ist diese Collection schon freigegeben worden?</summary>
		private bool _disposed;
		#endregion IDisposable Members
	}
}
