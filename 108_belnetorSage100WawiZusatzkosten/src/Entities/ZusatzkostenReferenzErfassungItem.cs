using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
	/// <summary>
	/// Die eindeutiger Referenzdaten eines Belegs und die zugeh├Ârigen Zusatzkosten.
	/// Im Beleg k├╢nnen mehrere Eintr├żge (ZusatzkostenReferenzErfassungItem) vorhanden sein,
	/// die sich auf jeweils einen Beleg oder eine Belegposition mit deren Referenzdatenzusatzkosten beziehen
	/// </summary>
	public class ZusatzkostenReferenzErfassungItem : ZusatzkostenReferenz, IDisposable
	{
		#region Members
		#region Properties
		/// <summary>zugeh├Ârigen Zusatzkosten</summary>
		public ZusatzkostenReferenzErfassungZkCollection Zusatzkosten
		{
			// The getter never returns null. After Zusatzkosten is set to null, the next read
			// creates a new empty collection.
			get { return (_zusatzkosten ?? (_zusatzkosten = new ZusatzkostenReferenzErfassungZkCollection())); }
			set { _zusatzkosten = value; }
		} private ZusatzkostenReferenzErfassungZkCollection _zusatzkosten;
		/*non-public*/
		#endregion Properties
		#region Methods
		/*Public*/
		#region Zusatzkosten
		/// <summary>
		/// Alle ZusatzkostenReferenzErfassungZkItems aus Zusatzkosten mit der gleichen ZielReferenz liefern.
		/// </summary>
		/// <param name="zr">ZielReferenz</param>
		/// <returns>Sammlung von ZusatzkostenReferenzErfassungZkItems</returns>
		public ZusatzkostenReferenzErfassungZkCollection GetZusatzkostenByZielReferenz(ZusatzkostenReferenz zr)
		{
			var il = new ZusatzkostenReferenzErfassungZkCollection();
			// Entries without a target reference are skipped before the comparison, so they never
			// match.
			il.AddRange(Zusatzkosten.Where(zkItem => zkItem.ZusatzkostenReferenzZiel != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzZiel, zr)));
			return il;
		}
		/// <summary>
		/// Alle ZusatzkostenReferenzErfassungZkItems aus Zusatzkosten mit der gleichen ZielReferenz und Kostenart liefern.
		/// </summary>
		/// <param name="zr">ZielReferenz</param>
		/// <param name="kostenart">Kostenart</param>
		/// <returns>Sammlung von ZusatzkostenReferenzErfassungZkItems</returns>
		/// <history>
		/// 2011-09-15: Kostenart hinzugef├╝gt
		/// </history>
		public ZusatzkostenReferenzErfassungZkCollection GetZusatzkostenByZielReferenz2(ZusatzkostenReferenz zr, string kostenart)
		{
			var il = new ZusatzkostenReferenzErfassungZkCollection();
			// Kostenart is compared case-insensitively. A null kostenart matches only entries
			// whose Kostenart is null.
			il.AddRange(Zusatzkosten.Where(zkItem => zkItem.ZusatzkostenReferenzZiel != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzZiel, zr) && String.Equals(zkItem.Kostenart, kostenart, StringComparison.InvariantCultureIgnoreCase)));
			return il;
		}
		/// <summary>
		/// Alle ZusatzkostenReferenzErfassungZkItems aus Zusatzkosten mit der gleichen Quell- und ZielReferenz liefern.
		/// </summary>
		/// <param name="zrQuelle">QuellReferenz</param>
		/// <param name="zrZiel">ZielReferenz</param>
		/// <returns>Sammlung von ZusatzkostenReferenzErfassungZkItems</returns>
		public ZusatzkostenReferenzErfassungZkCollection GetZusatzkostenByQuellUndZielReferenz(ZusatzkostenReferenz zrQuelle, ZusatzkostenReferenz zrZiel)
		{
			var il = new ZusatzkostenReferenzErfassungZkCollection();
			// Both references must be present; an entry missing either one is never returned.
			il.AddRange(Zusatzkosten.Where(zkItem => zkItem.ZusatzkostenReferenzQuelle != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzQuelle, zrQuelle) 
                && zkItem.ZusatzkostenReferenzZiel != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzZiel, zrZiel)));
			return il;
		}
		/*non-public*/
		#endregion Zusatzkosten
		/*Public*/
		#region Clone and Copy
		/// <summary>
		/// Alle Werte vom <paramref name="dest"/> in diese ZusatzkostenReferenzErfassungItem kopieren
		/// </summary>
		/// <param name="dest">Destination</param>
		/// <param name="deep">Listen kopieren ja/nein</param>
		/// <history>
		/// 2011-07-25: Eigene Methode f├╝r tiefe Kopie
		/// </history>
		public void CopyTo(ZusatzkostenReferenzErfassungItem dest, bool deep)
		{
			//Werte von diesem ZusatzkostenReferenzErfassungItem in <paramref name="dest"/> ZusatzkostenReferenzErfassungItem kopieren
			this.CopyTo(dest);

			// The base CopyTo has already copied the reference fields, so deep only decides
			// whether the cost list is copied.
			if (deep)
			{
				// The field is read instead of the property, so an unused list is not created just
				// to be copied. In that case dest gets null, and its getter later turns that into
				// an empty list.
				if (_zusatzkosten != null)
				{
					// The list is replaced, not appended to. Each entry is cloned, so source and
					// dest share no cost entry.
					dest.Zusatzkosten.Clear();

					//tiefe Kopie der Zusatzkosten
					foreach (var item in _zusatzkosten)
						dest.Zusatzkosten.Add(item.Clone());
				}
				else
					dest.Zusatzkosten = null;
			}
		}
		/// <summary>
		/// Tiefe Kopie aller Werte vom dieser ZusatzkostenReferenzErfassungItem erzeugen.
		/// </summary>
		/// <returns>neu erzeugte ZusatzkostenReferenzErfassungItem</returns>
		public ZusatzkostenReferenzErfassungItem Clone()
		{
			// Always a deep copy, so the clone's cost list is independent of this item.
			var item = new ZusatzkostenReferenzErfassungItem();
			//Werte von diese ZusatzkostenReferenzErfassungItem in <paramref name="item"/> kopieren
			this.CopyTo(item, true);
			//eine tiefe Kopie liefern
			return item;
		}
		/*non-public*/
		#endregion Clone and Copy
		/*Protected Virtual*/
		/// <summary>
		/// Ressourcen freigeben
		/// </summary>
		/// <param name="disposing">dispose "managed" Ressourcen?</param>
		protected virtual void Dispose(bool disposing)
		{
			// A second Dispose does nothing.
			if (_disposed) return;
			if (disposing)
			{
				if (_zusatzkosten != null)
				{
					//Belegzusatzkosten-Elemente freigeben
					_zusatzkosten.Clear();
					//Liste freigeben
					_zusatzkosten.Dispose();
					// After Dispose, reading Zusatzkosten gives a new empty list instead of the
					// disposed one.
					_zusatzkosten = null;
				}
			}
			//"managed" Ressourcen freigegeben
			_disposed = true;
		}
		#endregion Methods
		#region Constructors
		/// <summary>
		/// Standardkonstruktor
		/// </summary>
		public ZusatzkostenReferenzErfassungItem()
		{}
		#endregion Constructors
		#region IDisposable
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
		/// <summary>Ist das Element schon freigegeben worden?</summary>
		private bool _disposed;
		#endregion IDisposable
		#endregion Members
	}
}
