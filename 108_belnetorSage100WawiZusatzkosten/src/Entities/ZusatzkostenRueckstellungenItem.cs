using System;
using belnetor.Shared.Data;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// Speichert die Daten vom Typ <see cref="ZusatzkostenRueckstellungenItem"/>
    /// </summary>
    /// <history>12.06.2012 Store: Table name and column name changed</history>
    /// <history>03.07.2012 Store: Table name and column name changed</history>
    public class ZusatzkostenRueckstellungenItem : IDisposable
    {
        #region Fields (9)

        /// <summary>
        /// The collection assigns this key when the item is added.
        /// </summary>
        private string _collectionKey;
        private int _id;
        private short _mandant;
        private string _kreditor;
        private string _rueckstellungsOp;
        private decimal _sRueckstellungsbetrag;
        private decimal _sAufloesungsbetrag;
        private bool _istAusgebucht;
        /// <summary>
        /// Holds the IstAusgebucht value from loading, so the current and the loaded state can be
        /// compared.
        /// </summary>
        private bool _istAusgebuchtLoad;
        private DateTime _aenderungsdatum;
        private bool _dirty;
        /// <summary>Ist das Element schon freigegeben worden?</summary>
        private bool _disposed;
        #endregion Fields

        #region Constructors (2)

        /// <summary>
        /// Standardkonstruktor
        /// </summary>
        public ZusatzkostenRueckstellungenItem()
        {
            //neue Objekte sind immer "dirty"
            _dirty = true;
        }

        /// <summary>
        /// Konstruktor mit Element <see cref="TZusatzkostenRueckstellungenItem"/>.
        /// </summary>
        /// <param name="rueckstellung"></param>
        public ZusatzkostenRueckstellungenItem(TZusatzkostenRueckstellungenItem rueckstellung)
            : this()
        {
            //Item von <paramref name="rueckstellung"/> verwenden
            CopyFrom(rueckstellung, false);
        }

        #endregion Constructors

        #region Properties (17)
        
        /// <summary>
        /// Eindeutiger Schlüssel für diesen Eintrag in der Kollektion
        /// </summary>
        [SqlIgnoreProperty]
        public string CollectionKey
        {
            get { return _collectionKey; }
            // Set only by the collection or by derived classes, when the item is added.
            protected internal set { _collectionKey = value; }
        }
        
        /// <summary>
        /// Wird gesetzt, wenn der Eintrag geändert wurde. In diesem Fall soll auch das
        /// Änderungsdatum geändert werden.
        /// </summary>
        [SqlIgnoreProperty]
        public bool Dirty
        {
            get { return _dirty; }
            // Plain assignment; no related object is updated.
            set { _dirty = value; }
        }
        
        /// <summary>
        /// ID des Elements in der Datenbank (Wawi.TWawiZusatzkostenRueckstellungen)
        /// </summary>
        [SqlColumnNameProperty("ID")]
        public int Id
        {
            get { return _id; }
            set
            {
                //neuen Wert setzen
                if (object.Equals(value, _id)) return;
                // Only a real change marks the item as dirty; assigning the same ID leaves Dirty
                // as it is.
                _id = value;
                _dirty = true;
            }
        }
        
        /// <summary>
        /// Mandant
        /// </summary>
        public short Mandant
        {
            get { return _mandant; }
            set
            {
                //neuen Wert setzen
                if (object.Equals(value, _mandant)) return;
                _mandant = value;
                _dirty = true;
            }
        }
        
        /// <summary>
        /// Kreditor des OPs (optional)
        /// </summary>
        public string Kreditor
        {
            get { return _kreditor; }
            set
            {
                //neuen Wert setzen
                if (String.Equals(value, _kreditor)) return;
                // The comparison is ordinal and case-sensitive, so changing "k1" to "K1" marks the
                // item as dirty.
                _kreditor = value;
                _dirty = true;
            }
        }
        
        /// <summary>
        /// OP in der Fibu, auf dem die Rückstellung verbucht ist
        /// </summary>
        [SqlColumnNameProperty("RueckstellungsOP")]
        public string RueckstellungsOp
        {
            get { return _rueckstellungsOp; }
            set
            {
                //neuen Wert setzen
                if (String.Equals(value, _rueckstellungsOp)) return;
                _rueckstellungsOp = value;
                _dirty = true;
            }
        }
        
        /// <summary>
        /// Summe der Rückstellungs(Soll)buchungen
        /// </summary>
        public decimal SRueckstellungsbetrag
        {
            get { return _sRueckstellungsbetrag; }
            set
            {
                //neuen Wert setzen
                if (Decimal.Equals(value, _sRueckstellungsbetrag)) return;
                // Decimal.Equals compares by value, so 1.0 and 1.00 are equal and do not mark the
                // item as dirty.
                _sRueckstellungsbetrag = value;
                _dirty = true;
            }
        }
        
        /// <summary>
        /// Summe der Auflösungsbuchungen
        /// </summary>
        public decimal SAufloesungsbetrag
        {
            get { return _sAufloesungsbetrag; }
            set
            {
                //neuen Wert setzen
                if (Decimal.Equals(value, _sAufloesungsbetrag)) return;
                _sAufloesungsbetrag = value;
                _dirty = true;
            }
        }
        
        /// <summary>Wurde die Rückstellung bereits voll ausgebucht?</summary>
        /// <remarks>
        /// - Der Saldo (Differenz aus SRueckstellungsbetrag und SAufloesungsbetrag) beträgt null
        /// - Eine Buchung mit einer wiedereingesetzten Storno-Buchungsnr
        /// wird WŸrde durch isAusgebucht verhindert.
        /// </remarks>
        public bool IstAusgebucht
        {
            get { return _istAusgebucht; }
            set
            {
                //neuen Wert setzen
                if (object.Equals(value, _istAusgebucht)) return;
                _istAusgebucht = value;
                _dirty = true;
            }
        }
        
        /// <summary>
        /// Wurde die Rückstellung beim Laden schon als ausgebucht gekennzeichnet! Dieser Wert wird zwischen
        /// Akutallen Wert(IstAusgebucht) und dem Ursprungswert (IstAusgebuchtLoad) im Datenbankadapter verglichen
        /// um intern im RŸckstellungsbuchungen die Ausbuchungskennzeichen zu setzen wenn mehrer SŠtze in
        /// der Datenbank aktualisiert werden sollen.
        /// </summary>
        [SqlIgnoreProperty]
        public bool IstAusgebuchtLoad
        {
            get { return _istAusgebuchtLoad; }
            set
            {
                //neuen Wert setzen
                if (object.Equals(value, _istAusgebuchtLoad)) return;
                // Even this load marker sets Dirty when it changes.
                _istAusgebuchtLoad = value;
                _dirty = true;
            }
        }
        
        /// <summary>
        /// Ändeungsdatum. Wird von der RŸckstellungscollection gesetzt.
        /// </summary>
        public DateTime Aenderungsdatum
        {
            get { return _aenderungsdatum; }
            set
            {
                //neuen Wert setzen
                if (object.Equals(value, _aenderungsdatum)) return;
                _aenderungsdatum = value;
                _dirty = true;
            }
        }
        #endregion Properties

        #region Methods (10)

        // Public Methods (4)

        /// <summary>
        /// Neuen Schlüssel setzen
        /// </summary>
        /// <param name="newId"></param>
        public void SetId(int newId)
        {
            // Bypasses the setter, so assigning an ID after a save does not mark the item as
            // dirty.
            _id = newId;
        }

        /// <summary>
        /// Ändrungsdatum wird von der RŸckstellungsCollection gesetzt. Da diese Methode intern ist, kann die Clcontroller Methode UpdateRueckstellung() nicht
        /// verwendet werden.
        /// </summary>
        /// <param name="newAenderungsdatum"></param>
        internal void SetAenderungsdatum(DateTime newAenderungsdatum)
        {
            // Bypasses the setter, so setting the change date does not make the item dirty again.
            _aenderungsdatum = newAenderungsdatum;
        }
        /// <summary>
        /// Kopiert einen anderen <see cref="ZusatzkostenRueckstellungenItem"/> in diesen rein
        /// </summary>
        /// <param name="item">das zu kopierende ZusatzkostenRueckstellungenItem</param>
        /// <param name="copyId">
        /// wenn <see langword="true" />, wird die Id vom TWawiZusatzkostenRueckstellungenItem ebenfalls
        /// kopiert, ansonsten wird sie nicht kopiert
        /// </param>
        public virtual void CopyFrom(ZusatzkostenRueckstellungenItem item, bool copyId)
        {
            try
            {
                // With copyId false this item keeps its own ID; the constructor that takes a
                // TZusatzkostenRueckstellungenItem uses false.
                if (copyId) 
                    _id = item.Id;

                // Fields are written directly, so Dirty is changed only by the last assignment.
                // CollectionKey is not copied.
                _mandant = item.Mandant;
                _kreditor = item.Kreditor;
                _rueckstellungsOp = item.RueckstellungsOp;
                _sRueckstellungsbetrag = item.SRueckstellungsbetrag;
                _sAufloesungsbetrag = item.SAufloesungsbetrag;
                _istAusgebucht = item.IstAusgebucht;
                _istAusgebuchtLoad = item.IstAusgebuchtLoad; 
                _aenderungsdatum = item.Aenderungsdatum;
                // The source's Dirty replaces the true value set by the constructor.
                _dirty = item.Dirty;
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Kopiert den Inhalt von <see cref="TZusatzkostenRueckstellungenItem"/> in das 
        /// <see cref="ZusatzkostenRueckstellungenItem"/>
        /// </summary>
        /// <param name="item">das zu kopierende TWawiZusatzkostenRueckstellungenItem</param>
        /// <param name="copyId">
        /// wenn <see langword="true" />, wird die Id vom TWawiZusatzkostenRueckstellungenItem ebenfalls
        /// kopiert, ansonsten wird sie nicht kopiert
        /// </param>
        public void CopyFrom(TZusatzkostenRueckstellungenItem item, bool copyId)
        {
            try
            {
                // The cast selects the other overload; without it, this method would be chosen
                // again and would call itself. With copyId, the ID copied there is then replaced
                // by RueckstellungsId.
                CopyFrom((ZusatzkostenRueckstellungenItem) item, copyId);
                // TWawiZusatzkostenRueckstellungenItem-Kram: Eintrag dirty setzen
                if(copyId) SetId(item.RueckstellungsId);
                _dirty = item.Dirty;
            }
            catch (Exception ex)
            {
                belnetor.Sage100.Integration.Logging.TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Gibt das <see cref="ZusatzkostenRueckstellungenItem"/> als Zeichenkette zurück
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            // Example: "ID: '5'; Kreditor: 'K1' (OP7); SRueckstellungsbetrag: '100.00';
            // SAufloesungsbetrag: '0'; IstAusgebucht: 'False'".
            return string.Format("ID: '{0}'; Kreditor: '{1}' ({2}); SRueckstellungsbetrag: '{3}'", 
                _id, _kreditor, _rueckstellungsOp, _sRueckstellungsbetrag) +
                string.Format("; SAufloesungsbetrag: '{0}'; IstAusgebucht: '{1}'", _sAufloesungsbetrag, _istAusgebucht);
        }

        // Protected Virtual Methods (1)
        /// <summary>
        /// Gibt die Ressourcen frei
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // The item holds nothing to release, so Dispose only records that it ran.
            if (_disposed) return;
            _disposed = true;
        }
        #endregion Methods

        #region IDisposable Members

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
