using System;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
	/// <summary>
	/// Holds the shares of one ZusatzkostenItem, keyed "#n". It is dirty when it has changed itself
	/// or when any item is dirty.
	/// </summary>
	public class ZusatzkostenSplitCollection : System.Collections.ObjectModel.KeyedCollection<string, ZusatzkostenSplitItem>, IDisposable
	{
		#region private member
		/// <summary>
		/// ist true wenn das Item disposed wurde
		/// </summary>
		private bool _disposed;
		/// <summary>
		/// der letzte Collectionindex eines Items
		/// </summary>
		private int _letzterIndex;

		/// <summary>
		/// das zugehörige ZusatzkostenItem
		/// </summary>
		private ZusatzkostenItem _parentZusatzkostenItem;

		#region dirty flags
		/// <summary>
		/// ist true, wenn sich im Objekt etwas verändert hat
		/// </summary>
		private bool _dirty;
		#endregion
		#endregion

		/// <summary>
		/// The parent stays null here, and Add and ToString dereference it, so Initialize must run
		/// before either is used.
		/// </summary>
		public ZusatzkostenSplitCollection()
		{
			this._dirty = true;
		}

		/// <summary>
		/// Initialize resets Dirty to false, so a collection built with a parent starts unchanged,
		/// unlike one from the parameterless constructor.
		/// </summary>
		public ZusatzkostenSplitCollection(ZusatzkostenItem parentZusatzkostenItem)
			: this()
		{
			this.Initialize(parentZusatzkostenItem);
		}

		#region accessor




		public ZusatzkostenItem ParentZusatzkostenItem
		{
			get { return this._parentZusatzkostenItem; }
		}

		/// <summary> Gets a value indicating whether this object is dirty
		/// </summary>
		public bool Dirty
		{
			get
			{
				// Once any item is dirty, the collection flag is latched to true. It stays true
				// even if that item is reset later, until Dirty is set to false.
				if (this._dirty)
					return this._dirty;
				else if (this.Items.Any(zkSplitItem => zkSplitItem.Dirty))
				{
					this._dirty = true;
					return this._dirty;
				}
				else
					return this._dirty;
			}
			set
			{
				// Setting false also resets every item; setting true leaves the items as they are.
				if (!value)
				{
					foreach (var item in this.Items)
						item.Dirty = false;
				}

				this._dirty = value;
			}
		}
		#endregion

		#region base-Override Methods
		/// <summary>
		/// the collection is keyed on a combination of _CollectionKey and _index
		/// </summary>
		/// <param name="item"></param>
		/// <returns>der CollectionKey</returns>
		protected override string GetKeyForItem(ZusatzkostenSplitItem item)
		{
			// Add here does not clear an existing key, so an item that already has a key keeps it,
			// and a duplicate key makes KeyedCollection throw. Clear does not reset the counter.
			if (string.IsNullOrEmpty(item.CollectionKey))
			{
				this._letzterIndex++;
				item.CollectionKey = "#" + this._letzterIndex.ToString();
			}

			return item.CollectionKey;
		}

		/// <summary>
		/// added an item.
		/// </summary>
		/// <param name="item">the item to add</param>
		public new void Add(ZusatzkostenSplitItem item)
		{
			// The base add runs first, so a failed add leaves the parent's MitRahmenvertrag
			// untouched. That flag is only ever set here, never cleared.
			base.Add(item);
			if (!ParentZusatzkostenItem.MitRahmenvertrag && item.RahmenvertragsHandle > 0) ParentZusatzkostenItem.MitRahmenvertrag = true;
			this._dirty = true;
		}

		/// <summary>
		/// fügt ein neues SplitItem ein
		/// </summary>
		/// <returns>das neue SplitItem</returns>
		public ZusatzkostenSplitItem AddSplitItem(Mandant man, decimal betragEw, BelegPosition pos)
		{
			// The Mandant is checked for null later, in the ZusatzkostenSplitItem constructor.
			if (pos == null) throw new ArgumentNullException("pos");

			return this.AddIntern(man, betragEw, pos);
		}

		/// <summary>
		/// Fügt ein neues Subitem ohen den Bertag zu ändern
		/// </summary>
		/// <param name="man"></param>
		/// <param name="pos"></param>
		/// <returns></returns>
		public ZusatzkostenSplitItem AddSplitItem(Mandant man, BelegPosition pos)
		{
			if (pos == null) throw new ArgumentNullException("pos");

			return this.AddIntern(man, pos);
		}

		/// <summary>
		/// The constructor already binds the item to this collection and may set the parent's
		/// MitRahmenvertrag before Add. On failure only the new item is disposed and the exception
		/// is rethrown.
		/// </summary>
		private ZusatzkostenSplitItem AddIntern(Mandant man, BelegPosition pos)
		{
			ZusatzkostenSplitItem newSplitItem = null;
			try
			{
				newSplitItem = new ZusatzkostenSplitItem(man, pos, this);

				Add(newSplitItem);

				return newSplitItem;
			}
			catch (Exception ex)
			{
				newSplitItem?.Dispose();
				TraceLog.LogException(ex);
				throw;
			}
		}

		private ZusatzkostenSplitItem AddIntern(Mandant man, decimal betragEw, BelegPosition pos)
		{
			try
			{
				var newSplitItem = this.AddIntern(man, pos);
				// The amount is set after the item is in the collection. A new item is not
				// serialising, so this marks it dirty.
				newSplitItem.BetragEW = betragEw;

				return newSplitItem;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// gets the item for the given index
		/// </summary>
		public new ZusatzkostenSplitItem this[int index]
		{
			// Only a getter is exposed, so items cannot be replaced by index through this type.
			get { return base[index]; }
		}

		/// <summary>
		/// gets the item for the given key
		/// </summary>
		public new ZusatzkostenSplitItem this[string key]
		{
			get { return base[key]; }
		}


		///<summary>
		/// removes the item with the given index from the collection
		///</summary>
		public void RemoveByIndex(int index)
		{
			// Removed items are not disposed. Because Id is derived from the position, every later
			// item's Id drops by one.
			base.RemoveAt(index);
			this._dirty = true;
		}

		///<summary>
		/// removes the item with the given key from the collection
		///</summary>
		public void RemoveByKey(string key)
		{
			// Dirty is set even when the key is unknown and nothing was removed.
			base.Remove(key);
			this._dirty = true;
		}

		/// <summary>
		/// Removes by position, not by item.
		/// </summary>
		public new void Remove(int index)
		{
			this.RemoveByIndex(index);
		}

		public new void Remove(string key)
		{
			this.RemoveByKey(key);
		}

		public new void RemoveAt(int index)
		{
			this.RemoveByIndex(index);
		}
		#endregion


		#region public methods
		/// <summary>
		/// initialisiert das Objekt
		/// </summary>
		/// <returns>true wenn erfolgreich initialisiert wurde</returns>
		public bool Initialize(ZusatzkostenItem parentZusatzkostenItem)
		{
			if (parentZusatzkostenItem == null) throw new ArgumentNullException("parentZusatzkostenItem");

			try
			{
				// Existing items are disposed, and Dirty is reset before the new parent is set.
				this.Clear();

				this._parentZusatzkostenItem = parentZusatzkostenItem;
				this._dirty = false;

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// löscht aller Inhalte der Instanz
		/// </summary>
		public new void Clear()
		{
			//alle enthaltenen Items werden disposed
			foreach (var enh in Items)
			{
				// Disposing drops each item's parent collection, so a removed item's Id becomes 0.
				enh.Dispose();
			}

			base.Clear();
			// Emptying through Clear does not count as a change, unlike RemoveByKey and
			// RemoveByIndex.
			this._dirty = false;
		}

		/// <summary>
		/// checks for euqality
		/// </summary>
		/// <param name="obj">item to compare</param>
		/// <param name="mitCollectionKey">Soll der CollectionKey geprüft werden</param>
		/// <returns>true wenn equal, false wenn not equal</returns>
		public virtual bool Equals(ZusatzkostenSplitCollection obj, bool mitCollectionKey)
		{
			return obj != null && Equals(obj, this, mitCollectionKey);
		}

		/// <summary>
		/// checks for euqality
		/// </summary>
		/// <param name="objA">item to compare</param>
		/// <param name="objB">item to compare</param>
		/// <param name="mitCollectionKey">Soll der CollectionKey geprüft werden</param>
		/// <returns>true wenn equal, false wenn not equal</returns>
		public static bool Equals(ZusatzkostenSplitCollection objA, ZusatzkostenSplitCollection objB, bool mitCollectionKey)
		{
			try
			{
				if (objA == null && objB == null)
					return true;
				if (objA == null || objB == null)
					return false;
				// This resolves to object.Equals, so the same instance returns true at once.
				if (Equals(objA, objB))
					return true;

				if (objA.Count != objB.Count) return false;

				// Items are compared by position: the same items in a different order make the
				// collections unequal.
				for (int i = 0; i < objA.Count; i++)
				{
					if (!objA[i].Equals(objB[i], mitCollectionKey))
						return false;
				}

				return true;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
		#endregion

		/// <summary>
		/// stringüberschreibung in BugOffline
		/// </summary>
		/// <returns></returns>
		public new string ToString()
		{
			// This throws once the parent is null, for example after Dispose.
			return
				string.Format(
					"Count: '{0}'; ParentZkItem: '{1}'; UmlageBasisGesamt: '{2}'",
					this.Count,
					this.ParentZusatzkostenItem.ToString(),
					this.ParentZusatzkostenItem.UmlageBasis);
		}
		#region IDisposable Member

		/// <summary>
		/// ist für die Verwendung von 'using'
		/// </summary>
		/// <param name="disposing">noch nicht benötigt wird es "falsch"</param>
		protected virtual void Dispose(bool disposing)
		{
			if (this._disposed)
				return;
			if (disposing)
			{
				// Items are disposed and the parent reference is dropped; Add and ToString cannot
				// be used afterwards.
				foreach (var sub in Items)
				{
					sub.Dispose();
				}
				base.Clear();

				_parentZusatzkostenItem = null;
			}

			this._disposed = true;
		}

		/// <summary>
		/// ist für die Verwendung von 'using'
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		#endregion
	}

	/// <summary>
	/// One share of an additional cost assigned to one document line, with its factor, amount, cost
	/// basis and framework contract handle.
	/// </summary>
	public class ZusatzkostenSplitItem : IDisposable
	{
		#region private member variables
		/// <summary>
		/// stellt die Helperklasse dar, welche die Buchungsverteilung und Auswahl des umlagefähigen Betrages vornimmt.
		/// </summary>
		private Helper.ZusatzkostenSplitCalculator _kostenCalculator;

		/// <summary>
		/// ist true wenn das Item disposed wurde
		/// </summary>
		private bool _disposed;

		/// <summary>
		/// das zugehörige ZusatzkostenSplitParentItem -- kann ein ZusatzkostenItem oder ein ZusatzkostenBelegPosition (wenn kein ZK bekannt ist) sein
		/// </summary>
		private ZusatzkostenSplitCollection _parentCollection;

		/// <summary>
		/// die BelnetorMandantenId
		/// </summary>
		private short _mandantId;

		/// <summary>
		/// Identifies the document line; CopyTo uses it to find the matching BelegPosition in the
		/// Beleg.
		/// </summary>
		private ZusatzkostenPositionsInfo _posInfo;

		/// <summary>
		/// der Aufteilungs-Faktor der Position (in %)
		/// </summary>
		private double _faktor;

		/// <summary>
		/// der Bruttobetrag, welcher bei der Position als Gesamtkosten exatkt so hinterlegt ist.
		/// Wurde der Betrag manuell geändert der neue Betrag hinterlegt
		/// </summary>
		private decimal _betragEw;

		/// <summary>
		/// ist true, wenn der Betrag der Position im ZKModal geändert wurde. (Wenn der Betrag manuell veändert wurde)
		/// </summary>
		private bool _istBetragManuell;

		/// <summary>
		/// ist manuell wenn der Betrag je nach zu einem bestimmten Anteil auf die Position geschlagen wird
		/// </summary>
		private bool _istManuell;

		/// <summary>
		/// die im Sagenet hinterlegte Rahmenvertragshandle
		/// Wird für die ZusatzkrostenBuchungsSchnittstelle relevant
		/// </summary>
		private int _rahmenvertragsHandle;

		/// <summary>
		/// die laufende Änderungsnummer
		/// </summary>
		private int _aenderungsNummer;

		#region dirty flags
		/// <summary>
		/// ist true, wenn sich im Objekt etwas verändert hat
		/// </summary>
		private bool _dirty;
		#endregion
		#endregion

		#region public constructors
		/// <summary>
		/// Initialize and Clone call Clear, which resets Dirty, and then SetParentPosition, which
		/// sets it again, so initialized items start dirty.
		/// </summary>
		public ZusatzkostenSplitItem()
		{
			this._dirty = true;
		}

		public ZusatzkostenSplitItem(Mandant man, BelegPosition pos, ZusatzkostenSplitCollection parentCollection)
			: this()
		{
			if (man == null)
				throw new ArgumentNullException("man");
			if (pos == null)
				throw new ArgumentNullException("pos");
			if (parentCollection == null)
				throw new ArgumentNullException("parentCollection");

			this.Initialize(man, pos, parentCollection);
		}
		#endregion
		#region Object Access

		/// <summary>
		/// dient der Identifikation der Collection.
		/// </summary>
		public string CollectionKey
		{
			get;
			set;
		}

		/// <summary>
		/// stellt die mandatenid dar, zu welchem das ZusatzkostenItem gehört
		/// (Belnetor Mandanten Id)
		/// </summary>
		public short MandantId
		{
			get { return this._mandantId; }
			set { this._mandantId = value; }
		}

		/// <summary>
		/// stellt die eindeutige Id der im Zusatzkostenmodal dar.
		/// </summary>
		public int Id
		{
			// The Id is the 1-based position in the parent collection and is not stored. The third
			// item has Id 3, and after the first is removed it has Id 2. It is 0 without a parent
			// or when the item is not contained, because IndexOf returns -1.
			get
			{
				int ret;

				var index = this.ParentCollection;

				if (index == null)
				{
					ret = 0;
				}
				else
					ret = index.IndexOf(this) + 1;

				return ret;
			}
		}

		/// <summary>
		/// eine laufende Änderungsnummer welche im Transaktions-Objekt verwendet wird.
		/// </summary>
		public int AenderungsNummer
		{
			get { return this._aenderungsNummer; }
		}

		/// <summary>
		/// stellt die Informationen dar, ob die Splitinformationen der ZK-Transaktions Serialiserung gerade aktiv ist.
		/// </summary>
		public bool SerialisierungAkiv { get; set; }

		/// <summary>
		/// ist true, wenn im Objekt Änderungen vorgenommen wurden
		/// </summary>
		public bool Dirty
		{
			get { return this._dirty; }
			set { this._dirty = value; }
		}

		/// <summary>
		/// stellt die Besitzende SplitCollection des SplitItems dar
		/// </summary>
		public ZusatzkostenSplitCollection ParentCollection
		{
			get { return this._parentCollection; }
			set { this._parentCollection = value; }
		}

		/// <summary>
		/// stellt den valorisierten Betrag dar
		/// der Bruttobetrag (EP) nach allen Abzügen und Zusätzen (LZ/OskBrutto/BrzEw/TzBzrBrutto/OskEw/TzBzrEw/K89/K89Ep/K91/K91Ep/MwstEw
		///		/ PosMehrwertsteuersatz + PosMwst...)
		/// Basis ist der Positionsbetrag nach ABZ/ZZ/GbPosEw + (Menge * Preis) + (Menge * Gebindegröße * BasispreisEinheit) * (PrListenEinheit) 
		/// </summary>
		public decimal UmlageBasis
		{
			get
			{
				// Returns 0 without a calculator, for example after Clear or Dispose.
				if (KostenCalculator == null)
					return decimal.Zero;
				return KostenCalculator.UmlageBasis;
			}
		}

		/// <summary>
		/// die Mengeneinheit des Bruttobetrages
		/// </summary>
		public string UmlageBasisME
		{
			// There is no null check here, so this needs a calculator.
			get { return KostenCalculator.UmlageBasisME; }
		}

		/// <summary>
		/// das Objekt, welches alle Infos über die Position bereitstellt,
		/// Aus welcher die Verteilung stammt
		///
		/// Für WanList und WaAuftList
		/// </summary>
		public ZusatzkostenPositionsInfo ParentPosInfo
		{
			get { return this._posInfo; }
			set { this._posInfo = value; }
		}

		/// <summary>
		/// stellt den anteiligen Position dar
		/// </summary>
		public double Faktor
		{
			get { return this._faktor; }

			set
			{
				if (Equals(value, this._faktor))
					return;

				// The accepted range is 0 to 1 inclusive, so a quarter is 0.25, not 25. A rejected
				// value leaves the factor unchanged.
				if (value < 0 || value > 1)
					throw new OfficeLineException("Der anteilige Zusatzkostenbetrag der Position darf nicht größer als der Gesamtbetrag sein. (Faktor nicht zulässig)");
				this._faktor = value;

				// While serialisation is active, the value is stored without marking the item
				// dirty.
				if (this.SerialisierungAkiv)
					return;
				this._dirty = true;
			}
		}

		/// <summary>
		/// der positionsanteiliger Zusatzkostenbetrag -- ein Position kann auf mehrere ZK-Aten verteilt werden
		///
		/// Der errechnete Betrag der Position
		/// </summary>
		public decimal BetragEW
		{
			get { return this._betragEw; }
			set
			{
				if (decimal.Equals(value, this._betragEw))
					return;

				this._betragEw = value;

				// As with Faktor, serialisation does not mark the item dirty.
				if (this.SerialisierungAkiv)
					return;

				this._dirty = true;
			}
		}

		/// <summary>
		/// ist true, wenn der Betrag der Position im ZKModal geändert wurde. (Wenn der Betrag manuell veändert wurde)
		/// </summary>
		public bool IstBetragManuell
		{
			get { return this._istBetragManuell; }
			set
			{
				if (Equals(value, this._istBetragManuell))
					return;
				this._istBetragManuell = value;
				this._dirty = true;
			}
		}

		/// <summary>
		/// ist manuell wenn der Betrag je nach zu einem bestimmten Anteil auf die Position geschlagen wird
		/// </summary>
		public bool IstManuell
		{
			get { return this._istManuell; }
			set
			{
				if (Equals(value, this._istManuell))
					return;
				this._istManuell = value;
				this._dirty = true;
			}
		}

		/// <summary>
		/// der im Sagenet berechnete Rahmenvertragshandle (Rahmenvertrag)
		/// </summary>
		public int RahmenvertragsHandle
		{
			get { return this._rahmenvertragsHandle; }
			set
			{
				if (Equals(value, this._rahmenvertragsHandle))
					return;
				this._rahmenvertragsHandle = value;

				// Keeps the parent's MitRahmenvertrag in step. Because the field is assigned
				// before the scan, this item already counts as having no contract when the handle
				// is set to 0.
				if (this._parentCollection?.ParentZusatzkostenItem != null)
				{
					if (this._rahmenvertragsHandle == 0)
					{
						if (this._parentCollection.ParentZusatzkostenItem.MitRahmenvertrag &&
							!this._parentCollection.ParentZusatzkostenItem.ZusatzkostenSplit.Where(p => p.RahmenvertragsHandle != 0)
								.Any())
							ParentCollection.ParentZusatzkostenItem.MitRahmenvertrag = false;
					}
					else if (!this._parentCollection.ParentZusatzkostenItem.MitRahmenvertrag)
						ParentCollection.ParentZusatzkostenItem.MitRahmenvertrag = true;
				}

				this._dirty = true;
			}
		}

		/// <summary>
		/// der Calculator, welcher die Schlüsselverteilung, Berechnung und Validierung vornimmt.
		/// </summary>
		public Helper.ZusatzkostenSplitCalculator KostenCalculator
		{
			get { return this._kostenCalculator; }
			set { this._kostenCalculator = value; }
		}
		#endregion



		#region public methods
		/// <summary>
		/// setzt den Parentposition
		/// </summary>
		/// <param name="pos">die ParentBelegPosition</param>
		public void SetParentPosition(BelegPosition pos)
		{
			ZusatzkostenPositionsInfo newInfo = new ZusatzkostenPositionsInfo(pos);

			this.SetParentPosition(newInfo);
		}

		/// <summary>
		/// setzt den Parentposition
		/// </summary>
		/// <param name="posInfo">die Parentposition</param>
		public void SetParentPosition(ZusatzkostenPositionsInfo posInfo)
		{
			// A null argument throws before the field is touched.
			this._posInfo = posInfo ?? throw new ArgumentNullException("posInfo");
			this._dirty = true;
		}

		/// <summary>
		/// initialisiert die Instanz
		/// </summary>
		/// <param name="man">der Mandant</param>
		/// <param name="pos">die Beleg-Position des ParentS</param>
		/// <param name="parentCollection">die SplitCollection in welcher das SplitItem ist</param>
		/// <returns>true wenn initialized</returns>
		public bool Initialize(Mandant man, BelegPosition pos, ZusatzkostenSplitCollection parentCollection)
		{
			if (man == null)
				throw new ArgumentNullException("man");
			if (pos == null)
				throw new ArgumentNullException("pos");
			if (parentCollection == null)
				throw new ArgumentNullException("parentCollection");

			this._mandantId = man.Id;

			var posInfo = new ZusatzkostenPositionsInfo(pos);
			// This clears the item first, so it must come before the handle and calculator are
			// set, or Clear would wipe them.
			this.InitializeParents(posInfo, parentCollection);

			var ravId = Helper.BasicFunctions.GetPositionRahmenvertragId(pos);

			// Only a positive handle counts. The field is written directly, bypassing the setter,
			// so the parent's flag is set here by hand.
			if (ravId > 0)
			{
				var parentSubItem = this._parentCollection.ParentZusatzkostenItem;

				this._rahmenvertragsHandle = ravId;
				if (!parentSubItem.MitRahmenvertrag)
					parentSubItem.MitRahmenvertrag = true;
			}

			// The calculator needs the parent collection set above, because it reads the parent
			// item's ZusatzkostenArt.
			this._kostenCalculator = new Helper.ZusatzkostenSplitCalculator(this._parentCollection.ParentZusatzkostenItem.ZusatzkostenArt);
			this._kostenCalculator.Initialize(man, pos, ravId);

			return true;
		}

		private void InitializeParents(ZusatzkostenPositionsInfo posInfo, ZusatzkostenSplitCollection parentCollection)
		{
			try
			{
				this.Clear();

				this.SetParentPosition(posInfo);
				this._parentCollection = parentCollection;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// löscht alles
		/// </summary>
		public void Clear()
		{
			this._posInfo = null;
			this._kostenCalculator = null;
			this.BetragEW = decimal.Zero;
			this._faktor = 0;
			this._istBetragManuell = false;
			this._istManuell = false;
			this._rahmenvertragsHandle = 0;
			// MandantId, CollectionKey, ParentCollection and SerialisierungAkiv are left as they
			// are.
			this._aenderungsNummer = 0;
			this._dirty = false;
		}

		/// <summary>
		/// Clones a ZusatzkostenSplitItem
		/// </summary>
		/// <param name="parentSplitCollection">the parent ZusatzkostenSplitCollection</param>
		/// <returns>the new ZusatzkostenSplitItem object</returns>
		public ZusatzkostenSplitItem Clone(ZusatzkostenSplitCollection parentSplitCollection)
		{
			// The clone shares this item's position info object, gets its own calculator and no
			// CollectionKey. It is not added to the collection, so its Id is 0 until it is.
			var clone = new ZusatzkostenSplitItem();
			clone.InitializeParents(this._posInfo, parentSplitCollection);
			clone.CopyValues(this, true);

			return clone;
		}

		/// <summary>
		/// kopiert die Values in die Instanz
		/// </summary>
		/// <param name="source">das Source-ZusatzkostenSplitItem kopiert die Values in die Instanz</param>
		/// <param name="copyTan">ist true, wenn die TAN-Nummer des SplitItems kopiert werden soll.</param>
		public void CopyValues(ZusatzkostenSplitItem source, bool copyTan)
		{
			try
			{
				this._mandantId = source.MandantId;

				// Without copyTan the change number keeps the target's own value, which is 0 after
				// Clear.
				if (copyTan) this._aenderungsNummer = source.AenderungsNummer;

				// The calculator is cloned rather than shared; a null calculator stays null.
				this._kostenCalculator = source.KostenCalculator?.Clone();

				//4 Wichtige Prpperties vom Item
				this._betragEw = source.BetragEW;
				this._faktor = source.Faktor;
				this._istBetragManuell = source.IstBetragManuell;
				this._istManuell = source.IstManuell;
				this._rahmenvertragsHandle = source.RahmenvertragsHandle;

				// The clone of an unchanged item is itself unchanged.
				this._dirty = source.Dirty;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// kopiert die Information des DataObjektes in die Instanz
		/// </summary>
		/// <param name="dataItem">Das VO für Datensätze für die Tabelle BelegeZusatzkostenSplit</param>
		public void CopyFrom(BelegeZusatzkostenSplitDataItem dataItem)
		{
			try
			{
				this.MandantId = dataItem.Mandant;

				//die Informationen model und transaktional
				this._faktor = dataItem.Faktor.GetValueOrDefault();
				this.BetragEW = dataItem.BetragEW.GetValueOrDefault();
				this._istBetragManuell = dataItem.IstBetragManuell;
				this._istManuell = dataItem.IstManuell;
				if (this._kostenCalculator != null && this._kostenCalculator.UmlageBasis != dataItem.UmlageBasis.GetValueOrDefault())
					this._kostenCalculator.UmlageBasis = dataItem.UmlageBasis.GetValueOrDefault();
				if (this._kostenCalculator != null && this._kostenCalculator.UmlageBasisME != dataItem.UmlageBasisME)
					this._kostenCalculator.UmlageBasisME = dataItem.UmlageBasisME;
				// The field is written directly, so the parent's MitRahmenvertrag is not updated
				// on load.
				this._rahmenvertragsHandle = dataItem.RahmenvertragId.GetValueOrDefault();

				//die TAN-Information
				if (dataItem.AenderungsNr > 0) //transaktionale Daten
					this._aenderungsNummer = dataItem.AenderungsNr;

				// Freshly loaded data counts as unchanged.
				this._dirty = false;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Writes this share into a BelegeZusatzkostenSplit row. This needs a parent collection
		/// with a parent item, and position info that matches a line of the Beleg. A MandantId of 0
		/// is replaced on this item too.
		/// </summary>
		public void CopyTo(Mandant man, Beleg beleg, BelegeZusatzkostenSplitDataItem dataItem)
		{
			try
			{
				BelegPosition belPos = Helper.BasicFunctions.GetBelegPositionByPosInfo(beleg, this.ParentPosInfo);

				if (this.MandantId == 0)
					this.MandantId = man.Id;
				dataItem.Mandant = this.MandantId;

				dataItem.AenderungsNr = this._aenderungsNummer;
				dataItem.BelID = belPos.GetBelegHandleOrHandleNew();
				dataItem.ID = this.ParentCollection.ParentZusatzkostenItem.Id;
				// SplitID is the current position, so the order of items determines the stored
				// SplitIDs.
				dataItem.SplitID = this.Id;
				dataItem.BelPosID = belPos.GetHandleOrHandleNew();

				//die Informationen model und transaktional
				dataItem.Faktor = (float)this.Faktor;
				dataItem.BetragEW = this.BetragEW;
				dataItem.IstBetragManuell = this.IstBetragManuell;
				dataItem.IstManuell = this.IstManuell;
				dataItem.UmlageBasis = this.UmlageBasis;
				dataItem.UmlageBasisME = this.UmlageBasisME;
				dataItem.RahmenvertragId = this.RahmenvertragsHandle;

				//die TAN-Information
				if (this.AenderungsNummer > 0) //transaktionale Daten
					dataItem.AenderungsNr = this.AenderungsNummer;
				else //model-Änderung
					dataItem.AenderungsNr = 0;

				// Saved state counts as unchanged.
				this._dirty = false;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// checks for euqality
		/// </summary>
		/// <param name="obj">item to compare</param>
		/// <param name="mitCollectionKey">Soll der CollectionKey geprüft werden</param>
		/// <returns>true wenn equal, false wenn not equal</returns>
		public bool Equals(ZusatzkostenSplitItem obj, bool mitCollectionKey)
		{
			// The Dirty flag is part of equality, so two items with equal values but different
			// dirty state are unequal. The framework contract handle, change number and position
			// are not compared.
			if (obj == null)
				return false;
			else if (ReferenceEquals(this, obj))
				return true;
			else if (!Equals(obj.MandantId, this.MandantId))
				return false;

			if (!decimal.Equals(obj.BetragEW, this.BetragEW))
				return false;
			else if (!Equals(obj.Dirty, this.Dirty))
				return false;
			else if (!Equals(obj.Faktor, this.Faktor))
				return false;
			else if (!Equals(obj.IstBetragManuell, this.IstBetragManuell))
				return false;
			else if (!Equals(obj.IstManuell, this.IstManuell))
				return false;
			else
			{
				if (mitCollectionKey)
				{
					if (!string.Equals(obj.CollectionKey, this.CollectionKey))
						return false;
				}

				// Without a calculator, UmlageBasis counts as 0 and the UmlageBasisME check
				// throws.
				if (!decimal.Equals(obj.UmlageBasis, UmlageBasis))
					return false;
				else if (!string.Equals(obj.UmlageBasisME, this.UmlageBasisME))
					return false;

				return true;
			}
		}

		#endregion

		/// <summary>
		/// so wird das ZusatzkostenSplitTan in der EvoS100-Fehlermeldung.log angezeigt
		/// </summary>
		/// <returns></returns>
		public override string ToString()
		{
			string vdStr =
				string.Format(
					"ID: '{0}'; BetragEW: '{1}'; IstBetragManuell: '{2}'; Faktor: '{3}'; UmlageBasis: '{4}'; UmlageBasisME: '{5}'; RavID: '{6}'",
					this.Id, this.BetragEW, this.IstBetragManuell, this.Faktor, this.UmlageBasis, this.UmlageBasisME, this.RahmenvertragsHandle);

			return vdStr;
		}
		#region IDisposable Member

		/// <summary>
		/// ist für die Verwendung von 'using'
		/// </summary>
		/// <param name="disposing">noch nicht benötigt wird es "falsch"</param>
		protected virtual void Dispose(bool disposing)
		{
			if (this._disposed)
				return;
			if (disposing)
			{
				// Only references are dropped; afterwards Id and UmlageBasis return 0.
				_parentCollection = null;
				_posInfo = null;
				_kostenCalculator = null;
			}

			this._disposed = true;
		}

		/// <summary>
		/// ist für die Verwendung von 'using'
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}
		#endregion
	}
}
