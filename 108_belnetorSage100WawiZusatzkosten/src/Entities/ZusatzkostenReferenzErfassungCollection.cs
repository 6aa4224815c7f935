using System;
using System.Collections.ObjectModel;
using System.Linq;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
	/// <summary>
	/// Auflistung von ZusatzkostenReferenzErfassungItems in einer KeyedCollection.
	/// Schl├╝ssel ist CollectionKey des ZusatzkostenReferenzErfassungItems
	/// </summary>
	/// <history>
	/// 2011-07-28: Erweiterung um Methoden zur Abfrage in der Liste nach QuellReferenz, ZielReferenz bzw. Quell und ZielReferenz
	/// </history>
	public class ZusatzkostenReferenzErfassungCollection : KeyedCollection<string, ZusatzkostenReferenzErfassungItem>, IDisposable
	{
		#region Members
		/*Protected Overrides*/
		/// <summary>
		/// Schl├╝sselwert f├╝r das <paramref name="item"/> ermitteln
		/// </summary>
		/// <param name="item">Element in Collection</param>
		/// <returns>Eindeutiger Schl├╝ssel f├╝r Element in Collection</returns>
		protected override string GetKeyForItem(ZusatzkostenReferenzErfassungItem item)
		{
			//Abfrage, ob CollectionKey leer ist
			if (string.IsNullOrEmpty(item.CollectionKey))
				//CollectionKey erzeugen
				item.CollectionKey = Guid.NewGuid().ToString();

			// The key is written back into the item, so an added item keeps its generated GUID and
			// later key lookups and removals return that same value.
			return item.CollectionKey;
		}
		/*Public*/
		/// <summary>
		/// Neue ZusatzkostenReferenzErfassungItem hinzuf├╝gen
		/// </summary>
		/// <param name="item">neue ZusatzkostenReferenzErfassungItem-Element</param>
		/// <exception cref="ArgumentNullException">
		///		<paramref name="item"/> ist <see langword="null"/> (method.paramNullNotAllowed)
		/// </exception>
		public new void Add(ZusatzkostenReferenzErfassungItem item)
		{
			// Checked before the base call, so a null item fails here with the parameter name
			// instead of inside GetKeyForItem.
			if (item == null) throw new ArgumentNullException("item");

			// Any key left from earlier use is dropped, so every Add gives the item a new GUID and
			// a stale key cannot cause a duplicate-key exception.
			if (!string.IsNullOrEmpty(item.CollectionKey))
				//CollectionKey s├żubern, da wird vom der Collection gesetzt werden
				item.CollectionKey = string.Empty;

			//Element hinzuf├╝gen
			base.Add(item);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItem anhand des Index liefern.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungItems welche geliefert werden sollen</param>
		/// <returns>ZusatzkostenReferenzErfassungItem mit dem angegebenen Index oder null wenn keins exisitert.</returns>
		public new ZusatzkostenReferenzErfassungItem this[int index]
		{
			// Only an index from 0 to Count-1 is accepted; other values raise
			// ArgumentOutOfRangeException from the base collection.
			get
			{
				return base[index];
			}
			// Unlike Add, replacing by index keeps a key the new item already has; only an empty
			// key is filled with a new GUID.
			set
			{
				base[index] = value;
			}
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItem anhand des Schl├╝ssels liefern.
		/// </summary>
		/// <param name="key">Collection-Schl├╝ssel des TWawiZusatzkostenRueckstellungen welche geliefert werden sollen</param>
		/// <returns>ZusatzkostenReferenzErfassungItem mit dem angegebenen Schl├╝ssel oder null wenn keins exisitert.</returns>
		public new ZusatzkostenReferenzErfassungItem this[string key]
		{
			get
			{
				// An unknown key raises KeyNotFoundException and a null key raises
				// ArgumentNullException; there is no null result.
				return base[key];
			}
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItem am angegebenen Position entfernen.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungItem welche entfernt werden sollen</param>
		public void RemoveByIndex(int index)
		{
			//Element entfernen
			base.RemoveAt(index);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItem mit dem angegebenen Schl├╝ssel entfernen.
		/// </summary>
		/// <param name="key">Collection-Schl├╝ssel des TWawiZusatzkostenRueckstellungen welche entfernt werden sollen</param>
		public void RemoveByKey(string key)
		{
			//Element entfernen
			base.Remove(key);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItem am angegebenen Position entfernen.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungItem welche entfernt werden sollen</param>
		public new void Remove(int index)
		{
			// Every removal by position goes through RemoveByIndex, so it has a single place to
			// change.
			this.RemoveByIndex(index);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItem mit dem angegebenen Schl├╝ssel entfernen.
		/// </summary>
		/// <param name="key">Collection-Schl├╝ssel des ZusatzkostenReferenzErfassungItem welche entfernt werden sollen</param>
		public new void Remove(string key)
		{
			// The bool from the base removal is discarded, so removing an unknown key does nothing
			// and reports nothing.
			this.RemoveByKey(key);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItem am angegebenen Position entfernen.
		/// </summary>
		/// <param name="index">Index des ZusatzkostenReferenzErfassungItem welche entfernt werden sollen</param>
		public new void RemoveAt(int index)
		{
			// RemoveAt is hidden as well, so callers typed as this class also reach RemoveByIndex.
			this.RemoveByIndex(index);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItems f├╝r eine Quellreferenz liefern
		/// </summary>
		/// <param name="zkReferenz">Referenz</param>
		/// <returns>
		/// Collection mit ZK-Referenzen
		/// </returns>
		/// <history>
		/// 2011-06-25: Erstfassung
		/// </history>
		public ZusatzkostenReferenzErfassungCollection GetItemsByQuellReferenz(ZusatzkostenReferenz zkReferenz)
		{
			// BelegReferenzenHelper does the filtering, with this collection as the source.
			return BelegReferenzenHelper.GetZusatzkostenReferenzErfassungCollectionByQuellReferenz(this, zkReferenz);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItems f├╝r eine Zielreferenz liefern
		/// </summary>
		/// <param name="zkReferenz">Referenz</param>
		/// <returns>
		/// Collection mit ZK-Referenzen
		/// </returns>
		/// <history>
		/// 2011-06-25: Erstfassung
		/// </history>
		public ZusatzkostenReferenzErfassungCollection GetItemsByZielReferenz(ZusatzkostenReferenz zkReferenz)
		{
			return BelegReferenzenHelper.GetZusatzkostenReferenzErfassungCollectionByZielReferenz(this, zkReferenz);
		}
		/// <summary>
		/// ZusatzkostenReferenzErfassungItems nach Quell- und Zielreferenz geliefern
		/// </summary>
		/// <param name="zkReferenzQuelle">Quellreferenz</param>
		/// <param name="zkReferenzZiel">Zielreferenz</param>
		/// <returns>
		/// Collection mit ZK-Referenzen
		/// </returns>
		/// <history>
		/// 2011-07-28: Erstfassung
		/// </history>
		public ZusatzkostenReferenzErfassungCollection GetItemsByQuellUndZielReferenz(ZusatzkostenReferenz zkReferenzQuelle, ZusatzkostenReferenz zkReferenzZiel)
		{
			// An item must match both the source and the target reference to be returned.
			return BelegReferenzenHelper.GetZusatzkostenReferenzErfassungCollectionByQuellUndZielReferenz(this, zkReferenzQuelle, zkReferenzZiel);
		}
		/*Bool*/
		/// <summary>Pr├╝ft anhand des Belegbezugsfeldes, ob der Eintrag in der Collection schon existiert.</summary>
		/// <returns>
		///		<see langword="true" />, wenn der Eintrag im Belegbezugsfeld bereits existiert, ansonsten <see langword="false" />
		/// </returns>
		public bool Contains(string typ, int belId, int belPosId)
		{
			// This is a linear scan and does not use the key. The IDs must match exactly, and the
			// type is compared case-insensitively, so "ab" matches "AB". A null typ matches only
			// items whose ReferenzTyp is null. An empty collection gives false.
			return this.Any(p => p.ReferenzBelId == belId && p.ReferenzBelPosId == belPosId && String.Equals(p.ReferenzTyp, typ, StringComparison.InvariantCultureIgnoreCase));
		}
		/*Protected Virtual*/
		/// <summary>
		/// Ressourcen freigeben
		/// </summary>
		/// <param name="disposing">dispose "managed" Ressourcen?</param>
		protected virtual void Dispose(bool disposing)
		{
			// Repeated calls do nothing after the first one.
			if (_disposed) return;
			// Only the list is emptied. The items are not disposed and stay usable wherever else
			// they are held.
			if (disposing)
			{
				//Objekt-Liste leeren
				this.Clear();
			}
			//"managed" Ressourcen freigegeben
			_disposed = true;
		}
		#endregion Members
		#region Constructors
		/// <summary>
		/// Standardkonstruktor
		/// </summary>
		public ZusatzkostenReferenzErfassungCollection()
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
