using System;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
	/// <summary>
	/// stellt die Informationen einer Rückstellungsbuchung bereit.
	/// </summary>
	public class ZusatzkostenRueckstellungsBuchungenItem : IDisposable
	{
		#region private member
		/// <summary>
		/// ist true, wenn der Speicher freigegeben wurde
		/// </summary>
		private bool _disposed;

		/// <summary>
		/// stellt den CollectionKey dar
		/// </summary>
		private string _collectionKey;
		/// <summary>
		/// stellt die eindeutige Id der Buchung dar
		/// </summary>
		private int _id;
		/// <summary>
		/// stellt den Mandanten dar
		/// </summary>
		private short _mandant;
		/// <summary>
		/// stellt den Kreditor dar
		/// </summary>
		private string _kreditor;
		/// <summary>
		/// stellt die OP-Id dar
		/// OpHandle
		/// </summary>
		private int _rueckstellungsOpId;
		/// <summary>
		/// stellt das Konto dar
		/// </summary>
		private string _konto;
		/// <summary>
		/// stellt das Gegenkonto dar
		/// </summary>
		private string _gegenkonto;
		/// <summary>
		/// stellt die Buchungsinformationen der Sage100
		/// </summary>
		private int _fibuTan;
		/// <summary>
		/// stellt eine Referenz auf eine Sage100 Sachkontenbuchung
		/// OsachkontenMobility.ID
		/// </summary>
		private int _referenzId;
		/// <summary>
		/// ist true, wenn es sich um eine Rückstellungsbuchung handelt
		/// </summary>
		private bool _istRueckstellung;
		/// <summary>
		/// Ist true, wenn die Rückstellungsbuchung wieder aufgelöst wurde
		/// </summary>
		private bool _istAufloesung;
		/// <summary>
		/// Ist wenn von Sage storniert wurde
		/// </summary>
		private bool _istStorniert;
		/// <summary>
		/// ist true, wenn die Sachkontenbuchung die Ausbuchung von der Sache100 ist
		/// </summary>
		private bool _istOpAusbuchung;
		/// <summary>
		/// der letzte geladene (gespeicherte) Betrag -- nötig zum errechnen des anteiligen Betrages bei Ratenzahlung
		/// </summary>
		private decimal _buchungsbetragLoad;
		/// <summary>
		/// der Buchungsbetrag
		/// </summary>
		private decimal _buchungsbetrag;
		/// <summary>
		/// stellt das Buchungsdatum dar
		/// </summary>
		private DateTime _buchungsdatum;
		/// <summary>
		/// stellt den Buchungstext dar
		/// </summary>
		private string _buchungstext;
		/// <summary>
		/// stellt das Memofeld dar
		/// </summary>
		private string _buchungsmemo;
		/// <summary>
		/// stellt den Belegtyp dar
		/// </summary>
		private short _belegtyp;
		/// <summary>
		/// stellt den Belegkopf-Handle dar
		/// </summary>
		private int _belId;
		/// <summary>
		/// der A0-Belegnummer
		/// </summary>
		private string _belegnummer;
		/// <summary>
		/// der A0-Belegmatchcode
		/// </summary>
		private string _belegmatchcode;
		/// <summary>
		/// der A0-Belegempfänger
		/// </summary>
		private string _belegA0Empfaenger;
		/// <summary>
		/// ist true, wenn was im Objekt geändert wurde
		/// </summary>
		private bool _dirty;
		#endregion

		#region constructors
		/// <summary>
		/// erzeugt eine neue, geänderte Rückstellungsbuchung
		/// </summary>
		public ZusatzkostenRueckstellungsBuchungenItem()
		{
			// A new instance counts as changed until something resets Dirty.
			this._dirty = true;
		}

		/// <summary>
		/// erzeugt eine Rückstellungsbuchung aus den übergebenen Daten (ohne Id)
		/// </summary>
		/// <param name="rueckstellungsBuchung">die zu kopierende Rückstellungsbuchung</param>
		public ZusatzkostenRueckstellungsBuchungenItem(TZusatzkostenRueckstellungsBuchungenItem rueckstellungsBuchung)
			: this()
		{
			// The Id is not copied and stays 0. Dirty is then taken from the source, which
			// overrides the true set by the parameterless constructor.
			CopyFrom(rueckstellungsBuchung, false);
		}
		#endregion

		#region AccessorMethods
		/// <summary>
		/// der Collectionkey
		/// </summary>
		[SqlIgnoreProperty]
		public string CollectionKey
		{
			get
			{
				return _collectionKey;
			}
			protected internal set
			{
				_collectionKey = value;
			}
		}

		/// <summary>
		/// gibt den Status des letzten Laden / Speicherns an.
		/// </summary>
		[SqlIgnoreProperty]
		public bool Dirty
		{
			get
			{
				return _dirty;
			}
			set
			{
				_dirty = value;
			}
		}

		/// <summary>
		/// stellt die eindeutige Id der Buchung dar
		/// </summary>
		[SqlColumnNameProperty("ID")]
		public int Id
		{
			get { return _id; }
			set
			{
				// Every setter returns early on an equal value, so Dirty only becomes true on a
				// real change. No setter ever resets Dirty.
				if (Equals(value, _id))
					return;
				_id = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt den Mandanten dar
		/// </summary>
		public short Mandant
		{
			get { return _mandant; }
			set
			{
				if (Equals(value, _mandant))
					return;
				_mandant = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt den Kreditor dar
		/// </summary>
		public string Kreditor
		{
			get { return _kreditor; }
			set
			{
				// The static String.Equals compares ordinally and treats null and "" as different,
				// so changing null to "" marks the item dirty.
				if (String.Equals(value, _kreditor))
					return;
				_kreditor = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt die OP-Id dar
		/// </summary>
		[SqlColumnNameProperty("RueckstellungsOpID")]
		public int RueckstellungsOpId
		{
			get { return _rueckstellungsOpId; }
			set
			{
				if (Equals(value, _rueckstellungsOpId))
					return;
				_rueckstellungsOpId = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt das Konto dar
		/// </summary>
		public string Konto
		{
			get { return _konto; }
			set
			{
				if (String.Equals(value, _konto))
					return;
				_konto = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt das Gegenkonto dar
		/// </summary>
		public string Gegenkonto
		{
			get { return _gegenkonto; }
			set
			{
				if (String.Equals(value, _gegenkonto))
					return;
				_gegenkonto = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt die Buchungsinformationen der Sage100
		/// </summary>
		public int FibuTan
		{
			get { return _fibuTan; }
			set
			{
				if (Equals(value, _fibuTan))
					return;
				_fibuTan = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt eine Referenz auf eine Sage100 Sachkontenbuchung
		/// OsachkontenMobility.ID
		/// </summary>
		[SqlColumnNameProperty("ReferenzID")]
		public int ReferenzId
		{
			get { return _referenzId; }
			set
			{
				if (Equals(value, _referenzId))
					return;
				_referenzId = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// ist true, wenn es sich um eine Rückstellungsbuchung handelt
		/// </summary>
		public bool IstRueckstellung
		{
			get { return _istRueckstellung; }
			set
			{
				if (Equals(value, _istRueckstellung))
					return;
				_istRueckstellung = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// Ist true, wenn die Rückstellungsbuchung wieder aufgelöst wurde
		/// </summary>
		public bool IstAufloesung
		{
			get { return _istAufloesung; }
			set
			{
				if (Equals(value, _istAufloesung))
					return;
				_istAufloesung = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// Ist wenn von Sage storniert wurde
		/// </summary>
		public bool IstStorniert
		{
			get { return _istStorniert; }
			set
			{
				if (Equals(value, _istStorniert))
					return;
				_istStorniert = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// ist true, wenn die Sachkontenbuchung die Ausbuchung von der Sage100 ist
		/// </summary>
		public bool IstOpAusbuchung
		{
			get { return _istOpAusbuchung; }
			set
			{
				if (Equals(value, _istOpAusbuchung))
					return;
				_istOpAusbuchung = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// der Buchungsbetrag
		/// </summary>
		public decimal Buchungsbetrag
		{
			get { return _buchungsbetrag; }
			set
			{
				if (decimal.Equals(value, _buchungsbetrag))
					return;
				_buchungsbetrag = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// der letzte geladene (gespeicherte) Betrag -- nötig zum errechnen des anteiligen Betrages bei Ratenzahlung
		/// </summary>
		[SqlIgnoreProperty]
		public decimal BuchungsbetragLoad
		{
			get { return _buchungsbetragLoad; }
			// Setting the loaded amount also marks the item dirty, although the property is not
			// mapped to a column.
			internal set
			{
				if (decimal.Equals(value, _buchungsbetragLoad))
					return;
				_buchungsbetragLoad = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt das Buchungsdatum dar
		/// </summary>
		public DateTime Buchungsdatum
		{
			get { return _buchungsdatum; }
			set
			{
				if (DateTime.Equals(value, _buchungsdatum))
					return;
				_buchungsdatum = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt den Buchungstext dar
		/// </summary>
		public string Buchungstext
		{
			get { return _buchungstext; }
			set
			{
				if (String.Equals(value, _buchungstext))
					return;
				_buchungstext = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt das Memofeld dar
		/// </summary>
		public string Buchungsmemo
		{
			get { return _buchungsmemo; }
			set
			{
				if (String.Equals(value, _buchungsmemo))
					return;
				_buchungsmemo = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt den Belegtyp dar
		/// </summary>
		public short Belegtyp
		{
			get { return _belegtyp; }
			set
			{
				if (Equals(value, _belegtyp))
					return;
				_belegtyp = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// stellt den Belegkopf-Handle dar
		/// </summary>
		[SqlColumnNameProperty("BelID")]
		public int BelId
		{
			get { return _belId; }
			set
			{
				if (Equals(value, _belId))
					return;
				_belId = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// der A0-Belegnummer
		/// </summary>
		public string Belegnummer
		{
			get { return _belegnummer; }
			set
			{
				if (String.Equals(value, _belegnummer))
					return;
				_belegnummer = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// der A0-Belegmatchcode
		/// </summary>
		public string Belegmatchcode
		{
			get { return _belegmatchcode; }
			set
			{
				if (String.Equals(value, _belegmatchcode))
					return;
				_belegmatchcode = value;
				this.Dirty = true;
			}
		}

		/// <summary>
		/// der A0-Belegempfänger
		/// </summary>
		public string BelegA0Empfaenger
		{
			get { return _belegA0Empfaenger; }
			set
			{
				if (String.Equals(value, _belegA0Empfaenger))
					return;
				_belegA0Empfaenger = value;
				this.Dirty = true;
			}
		}
		#endregion

		#region public methods
		/// <summary>
		/// setzt eine neue Belegkopf-Id
		/// </summary>
		/// <param name="newId"></param>
		public void SetId(int newId)
		{
			// This writes the field directly, so unlike the Id property it leaves Dirty unchanged.
			_id = newId;
		}

		/// <summary>
		/// setzt eine neue OP-Id und Id
		/// </summary>
		/// <param name="newId"></param>
		/// <param name="newOpId"></param>
		public void SetId(int newId, int newOpId)
		{
			// Both fields are written without touching Dirty.
			this._id = newId;
			this._rueckstellungsOpId = newOpId;
		}
		#endregion

		#region internal methods
		/// <summary>
		/// Kopiert die übergebenen Daten in die aktuelle Instanz
		/// </summary>
		/// <param name="item">das zu kopierende Objekt (Item)</param>
		/// <param name="copyId"></param>
		public virtual void CopyFrom(ZusatzkostenRueckstellungsBuchungenItem item, bool copyId)
		{
			// Fields are written directly, bypassing the setters. Dirty is taken from the source
			// at the end. CollectionKey is not copied, so the copy keeps its own key and can sit
			// in a collection next to the source.
			try
			{
				var castItem = item;
				if (copyId) this._id = castItem.Id;
				this._mandant = castItem.Mandant;
				this._kreditor = castItem.Kreditor;
				this._rueckstellungsOpId = castItem.RueckstellungsOpId;
				this._konto = castItem.Konto;
				this._gegenkonto = castItem.Gegenkonto;
				this._fibuTan = castItem.FibuTan;
				this._referenzId = castItem.ReferenzId;
				this._istRueckstellung = castItem.IstRueckstellung;
				this._istAufloesung = castItem.IstAufloesung;
				this._istStorniert = castItem.IstStorniert;
				this._istOpAusbuchung = castItem.IstOpAusbuchung;
				this._buchungsbetrag = castItem.Buchungsbetrag;
				this._buchungsbetragLoad = castItem.BuchungsbetragLoad;
				this._buchungsdatum = castItem.Buchungsdatum;
				this._buchungstext = castItem.Buchungstext;
				this._buchungsmemo = castItem._buchungsmemo;
				this._belegtyp = castItem.Belegtyp;
				this._belId = castItem.BelId;
				this._belegnummer = castItem.Belegnummer;
				this._belegmatchcode = castItem.Belegmatchcode;
				this._belegA0Empfaenger = castItem.BelegA0Empfaenger;
				this._dirty = castItem.Dirty;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}

		/// <summary>
		/// Kopiert die übergebenen Daten in die aktuelle Instanz
		/// </summary>
		/// <param name="item">das zu kopierende Objekt (Item)</param>
		/// <param name="copyId"></param>
		public void CopyFrom(TZusatzkostenRueckstellungsBuchungenItem item, bool copyId)
		{
			try
			{
				// The base copy runs first. With copyId the Id is then replaced by
				// RueckstellungsBuchungsId, so it never comes from the source's Id property.
				CopyFrom((ZusatzkostenRueckstellungsBuchungenItem)item, copyId);

				var castItem = item;
				// This overload sets only the Id; RueckstellungsOpId keeps the value copied above.
				if (copyId) SetId(castItem.RueckstellungsBuchungsId);
				this._dirty = castItem.Dirty;
			}
			catch (Exception ex)
			{
				TraceLog.LogException(ex);
				throw;
			}
		}
		#endregion

		/// <summary>
		/// Stringüberschreibung für BugOffline
		/// </summary>
		public override string ToString()
		{
			// Declared as override, so calls through object or string formatting use this text.
			return
				$"ID: '{this._id}'; Buchungsbetrag: '{this._buchungsbetrag}'; Kreditor: '{this._kreditor}'; RueckstellungsOpId: '{this._rueckstellungsOpId}'; Konto: '{this._konto}'; Gegenkonto: '{this._gegenkonto}'" +
				$"; FibuTan: '{this._fibuTan}'; IstRueckstellung: '{this._istRueckstellung}'; IstAufloesung: '{this._istAufloesung}'; Belegnummer: '{this._belegnummer}'";
		}

		/// <summary>
		/// ist für die Verwendung von 'using'
		/// </summary>
		/// <param name="disposing">noch nicht benötigt wird es "falsch"</param>
		protected virtual void Dispose(bool disposing)
		{
			// No resources are held; disposing only marks the instance.
			if (_disposed)
				return;
			if (disposing)
			{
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
	}
}
