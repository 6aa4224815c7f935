/*
 * Holds one editable price-list header for a Mandant, identified by Id: Bezeichnung, Gruppe, the
 * GueltigVon date, a ZonenId and a Preiseinheit. Preisquotient is not stored; it is computed from
 * Preiseinheit on each read. Dirty starts true and setters raise it only for differing values.
 * Initialize and SetId write fields without touching Dirty.
 */
using System;
using belnetor.Shared.Data;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    public class ZusatzkostenKreditorZonenPreislistenItem : IDisposable
    {
        #region Fields
        private bool _disposed;
        private short _mandant;
        private int _id;
        private string _bezeichnung;
        private string _gruppe;
        private DateTime _gueltigVon;
        private int _zonenId;
        private short _preiseinheit;
        private string _memo;
        private bool _dirty;
        #endregion //Fields

        #region Constructor
        public ZusatzkostenKreditorZonenPreislistenItem()
        {
            _dirty = true;
        }
        public ZusatzkostenKreditorZonenPreislistenItem(short mandantId)
            : this()
        {
            // Chained after the parameterless constructor, so Preiseinheit 1 is set on an instance
            // that is already Dirty.
            Initialize(mandantId);
        }
        #endregion //Constructor

        #region Properties
        [SqlIgnoreProperty]
        public bool Dirty { get { return _dirty; } set { _dirty = value; } }
        [SqlColumnNameProperty("ID")]
        public int Id
        {
            get { return _id; }
            set
            {
                if (Equals(value, _id)) return;
                _id = value;
                _dirty = true;
            }
        }
        public short Mandant
        {
            get { return _mandant; }
            set
            {
                if (Equals(value, _mandant)) return;
                _mandant = value;
                _dirty = true;
            }
        }
        [SqlColumnNameProperty("ZonenID")]
        public int ZonenId
        {
            get { return _zonenId; }
            set
            {
                if (Equals(_zonenId, value))
                    return;
                _zonenId = value;
                _dirty = true;
            }
        }
        public string Bezeichnung
        {
            get { return _bezeichnung; }
            set
            {
                if (string.Equals(value, _bezeichnung)) return;
                _bezeichnung = value;
                _dirty = true;
            }
        }
        public string Gruppe
        {
            get { return _gruppe; }
            set
            {
                if (string.Equals(value, _gruppe)) return;
                _gruppe = value;
                _dirty = true;
            }
        }
        public DateTime GueltigVon
        {
            get { return _gueltigVon; }
            set
            {
                // DateTime.Equals compares ticks only, so two values with the same ticks but a
                // different Kind count as equal and leave Dirty unchanged.
                if (DateTime.Equals(value, _gueltigVon)) return;
                _gueltigVon = value;
                _dirty = true;
            }
        }
        public short Preiseinheit
        {
            get { return _preiseinheit; }
            set
            {
                if (Equals(_preiseinheit, value)) return;
                _dirty = true;
                _preiseinheit = value;
            }
        }
        [SqlIgnoreProperty]
        public int Preisquotient
        {
            get
            {
                // When Info.IsNullOrEmpty reports Preiseinheit as set, the quotient is 10 to the
                // power of Preiseinheit − 1: Preiseinheit 1 gives 1, 2 gives 10, 3 gives 100.
                // Otherwise the getter returns 1.
                if (!Info.IsNullOrEmpty(Preiseinheit))
                    return (Convert.ToInt32(Math.Pow(10, Preiseinheit - 1)));
                return (1);
            }
        }
        public string Memo
        {
            get { return _memo; }
            set
            {
                if (string.Equals(value, _memo)) return;
                _memo = value;
                _dirty = true;
            }
        }
        #endregion //Properties

        #region Methoden
        public void SetId(int newId)
        {
            // Writes Id without marking Dirty.
            _id = newId;
        }
        /// <summary>
        /// Sets Mandant and Preiseinheit 1, which makes Preisquotient 10^0 = 1; GueltigVon stays
        /// DateTime.MinValue on a new instance.
        /// </summary>
        public void Initialize(short mandantId)
        {
            _mandant = mandantId;
            _preiseinheit = 1;
        }
        public override string ToString()
        {
            // Shows Bezeichnung in brackets after Id; Mandant and Memo are not included.
            return string.Format("ID: '{0}' ({1}); ZonenId: '{2}'; Gruppe: '{3}'; GueltigVon: '{4}'; Preiseinheit: '{5}'", _id, _bezeichnung, _zonenId, _gruppe, _gueltigVon, _preiseinheit);
        }

        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // Only sets _disposed; repeated calls return at once.
            if (_disposed) return;
            _disposed = true;
        }
        /// <summary>
        /// Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        /// </summary>
        public void Dispose()
        {
            // Bereinigungscode in Dispose(bool disposing) weiter oben ändern.
            Dispose(true);

            // auskommentieren, wenn der Finalizer überschrieben wird.
            GC.SuppressFinalize(this);
        }
        #endregion //Methoden
    }
}
