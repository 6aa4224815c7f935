using System;
using System.Collections.ObjectModel;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
	/// <summary>
	/// stellt eine Auflistung der Rückstellungsbuchungen bereit.
	/// </summary>
	public class ZusatzkostenRueckstellungsBuchungenCollection : KeyedCollection<string, ZusatzkostenRueckstellungsBuchungenItem>, IDisposable
	{
		#region private member
		/// <summary>
		/// der letzte Collectionindex eines Items
		/// </summary>
		private int _letzterIndex;

		/// <summary>
		/// objekt wurde gedispost
		/// </summary>
		private bool _disposedValue;
		#endregion

		#region base-Override Methods
		/// <summary>
		/// the collection is keyed on a combination of _CollectionKey and _index
		/// </summary>
		/// <param name="item"></param>
		/// <returns>der CollectionKey</returns>
		protected override string GetKeyForItem(ZusatzkostenRueckstellungsBuchungenItem item)
		{
			// The key is assigned when the item is first added: an item without a key gets "#"
			// plus a counter that only ever increases, so keys of removed items are never reused.
			// For example, after three adds and one removal, the next item gets "#4".
			if (string.IsNullOrEmpty(item.CollectionKey))
			{
				_letzterIndex++;
				item.CollectionKey = string.Format("#{0}", _letzterIndex.ToString());
			}

			return item.CollectionKey;
		}

		/// <summary>
		/// added an item.
		/// </summary>
		/// <param name="item">the item to add</param>
		public new void Add(ZusatzkostenRueckstellungsBuchungenItem item)
		{
			// Any existing key is cleared so GetKeyForItem always issues a fresh one, which keeps
			// an item carried over from another collection from clashing with keys here.
			if (!string.IsNullOrEmpty(item.CollectionKey)) item.CollectionKey = string.Empty;
			base.Add(item);
		}

		///<summary>
		/// removes the item with the given key from the collection
		///</summary>
		public void RemoveByKey(string key)
		{
			// An unknown key is ignored; the bool result of Remove is discarded.
			Remove(key);
		}
		#endregion
		#region IDisposable Support
		/// <summary>
		/// A method to dispose properly
		/// </summary>
		/// <param name="disposing">On True - dispose unmanaged resources</param>
		protected virtual void Dispose(bool disposing)
		{
			// Items are only removed here, not disposed. A second call only sets the flag again.
			if (!_disposedValue)
			{
				if (disposing)
					ClearItems();
			}
			_disposedValue = true;
		}

		/// <summary>
		/// A method to dispose properly
		/// </summary>
		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion
	}
}
