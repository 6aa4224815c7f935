using System;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// Informationen zu dem einzelnen ZusatzkostenReferenzErfassungZkItem mit Quell- und ZielReferenz.
    /// </summary>
    public class ZusatzkostenReferenzErfassungZkItem : IDisposable
    {
    	#region Members
        #region Properties
        /// <summary>
        /// The collection assigns this key when the item is added, so it is empty until then.
        /// </summary>
        private string _collectionKey;
        /// <summary>eindeutiger Schlüssel innerhalb der ZusatzkostenReferenzErfassungZkItemCollection</summary>
        public string CollectionKey
        {
        	get { return this._collectionKey;  }
            // Only code in this assembly or in derived classes can set the key, which keeps key
            // assignment with the collections.
            protected internal set { this._collectionKey = value; }
        }
        private string _zkUuid;
        /// <summary>eine Sage-weite eindeutige ID zur Identifizierung des Datensatzes</summary>
        public string ZkUuid
        {
        	get { return this._zkUuid;  }
        	set
        	{
                // Unlike most setters, changing ZkUuid does not mark the item as dirty.
                if (object.Equals(value, _zkUuid)) return;
                this._zkUuid = value;
            }
        }
        private int _zkId;
        /// <summary>eindeutige ID für Zusatzkosten (TWawiZusatzkostenErfassungZk.ID)</summary>
        public int ZkId
        {
        	get { return this._zkId;  }
        	set
        	{
                if (object.Equals(value, _zkId)) return;
                // Only a real change sets Dirty. Assigning the same value leaves the flag as it
                // was. The other setters follow the same rule.
                _isDirty = true;
                this._zkId = value;
            }
        }
        private int _zkSplitId;
        /// <summary>eindeutige ID für ZusatzkostenSplit (TWawiZusatzkostenSplit.ID)</summary>
        public int ZkSplitId
        {
        	get { return this._zkSplitId;  }
        	set
        	{
                if (object.Equals(value, _zkSplitId)) return;
                _isDirty = true;
                this._zkSplitId = value;
            }
        }
		private string _kostenart;
        /// <summary>Kostenart (TWawiZusatzkostenErfassungZk.Kostenart)</summary>
        public string Kostenart
        {
        	get { return this._kostenart;  }
        	set
        	{
                if (object.Equals(value, _kostenart)) return;
                _isDirty = true;
                this._kostenart = value;
            }
        }
        private string _bezeichnung;
        /// <summary>Kosten-Bezeichnung</summary>
        public string Bezeichnung
        {
        	get { return this._bezeichnung;  }
        	set
        	{
                if (object.Equals(value, _bezeichnung)) return;
                _isDirty = true;
                this._bezeichnung = value;
            }
        }
        /// <summary>
        /// Stays null until it is set explicitly. Loading from the data row clears it.
        /// </summary>
        private decimal? _gesamtBetragBeleg;
        /// <summary>
		/// Beleg-Gesamtbetrag der <see cref="ZusatzkostenReferenzErfassungItem">Referenz</see>, wird beim laden gesetzt (TWawiBelegTagesDaten.T_Umsatzwert)
		/// </summary>
        public decimal? GesamtBetragBeleg
        {
            get { return this._gesamtBetragBeleg;  }
            set
            {
                if (object.Equals(value, _gesamtBetragBeleg)) return;
                _isDirty = true;
                this._gesamtBetragBeleg = value;
            }
        }
		/// <summary>
		/// A value of 0 means no base amount.
		/// </summary>
		private decimal _betrag;
        /// <summary>
		/// Basis zur Berechnung des Betrags im Splitfall. 0 => kein Basisbetrag vorhanden (und fortan auch nicht automatisch berechnet)
		/// </summary>
        public decimal Betrag
        {
        	get { return this._betrag;  }
        	set
        	{
                if (object.Equals(value, _betrag)) return;
                _isDirty = true;
                this._betrag = value;
            }
        }
		private decimal _prozentsatz;
        /// <summary>
		/// Basis zur Berechnung des Betrags im Splitfall. 0 => kein Basisprozentsatz vorhanden (und fortan auch nicht automatisch berechnet)
		/// </summary>
        public decimal Prozentsatz
        {
        	get { return this._prozentsatz;  }
        	set
        	{
                if (object.Equals(value, _prozentsatz)) return;
                _isDirty = true;
                this._prozentsatz = value;
            }
        }
        /// <summary>
        /// This is the value that the split loader scales by its factor.
        /// </summary>
        private decimal _gesamtBetrag;
        /// <summary>
        ///  Betrag der Zusatzkosten
        /// </summary>
        public decimal GesamtBetrag
        {
        	get { return this._gesamtBetrag;  }
        	set
        	{
                if (object.Equals(value, _gesamtBetrag)) return;
                _isDirty = true;
                this._gesamtBetrag = value;
            }
        }
        /// <summary>
        /// Kept beside GesamtBetrag so an edit can be detected by comparing the two.
        /// </summary>
        private decimal _gesamtBetragLoad;
        /// <summary>
        ///  originaler Betrag der Zusatzkosten (mit dem zuletzt geladenen/gespeicherten Wert)
        /// </summary>
        public decimal GesamtBetragLoad
        {
        	get { return this._gesamtBetragLoad;  }
        	set
        	{
                if (object.Equals(value, _gesamtBetragLoad)) return;
                _isDirty = true;
                this._gesamtBetragLoad = value;
            }
        }
        private bool _istGesamtpreisAenderbar;
        /// <summary>
        /// ist der <see cref="GesamtBetrag"/> ├żnderbar?
        /// </summary>
        public bool IstGesamtpreisAenderbar
        {
        	get { return this._istGesamtpreisAenderbar;  }
        	// This flag is not part of the dirty state; changing it never marks the item for
        	// saving.
        	set { this._istGesamtpreisAenderbar = value; }
        }
        private bool _istBetragManuell;
        /// <summary>
		/// wurde der <see cref="Betrag">Betrag-Wert</see> manuell ge├żndert?
		/// </summary>
        public bool IstBetragManuell
        {
        	get { return this._istBetragManuell;  }
        	set
        	{
                if (object.Equals(value, _istBetragManuell)) return;
                _isDirty = true;
                this._istBetragManuell = value;
            }
        }
        private bool _istGesamtBetragManuell;
        /// <summary>
		/// wurde der <see cref="GesamtBetrag">Gesamtbetrag</see> manuell ge├żndert? (im Splitfall 0)
		/// </summary>
        public bool IstGesamtBetragManuell
        {
        	get { return this._istGesamtBetragManuell;  }
        	set
        	{
                if (object.Equals(value, _istGesamtBetragManuell)) return;
                _isDirty = true;
                this._istGesamtBetragManuell = value;
            }
        }
		private bool _istManuell;
        /// <summary>
		/// wurden diese Zusatzkosten manuell hinzugef├╝gt?
		/// </summary>
        public bool IstManuell
        {
        	get { return this._istManuell;  }
        	set
        	{
                if (object.Equals(value, _istManuell)) return;
                _isDirty = true;
                this._istManuell = value;
            }
        }
        private ZusatzkostenReferenz _zusatzkostenReferenzQuelle;
        /// <summary>Datenbankinformation zur Quelle (Original-Zusatzkosten-Position)</summary>
        public ZusatzkostenReferenz ZusatzkostenReferenzQuelle
        {
        	get { return this._zusatzkostenReferenzQuelle;  }
        	// The given instance is stored as is and is not copied; the setter does not touch
        	// Dirty.
        	set { this._zusatzkostenReferenzQuelle = value; }
        }
        private ZusatzkostenReferenz _zusatzkostenReferenzZiel;
        /// <summary>Datenbankinformation zum Ziel (Basis-Zielposition)</summary>
        public ZusatzkostenReferenz ZusatzkostenReferenzZiel
        {
        	get { return this._zusatzkostenReferenzZiel;  }
        	// Like the source reference, it is stored without copying and without setting Dirty.
        	set { this._zusatzkostenReferenzZiel = value; }
        }
        private bool _istVonErfassungInZielUebernommen;
        /// <summary>
        /// wurden die Daten direkt aus der ZK-Erfassungliste ├╝bernommen?
        /// </summary>
        public bool IstVonErfassungInZielUebernommen
        {
            get { return this._istVonErfassungInZielUebernommen;  }
            // Not part of the dirty state.
            set { this._istVonErfassungInZielUebernommen = value; }
        }
        private bool _isDirty;
        /// <summary>
        /// Datensatz hat sich ge├żndert und muss gespeichert werden?
        /// </summary>
        public bool Dirty
        {
        	get { return this._isDirty;  }
        	set
        	{
        		// Clearing Dirty also clears it on both references, so one call resets the whole
        		// entry after saving. Setting it to true marks only this item.
        		if (!value)
        		{
                    //abh├Ąngige Eigenschaften auch setzten
        		    if (this._zusatzkostenReferenzQuelle != null)
                        this._zusatzkostenReferenzQuelle.Dirty = false;
                    if (this._zusatzkostenReferenzZiel != null)
                        this._zusatzkostenReferenzZiel.Dirty = false;
                }
        	    // The getter returns only this flag, so a change on a reference alone does not
        	    // show up here.
        	    this._isDirty = value; 
        	}
        }
        /*non-public*/
        #endregion Properties
		#region Methods
        /*Public*/
        #region Clone and Copy
        /// <summary>
        /// Alle Werte dieses Elements in <paramref name="dest"/> kopieren
        /// </summary>
        /// <param name="dest">Destination</param>
        /// <param name="deep">Listen kopieren ja/nein</param>
        public void CopyTo(ZusatzkostenReferenzErfassungZkItem dest, bool deep)
        {
            //Werte von diesen ZusatzkostenReferenzErfassungZkItem in <paramref name="dest"/> kopieren
            dest.CopyValues(this, true, true);
        }
        /// <summary>
        /// Alle Werte vom <paramref name="source"/> in diese ZusatzkostenReferenzErfassungZkItem kopieren
        /// </summary>
        /// <param name="source">Source</param>
        /// <param name="deep">Listen kopieren ja/nein</param>
        /// <param name="copyTan">t.A. kopieren?</param>
        /// <exception cref="ArgumentNullException">
        ///		<paramref name="source"/> ist <see langword="null"/>
        /// </exception>
        /// <history>
        /// 2011-07-25: deep wird nicht mehr ben├Âtigt
        /// </history>
        public void CopyValues(ZusatzkostenReferenzErfassungZkItem source, bool deep, bool copyTan)
        {
            // Rejected before any field is overwritten, so a failed call leaves this item
            // untouched.
            if (source == null) throw new ArgumentNullException("source");

            // With copyTan false the IDs of this item are kept, so values can be taken over from
            // another record without taking its identity.
            if(copyTan)
            {
                this._zkUuid = source.ZkUuid;
                this._zkId = source.ZkId;
                this._zkSplitId = source.ZkSplitId;
            }
            // Fields are written directly, bypassing the setters, so nothing here changes Dirty.
            // Dirty is taken from the source at the end.
            this._kostenart = source.Kostenart;
            this._bezeichnung = source.Bezeichnung;
            this._gesamtBetragBeleg = source.GesamtBetragBeleg;
            this._gesamtBetrag = source.GesamtBetrag;
            this._gesamtBetragLoad = source.GesamtBetragLoad;
            this._istBetragManuell = source.IstBetragManuell;
            this._istGesamtBetragManuell = source.IstGesamtBetragManuell;
            this._istManuell = source.IstManuell;
            this._betrag = source.Betrag;
            this._prozentsatz = source.Prozentsatz;
            // An existing reference object is reused and filled, so source and target never share
            // a reference instance.
            if (source.ZusatzkostenReferenzQuelle != null)
            {
                if (this._zusatzkostenReferenzQuelle == null)
                    this._zusatzkostenReferenzQuelle = new ZusatzkostenReferenz();
                this._zusatzkostenReferenzQuelle.CopyValues(source.ZusatzkostenReferenzQuelle);
            }
            else
                this._zusatzkostenReferenzQuelle = null;

            if (source.ZusatzkostenReferenzZiel != null)
            {
                if (this._zusatzkostenReferenzZiel == null)
                    this._zusatzkostenReferenzZiel = new ZusatzkostenReferenz();
                this._zusatzkostenReferenzZiel.CopyValues(source.ZusatzkostenReferenzZiel);
            }
            else
                this._zusatzkostenReferenzZiel = null;
            this._istGesamtpreisAenderbar = source.IstGesamtpreisAenderbar;
            this._istVonErfassungInZielUebernommen = source.IstVonErfassungInZielUebernommen;
		    // Set last, so the copy has the same dirty state as the source.
		    this._isDirty = source.Dirty;
        }
        /// <summary>
        /// Zusatzkosten Informationen von Datenaccess kopieren
        /// </summary>
        /// <param name="dataItem">Datenaccess Item</param>
        public void CopyFrom(BelegeZusatzkostenDataItem dataItem)
        {
            // A null dataItem raises NullReferenceException, which is logged and rethrown.
            try
            {
                this._zkId = dataItem.ID;
                this._kostenart = dataItem.Kostenart;
                // Bezeichnung is never null after loading.
                this._bezeichnung = dataItem.Bezeichnung ?? string.Empty;
                this._gesamtBetragBeleg = null;
                // A missing amount loads as 0.
                this._gesamtBetrag = dataItem.GesamtBetragEW.GetValueOrDefault();
                // The loaded amount is also the comparison value, so a freshly loaded entry counts
                // as unchanged.
                this._gesamtBetragLoad = this._gesamtBetrag;
                this._betrag = dataItem.Betrag.GetValueOrDefault();
                this._prozentsatz = dataItem.Prozentsatz.GetValueOrDefault();
                this._istGesamtBetragManuell = dataItem.IstGesamtBetragManuell;

                //ZusatzkostenReferenz
                var zusatzkostenReferenz = new ZusatzkostenReferenz();
                // A reference that is read as empty is stored as null, so the Contains and Get
                // lookups skip this entry.
                ZusatzkostenReferenzData.ReadZusatzkostenReferenzQuelle(zusatzkostenReferenz, dataItem);
                //leere Referenz nicht ├╝bernehmen
                if (ZusatzkostenReferenz.IsNullOrEmpty(zusatzkostenReferenz))
                    zusatzkostenReferenz = null;
                this._zusatzkostenReferenzQuelle = zusatzkostenReferenz;

                // Loading always leaves the item clean. The target reference and the manual flags
                // are not touched here.
                this._isDirty = false;
            }
            catch (Exception e)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
                throw;
            }
        }
        /// <summary>
        /// ZusatzkostenSplit-Informationen von Datenaccess kopieren
        /// </summary>
        /// <param name="dataItem">Datenaccess Item</param>
        public void CopyFrom(BelegeZusatzkostenSplitDataItem dataItem)
        {
            try
            {
                this._zkSplitId = dataItem.SplitID;
                // This multiplies the amount already present, so it must run after the other
                // CopyFrom and only once. Example: 120.00 with Faktor 0.25 gives 30.00, and a
                // second call gives 7.50. A missing Faktor counts as 0 and gives 0.
                this._gesamtBetrag = (decimal) ((double) this._gesamtBetrag*dataItem.Faktor.GetValueOrDefault());
                // The scaled share becomes the comparison value, so it is not treated as an edit.
                this._gesamtBetragLoad = this._gesamtBetrag;
                this._istBetragManuell = dataItem.IstBetragManuell;
                this._istManuell = dataItem.IstManuell;
                //ZusatzkostenReferenzQuelle
                if(this._zusatzkostenReferenzQuelle !=null)
                {
                    // A mismatch only stops debug builds; the reference is left as it is. A
                    // missing ReferenzBelPosID compares as 0.
                    if(this._zusatzkostenReferenzQuelle.ReferenzBelPosId != dataItem.ReferenzBelPosID.GetValueOrDefault())
                    {
                        System.Diagnostics.Debug.Assert(false, "???: ZusatzkostenReferenz-Quelle abweichend!");
                    }
                }
                //ZusatzkostenReferenzZiel: nur pr├╝fen, ob (evtl.) andere Zielposition
                if(this._zusatzkostenReferenzZiel!=null)
                {
                    // The split row decides the target position. When no target reference exists,
                    // nothing is created.
                    if(this._zusatzkostenReferenzZiel.ReferenzBelPosId != dataItem.BelPosID)
                    {
                        this._zusatzkostenReferenzZiel.ReferenzBelPosId = dataItem.BelPosID;
                    }
                }
                // Loading a split leaves the item clean as well.
                this._isDirty = false;
            }
            catch (Exception e)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(e);
                throw;
            }
        }
        /// <summary>
        /// Tiefe Kopie aller Werte vom dieser ZusatzkostenReferenzErfassungZkItem erzeugen.
        /// </summary>
        /// <returns>neu erzeugte ZusatzkostenReferenzErfassungZkItem</returns>
        public ZusatzkostenReferenzErfassungZkItem Clone()
        {
            // CollectionKey is not copied, so the clone gets its own key when it is added to a
            // collection.
            var item = new ZusatzkostenReferenzErfassungZkItem();
            //Werte von diese ZusatzkostenReferenzErfassungZkItem in <paramref name="item"/> kopieren
            item.CopyValues(this, true, true);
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
            // Dispose runs only once.
            if (_disposed) return;
            if (disposing)
            {
                // The references are only released, not disposed; other holders can keep using
                // them.
                this._zusatzkostenReferenzQuelle = null;
                this._zusatzkostenReferenzZiel = null;
            }
            //"managed" Ressourcen freigegeben
            _disposed = true;
        }
        #endregion Methods
        #region Constructors
        /// <summary>
        /// Standardkonstruktor
        /// </summary>
        public ZusatzkostenReferenzErfassungZkItem()
        {
            // By default the total can be changed; CopyValues overwrites this value.
            this._istGesamtpreisAenderbar = true;
        }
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
	}
	#endregion Members
}
