/*
 * Holds one additional-cost entry of a Beleg: its cost type (a cloned ZusatzkostenArtItem),
 * amounts, manual-override flags, posting handles, source and target references, and a collection
 * of split items that distribute the total. The entry is loaded from and written to flat
 * BelegeZusatzkostenDataItem rows with CopyFrom and CopyTo, and it is duplicated with Clone, which
 * calls CopyValues and then clones each split item. A ZusatzkostenCalculator can be attached after
 * the cost type is set. Setting the cost type or calling Clear discards the calculator, so it has
 * to be built again afterwards. A Dirty flag tracks changes and also takes in the flags of the
 * split collection and of both references.
 */
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using System.Collections.Generic;
using belnetor.Sage100.Integration.Telrirel;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Entities
{
    /// <summary>
    /// One cost entry, owned by a ZusatzkostenCollection. It owns its ZusatzkostenSplitCollection
    /// and disposes it in Dispose.
    /// </summary>
    public class ZusatzkostenItem : IDisposable
    {
        /// <summary>
        /// Null until InitializeKostenCalculator runs. Clear, InitializeParents and Dispose set it
        /// back to null, and CopyValues replaces it with a clone of the source's calculator.
        /// </summary>
        ZusatzkostenCalculator _kostenCalculator;

        bool _disposed; // Flag, damit festgestellt werden kann, ob Dispose bereits mehrfach aufgerufen wurde.

        /// <summary>
        /// Key used by the owning collection. It is compared in Equals only when mitCollectionKey
        /// is true, and CopyValues and Clear leave it unchanged.
        /// </summary>
        string _collectionKey;
        /// <summary>
        /// A new GUID string per instance. CopyValues overwrites it only when copyTan is true, so a
        /// clone made through Clone keeps the source's identity.
        /// </summary>
        string _uuid;
        ZusatzkostenCollection _parentCollection;
        
        private ZusatzkostenSplitCollection _zusatzkostenSplit;

        private Mandant _mandant;
        private Int16 _mandantId;
        private int _id;
        private ZusatzkostenArtItem _zusatzkostenArt;

        // Berechnung
        private decimal _betrag;
        private decimal _prozentsatz;
        private Int16 _preiseinheit;
        private decimal _gesamtBetragEw;
        private bool _istGesamtBetragManuell;
        private bool _istEinzelpreisManuell;
        private bool _istManuell;

        // Verbuchung
        private int _rueckstellungId;
        private int _fibuTan;
        private int _zusatzkostenKontoId;
        private int _zusatzkostenKontoArtikelId;
        private string _kreditor;

        // Referenz
        bool _mitRahmenvertrag;
        ZusatzkostenReferenz _zusatzkostenReferenzQuelle;
        ZusatzkostenReferenz _zusatzkostenReferenzZiel;

        /// <summary>
        /// Set only by CopyFrom when the database row has a positive number, or by CopyValues with
        /// copyTan true. Clear resets it to 0, and CopyTo writes it back unchanged.
        /// </summary>
        int _aenderungsNummer;

        /// <summary>
        /// This item's own change flag. The Dirty getter additionally folds in the flags of the
        /// split collection and of both references.
        /// </summary>
        bool _dirty;

        #region Constructors

        /// <summary>
        /// The new item starts dirty with a fresh Uuid and an empty cost type that has no Mandant.
        /// It has no parent collection or split collection yet; the ZusatzkostenSplit getter
        /// creates the collection on first access.
        /// </summary>
        public ZusatzkostenItem()
        {
            _uuid = Guid.NewGuid().ToString();
            _zusatzkostenArt = new ZusatzkostenArtItem();
            _dirty = true;
        }

        /// <summary>
        /// Initialize runs Clear, and Clear sets _dirty to false, so an item made with this
        /// constructor starts clean although the default constructor set it dirty.
        /// </summary>
        public ZusatzkostenItem(Mandant man, ZusatzkostenCollection parentCollection)
            : this()
        {
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (parentCollection == null) throw new ArgumentNullException(nameof(parentCollection));

            Initialize(man, parentCollection);
        }
        #endregion
        #region Properties

        public string CollectionKey
        {
            get { return _collectionKey; }
            set { _collectionKey = value; }
        }

        public string Uuid
        {
            get { return _uuid; }
            set { _uuid = value; }
        }

        public Mandant Mandant { get { return _mandant; } }

        public Int16 MandantId
        {
            get { return _mandantId; }
            set { _mandantId = value; }
        }

        /// <summary>
        /// Die Identitity unserer tan Tabelle (p_Zusatzkosten)
        /// </summary>
        public int Id { get { return _id; } }

        /// <summary>
        /// The one-based position in the parent collection. For example, the third entry returns 3.
        /// Without a parent collection the result is 0.
        /// </summary>
        public int AnzeigeIndex
        {
            get
            {
                ZusatzkostenCollection col = ParentCollection;
                return (col == null ? 0 : col.IndexOf(this) + 1);
            }
        }

        public int AenderungsNummer
        {
            get { return _aenderungsNummer; }
        }

        /// <summary>
        /// While this is true, the setters of GesamtBetragEw, Betrag and Prozentsatz store the
        /// value without marking the item dirty. ResetParentReference turns it on and
        /// SetParentReference can turn it off for split items. The other setters ignore it.
        /// </summary>
        public bool SerialisierungAkiv { get; set; }

        public bool Dirty
        {
            get
            {
                // The checks stop at the first dirty child. Once a child flag is found, _dirty is
                // latched to true and stays true even if the child is later reset directly, until
                // Dirty is set to false here.
                if (!_dirty)
                {
                    if (_zusatzkostenSplit != null && _zusatzkostenSplit.Dirty) _dirty = true;
                    if (!_dirty)
                    {
                        if (_zusatzkostenReferenzQuelle != null)
                        {
                            if (_zusatzkostenReferenzQuelle.Dirty) _dirty = true;
                        }
                    }
                    if (!_dirty)
                    {
                        if (_zusatzkostenReferenzZiel != null)
                        {
                            if (_zusatzkostenReferenzZiel.Dirty) _dirty = true;
                        }
                    }
                }
                return _dirty;
            }
            set
            {
                // Only a reset to false is passed on to the split collection and both references.
                // Setting true marks just this item and leaves the children's flags as they are.
                if (!value)
                {
                    if (_zusatzkostenSplit != null) _zusatzkostenSplit.Dirty = false;
                    if (_zusatzkostenReferenzQuelle != null) _zusatzkostenReferenzQuelle.Dirty = false;
                    if (_zusatzkostenReferenzZiel != null) _zusatzkostenReferenzZiel.Dirty = false;
                }
                _dirty = value;
            }
        }

        public ZusatzkostenCollection ParentCollection
        {
            get { return _parentCollection; }
            set { _parentCollection = value; }
        }

        #region ZusatzkostenSplitItem

        public ZusatzkostenSplitCollection ZusatzkostenSplit
        {
            // Created lazily, so reading this property never returns null. This also holds after
            // Dispose, where a new empty collection would be created.
            get { return _zusatzkostenSplit ?? (_zusatzkostenSplit = new ZusatzkostenSplitCollection(this)); }
        }
        #endregion

        /// <summary>
        /// Name of the data-container field that carries the item as JSON (GARRITIX proxy container); holds no value itself.
        /// </summary>
        public string JsonText => null;

        #region ZusatzkostenArt
        public ZusatzkostenArtItem ZusatzkostenArt
        {
            get => _zusatzkostenArt;
            set { _zusatzkostenArt = value; }
        }

        public string Kostenart
        {
            // Throws a NullReferenceException when no cost type is set. Clear sets
            // _zusatzkostenArt to null, so code that calls Clear directly must assign a cost type
            // before it reads this property or calls CopyTo.
            get { return _zusatzkostenArt.Kostenart; }
        }
        #endregion

        #region Berechung

        public decimal GesamtBetragEwInternOhnePrio { get; set; }

        /// <summary>
        /// Gesamtbetrag der Zusatzkoste (EW) 
        /// </summary>
        /// Hier werden auch Sachkontenzeilen zusammengerechnet, welche von der Zusatzkoste abgeleitet wurden.
        public decimal GesamtBetragEw
        {
            get { return _gesamtBetragEw; }
            set
            {
                // An equal value is ignored so that it does not mark the item dirty. Together with
                // the return below, a value applied during serialization changes the amount
                // without marking the item as changed.
                if (decimal.Equals(value, _gesamtBetragEw)) return;
                _gesamtBetragEw = value;
                if (SerialisierungAkiv)
                    return;
                _dirty = true;
            }
        }

        /// <summary>
        /// Betrag/Hinweis der Zusatzkoste für den 'Einstieg'. 
        /// </summary>
        /// Dies ist nur ein informativer Wert! 
        public decimal Betrag
        {
            get { return _betrag; }
            set
            {
                if (decimal.Equals(value, _betrag)) return;
                _betrag = value;
                if (SerialisierungAkiv)
                    return;
                _dirty = true;
            }
        }

        /// <summary>
        /// Prozentsatz der Zusatzkoste für den 'Einstieg'. 
        /// </summary>
        /// Dies ist nur ein informativer Wert! 
        public decimal Prozentsatz
        {
            get { return _prozentsatz; }
            set
            {
                if (decimal.Equals(value, _prozentsatz)) return;
                _prozentsatz = value;
                if (SerialisierungAkiv)
                    return;
                _dirty = true;
            }
        }

        /// <summary>
        /// Preiseinheit als Potenz von 10 z.B. 1,2,3,4 statt 10,100, 1000 usw. 
        /// </summary>
        public Int16 Preiseinheit
        {
            get { return _preiseinheit; }
            set
            {
                // Unlike the three amount setters, this setter marks the item dirty even while
                // SerialisierungAkiv is set. It stores the exponent, not the divisor;
                // Preisquotient turns the exponent into the divisor.
                if (Equals(_preiseinheit, value)) return;
                _dirty = true;
                _preiseinheit = value;
            }
        }

        /// <summary>
        /// Die Preiseinheit als echten Quotienten zwischen 1 und N. 
        /// </summary>
        public int Preisquotient
        {
            // The divisor is 10 raised to (Preiseinheit − 1). For example, 3 gives 10² = 100 and 1
            // gives 10⁰ = 1. Zero is mapped to 1 before the power is taken, so a unit that was
            // never set divides by 1.
            get { return Preiseinheit == 0 ? 1 : Convert.ToInt32(Math.Pow(10, Preiseinheit - 1)); }
        }
        #endregion

        #region Verbuchung
        /// <summary>
        /// Des Rückstellungs-TAn in der Wawi [als Referenz auf den zu stornierende TAn]
        /// </summary>
        /// Durch die Verminderung aller AVKs durch die ZK entstehten TAns in Wawi...findet eine Rückstellung statt...deren TAn hier als Referenz dient
        public int RueckstellungId
        {
            get { return _rueckstellungId; }
            set
            {
                if (Equals(value, _rueckstellungId)) return;
                _rueckstellungId = value;
                _dirty = true;
            }
        }

        public int FibuTan
        {
            get { return _fibuTan; }
            set
            {
                if (Equals(value, _fibuTan)) return;
                _fibuTan = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Handle des Sachkontos welches zu verwenden ist
        /// </summary>
        public int ZusatzkostenKontoId
        {
            get { return _zusatzkostenKontoId; }
            set
            {
                if (Equals(_zusatzkostenKontoId, value)) return;
                _zusatzkostenKontoId = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Handle des in der Position genutzen Sachkontos
        /// </summary>
        public int ZusatzkostenKontoArtikelId
        {
            get { return _zusatzkostenKontoArtikelId; }
            set
            {
                if (Equals(_zusatzkostenKontoArtikelId, value)) return;
                _zusatzkostenKontoArtikelId = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Kreditor der mit der ZK beim Wareneingang angegeben wurde.
        /// </summary>
        /// Dieser Kreditor wird dann entsprechend in der tan-tabelle gesetzt.
        public string Kreditor
        {
            get { return _kreditor; }
            set
            {
                if (string.Equals(value, _kreditor)) return;
                _kreditor = value;
                _dirty = true;
            }
        }

        #region Verteilungs/Umlage

        /// <summary>
        /// Weißt für die Verteilung die Menge in der Preiseinheit aus. 
        /// </summary>
        /// Fehlt die Einheit, wird VorgangME als Fallback benutzt
        public Decimal UmlageBasis { get; set; }

        /// <summary>
        /// <see cref="UmlageBasis"/>
        /// </summary>
        public String UmlageBasisME { get; set; }

        /// <summary>
        /// Zusatzkoste wurde manuell geändert (EW)
        /// <para>Wird bei Umlage/Verteilung übersprungen, falls Differenz auf zu verteilenden Gesamtbetrag besteht</para>
        /// </summary>
        public bool IstEinzelpreisManuell
        {
            get { return _istEinzelpreisManuell; }
            set
            {
                if (Equals(value, _istEinzelpreisManuell)) return;
                _istEinzelpreisManuell = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Gesamtbetrag der Zusatzkosten wurde manuell geändert
        /// <para>Wird bei Umlage/Verteilung übersprungen, falls Differenz auf zu verteilenden Gesamtbetrag besteht</para>
        /// </summary>
        public bool IstGesamtBetragManuell
        {
            get { return _istGesamtBetragManuell; }
            set
            {
                if (Equals(value, _istGesamtBetragManuell)) return;
                _istGesamtBetragManuell = value;
                _dirty = true;
            }
        }

        /// <summary>
        /// Support Wawi-Zusatzkosten wurde manuell geändert
        /// <para>Wird bei Umlage/Verteilung übersprungen, falls Differenz auf zu verteilenden Gesamtbetrag besteht</para>
        /// </summary>
        public bool IstManuell
        {
            get { return _istManuell; }
            set
            {
                if (Equals(value, _istManuell)) return;
                _istManuell = value;
                _dirty = true;
            }
        }
        #endregion

        #endregion

        #region Referenzen

        /// <summary>
        /// Assigning this does not change Dirty. It is still written by CopyTo and compared in
        /// Equals.
        /// </summary>
        public bool MitRahmenvertrag
        {
            get { return _mitRahmenvertrag; }
            set
            {
                _mitRahmenvertrag = value;
            }
        }

        /// <summary>
        /// The assigned instance is shared, not copied. Its Dirty flag is taken into this item's
        /// Dirty getter, and CopyTo writes its fields into the flat reference columns.
        /// </summary>
        public ZusatzkostenReferenz ZusatzkostenReferenzQuelle
        {
            get { return _zusatzkostenReferenzQuelle; }
            set { _zusatzkostenReferenzQuelle = value; }
        }

        /// <summary>
        /// Like the source reference, it is kept by instance and counted in Dirty and Equals.
        /// CopyFrom and CopyTo do not transfer it, so it does not round-trip through the data row.
        /// </summary>
        public ZusatzkostenReferenz ZusatzkostenReferenzZiel
        {
            get { return _zusatzkostenReferenzZiel; }
            set { _zusatzkostenReferenzZiel = value; }
        }
        #endregion
        /// <summary>
        /// Kalkulator zum rechnen der Zusatzkosten
        /// </summary>
        public ZusatzkostenCalculator KostenCalculator 
        {
            // Returns null until InitializeKostenCalculator has run, and again after Clear or a
            // cost-type change.
            get { return _kostenCalculator; }
            set { _kostenCalculator = value; }
        }
        #endregion

        #region Methods
        /// <summary>
        /// Always returns true or throws. Only the Mandant is taken over here; everything else is
        /// reset through InitializeParents, including amounts, references and split contents.
        /// </summary>
        public bool Initialize(Mandant man, ZusatzkostenCollection parentCollection)
        {
            if (man == null) throw new ArgumentNullException(nameof(man));
            if (parentCollection == null) throw new ArgumentNullException(nameof(parentCollection));

            _mandant = man;
            _mandantId = man.Id;
            InitializeParents(parentCollection);

            return true;
        }

        private void InitializeParents(ZusatzkostenCollection parentCollection)
        {
            // Clear runs before the new collections are assigned, so it empties the old split
            // collection, which the next line then replaces, and leaves _dirty false.
            Clear();
            _parentCollection = parentCollection;
            _zusatzkostenSplit = new ZusatzkostenSplitCollection(this);
            // The empty cost type gets the Mandant id set by Initialize. When Clone calls this on
            // a new item the id is still 0, and CopyValues then replaces the cost type anyway.
            _zusatzkostenArt = new ZusatzkostenArtItem(_mandantId);
            _kostenCalculator = null;
        }

        /// <summary>
        /// Initialisiert die Berechnung von Umlage und Verteilung
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="positionen"></param>
        /// <param name="rahmenvertragIdList">Eine Liste der verwendeten Rahmenvertrags-Handles</param>
        public void InitializeKostenCalculator(Mandant man, Beleg beleg, IList<BelegPosition> positionen, IList<int> rahmenvertragIdList)
        {
            // The calculator is built from the cost type that is current at this moment. Call this
            // after SetKostenart, because SetKostenart calls Clear, which discards the calculator.
            _kostenCalculator = new ZusatzkostenCalculator(ZusatzkostenArt);
            _kostenCalculator.Initialize(man, beleg, positionen, rahmenvertragIdList);
        }

        /// <summary>
        /// Marks the item dirty only when the id actually changes. Normally the new id comes from
        /// the database after an insert.
        /// </summary>
        public void SetId(int newId)
        {
            if (Equals(_id, newId)) return;
            _id = newId;
            _dirty = true;
        }

        /// <summary>
        /// Attaches the split item to this item's split collection field directly, without adding
        /// it to the collection. The caller is expected to have it in the collection already.
        /// </summary>
        public void SetParentReference(ZusatzkostenSplitItem splitItem, bool resetSerialisierung)
        {
            splitItem.ParentCollection = _zusatzkostenSplit;
            if (resetSerialisierung) splitItem.SerialisierungAkiv = false;
        }

        /// <summary>
        /// Detaches this item, and with deep also its split items, from their parents before
        /// serialization. With mitSerialisierung the amount setters stop marking the item dirty
        /// while values are applied; SetParentReference can switch this off again for each split
        /// item.
        /// </summary>
        public void ResetParentReference(bool mitSerialisierung, bool deep)
        {
            if (deep)
            {
                foreach (ZusatzkostenSplitItem item in ZusatzkostenSplit)
                {
                    item.ParentCollection = null;
                    if (mitSerialisierung) item.SerialisierungAkiv = true;
                }
            }
            ParentCollection = null;
            if (mitSerialisierung) SerialisierungAkiv = true;
        }

        /// <summary>
        /// Die Kostenart wird anhand der Kostenart-Nummer aus "p_ZusatzkostenArtSeq" gesucht und übernommen.
        /// </summary>
        /// <param name="man"></param>
        /// <param name="kostenartNeu"></param>
        public bool SetKostenart(Mandant man, string kostenartNeu)
        {
            try
            {
                // The lookup goes through the data layer by cost-type number. A missing entry
                // becomes an OfficeLineException, and every exception is logged here before it is
                // rethrown.
                ZusatzkostenArtItem item = ZusatzkostenArtItemData.Get(man, kostenartNeu);
                if (item == null)
                    throw new OfficeLineException(25020, string.Format(Resources.errKostenartX0NotFound, kostenartNeu));

                return SetKostenart(item);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Die Kostenart wird vom übergebenen ZusatzkostenArtItem übernommen
        /// </summary>
        /// <param name="kostenartItem"></param>
        public bool SetKostenart(ZusatzkostenArtItem kostenartItem)
        {
            // A null item or a blank cost-type number is rejected before anything is cleared, so
            // invalid input leaves the entry unchanged.
            if (kostenartItem == null) throw new ArgumentNullException(nameof(kostenartItem));
            if (string.IsNullOrWhiteSpace(kostenartItem.Kostenart))
                throw new OfficeLineException(Resources.errKostenartIsEmpty);

            try
            {
                // Changing the cost type resets the whole entry: amounts, flags, posting handles,
                // split contents and reference contents are cleared and the calculator is dropped.
                // Id, Uuid, CollectionKey and the Mandant survive, and the item ends up not dirty.
                Clear();
                // A clone is stored, so later edits to the passed item do not reach this entry.
                _zusatzkostenArt = kostenartItem.Clone();
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        public void SetZkReferenzQuelle(Beleg beleg)
        {
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));
            if (_zusatzkostenReferenzQuelle == null) _zusatzkostenReferenzQuelle = new ZusatzkostenReferenz();
            // The reference object is created once and then refilled in place. The stored Mandant
            // is used, which only Initialize or CopyValues set; CopyFrom sets MandantId only.
            BelegReferenzenHelper.FillZusatzkostenReferenz(_mandant, _zusatzkostenReferenzQuelle, beleg);
        }
        public void SetZkReferenzQuelle(BelegPosition pos)
        {
            if (pos == null) throw new ArgumentNullException(nameof(pos));
            if (_zusatzkostenReferenzQuelle == null) _zusatzkostenReferenzQuelle = new ZusatzkostenReferenz();
            BelegReferenzenHelper.FillZusatzkostenReferenz(_mandant, _zusatzkostenReferenzQuelle, pos);
        }

        public void SetZkReferenzZiel(Beleg beleg)
        {
            if (beleg == null) throw new ArgumentNullException(nameof(beleg));
            // Works the same way as the source-reference setters, but fills the target reference.
            // CopyTo does not write the target reference to the data row.
            if (_zusatzkostenReferenzZiel == null) _zusatzkostenReferenzZiel = new ZusatzkostenReferenz();
            BelegReferenzenHelper.FillZusatzkostenReferenz(_mandant, _zusatzkostenReferenzZiel, beleg);
        }

        public void SetZkReferenzZiel(BelegPosition pos)
        {
            if (pos == null) throw new ArgumentNullException(nameof(pos));
            if (_zusatzkostenReferenzZiel == null) _zusatzkostenReferenzZiel = new ZusatzkostenReferenz();
            BelegReferenzenHelper.FillZusatzkostenReferenz(_mandant, _zusatzkostenReferenzZiel, pos);
        }

        /// <summary>
        /// Keeps identity and ownership: Id, Uuid, CollectionKey, Mandant, the parent collection
        /// and the collection and reference instances stay. Their contents are emptied instead.
        /// </summary>
        public void Clear()
        {
            // After this line the cost type is null. Kostenart and CopyTo need a cost type, so one
            // has to be set before they are used; ToString copes with null.
            _zusatzkostenArt = null;
            _kostenCalculator = null;
            if (_zusatzkostenSplit != null) _zusatzkostenSplit.Clear();

            _gesamtBetragEw = 0;
            _istEinzelpreisManuell = false;
            _istGesamtBetragManuell = false;
            _istManuell = false;

            _betrag = 0;
            _prozentsatz = 0;
            _preiseinheit = 0;

            UmlageBasis = decimal.Zero;
            UmlageBasisME = string.Empty;
            

            _rueckstellungId = 0;
            _fibuTan = 0;
            _zusatzkostenKontoId = 0;
            _zusatzkostenKontoArtikelId = 0;
            _kreditor = string.Empty;

            _mitRahmenvertrag = false;
            if (_zusatzkostenReferenzQuelle != null) _zusatzkostenReferenzQuelle.Clear();
            if (_zusatzkostenReferenzZiel != null) _zusatzkostenReferenzZiel.Clear();

            _aenderungsNummer = 0;

            // A cleared item counts as unchanged. Callers that need it marked as changed have to
            // set Dirty themselves.
            _dirty = false;
        }

        /// <summary>
        /// Builds a deep copy under parentZk that keeps the same Uuid, Id and posting handles. The
        /// cost type, calculator, references and each split item are cloned, not shared.
        /// </summary>
        public ZusatzkostenItem Clone(ZusatzkostenCollection parentZk)
        {
            try
            {
                ZusatzkostenItem item = new ZusatzkostenItem();
                // Gives the new item a parent and a fresh split collection before values are
                // copied. CopyValues does not copy splits, so the loop below fills that
                // collection.
                item.InitializeParents(parentZk);

                item.CopyValues(this, true);

                // Each split is cloned against the new item's collection, so the copies belong to
                // the clone and not to the source.
                foreach (ZusatzkostenSplitItem splitItem in ZusatzkostenSplit)
                {
                    ZusatzkostenSplitItem sitem = splitItem.Clone(item.ZusatzkostenSplit);
                    item.ZusatzkostenSplit.Add(sitem);
                }
                // Assigned after the splits are added. When the source is clean, the setter also
                // resets the flags of the cloned splits and references.
                item.Dirty = Dirty;
                return item;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Copies every value except the split items, CollectionKey, ParentCollection and
        /// SerialisierungAkiv. With copyTan false, the target keeps its own Uuid, Id, Rueckstellung
        /// and Fibu handles and change number, which suits copying values into an existing entry.
        /// </summary>
        public void CopyValues(ZusatzkostenItem source, bool copyTan)
        {
            try
            {
                _mandant = source.Mandant;
                _mandantId = source.MandantId;

                //Unveränderbare Felder
                if (copyTan)
                {
                    _uuid = source.Uuid;
                    _id = source.Id;
                    _rueckstellungId = source.RueckstellungId; 
                    _fibuTan = source.FibuTan;
                    _aenderungsNummer = source.AenderungsNummer;
                }
                
                // Both objects are cloned when present; a null in the source becomes null here.
                _zusatzkostenArt = source.ZusatzkostenArt?.Clone(); // MandantId wird mitkopiert!
                _kostenCalculator = source.KostenCalculator?.Clone();

                _gesamtBetragEw = source.GesamtBetragEw;
                _istEinzelpreisManuell = source.IstEinzelpreisManuell;
                _istGesamtBetragManuell = source.IstGesamtBetragManuell;
                _istManuell = source.IstManuell;
                
                _betrag = source.Betrag;
                _prozentsatz = source.Prozentsatz;
                _preiseinheit = source.Preiseinheit;

                UmlageBasis = source.UmlageBasis;
                UmlageBasisME = source.UmlageBasisME;
                
                _zusatzkostenKontoId = source.ZusatzkostenKontoId;
                _zusatzkostenKontoArtikelId = source.ZusatzkostenKontoArtikelId;
                _kreditor = source.Kreditor;

                _mitRahmenvertrag = source.MitRahmenvertrag;
                
                // Referenzen
                if (source.ZusatzkostenReferenzQuelle != null)
                {
                    // Copies the reference into an object this item owns instead of sharing the
                    // source's object. A missing source reference clears the target's reference.
                    if (_zusatzkostenReferenzQuelle == null) _zusatzkostenReferenzQuelle = new ZusatzkostenReferenz();
                    _zusatzkostenReferenzQuelle.CopyValues(source.ZusatzkostenReferenzQuelle);
                }
                else _zusatzkostenReferenzQuelle = null;
                if (source.ZusatzkostenReferenzZiel != null)
                {
                    if (_zusatzkostenReferenzZiel == null) _zusatzkostenReferenzZiel = new ZusatzkostenReferenz();
                    _zusatzkostenReferenzZiel.CopyValues(source.ZusatzkostenReferenzZiel);
                }
                else _zusatzkostenReferenzZiel = null;

                if (source._zusatzkostenSplit != null)
                {
                } 
                // Reads the source through its Dirty getter, which may latch the source's own flag
                // from its children. The target takes that combined state as its own flag only.
                _dirty = source.Dirty;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Loads the entry from a flat data row. Nullable columns become 0 or an empty string, and
        /// the stored Mandant object is left unchanged. The target reference is not touched, and
        /// existing split items are not cleared.
        /// </summary>
        public void CopyFrom(BelegeZusatzkostenDataItem dataItem)
        {
            try
            {
                MandantId = dataItem.Mandant;
                _id = dataItem.ID;

                // A new cost type is built from the row's columns instead of being looked up, and
                // it is marked clean. Umlageverfahren and Zuordnungsart become enum value 0 when
                // the column is null.
                _zusatzkostenArt = new ZusatzkostenArtItem(dataItem.Mandant)
                {
                    Kostenart = dataItem.Kostenart,
                    Bezeichnung = dataItem.Bezeichnung,
                    Umlageverfahren = (ZkEnum.ZusatzkostenUmlageverfahren)dataItem.Umlageverfahren.GetValueOrDefault(),
                    Preisfindung = (ZkEnum.ZusatzkostenPreisfindung)dataItem.Preisfindung,
                    Zuordnungsart = (ZkEnum.ZusatzkostenZuordnungsarten)dataItem.Zuordnungsart.GetValueOrDefault(),
                    Prioritaet = dataItem.Prioritaet.GetValueOrDefault(),
                    MindestgewichtVE = dataItem.MindestgewichtVE.GetValueOrDefault(),
                    Sachkonto = dataItem.Sachkonto ?? string.Empty,
                    Gegenkonto = dataItem.Gegenkonto ?? string.Empty,
                    MitRueckstellung = dataItem.MitRueckstellung,
                    ZusatzkostenBereichId = dataItem.ZusatzkostenBereichID.GetValueOrDefault(),
                    Rechnungskostenart = dataItem.Rechnungskostenart, //Rechnungskostenart wird über die Kostenart gesetzt...somit ist Kostenart leer wenn Einstieg über die RK. Dort wird die RK im RE gesetzt
                    Dirty = false
                };

                UmlageBasis = dataItem.UmlageBasis.GetValueOrDefault();
                UmlageBasisME = dataItem.UmlageBasisME;

                _gesamtBetragEw = dataItem.GesamtBetragEW.GetValueOrDefault();
                _betrag = dataItem.Betrag.GetValueOrDefault();
                _prozentsatz = dataItem.Prozentsatz.GetValueOrDefault();
                _preiseinheit = dataItem.Preiseinheit.GetValueOrDefault();
                _istEinzelpreisManuell = dataItem.IstEinzelpreisManuell;
                _istGesamtBetragManuell = dataItem.IstGesamtBetragManuell;
                _istManuell = dataItem.IstManuell;
                _rueckstellungId = dataItem.RueckstellungID.GetValueOrDefault();
                _fibuTan = dataItem.FibuTan.GetValueOrDefault();
                _zusatzkostenKontoId = dataItem.ZusatzkostenKontoID.GetValueOrDefault();
                _zusatzkostenKontoArtikelId = dataItem.ZusatzkostenKontoArtikelID.GetValueOrDefault();
                _kreditor = dataItem.Kreditor ?? string.Empty;
                _mitRahmenvertrag = dataItem.MitRahmenvertrag;

                // The reference columns are gathered into one object. If
                // ZusatzkostenReferenz.IsNullOrEmpty judges it empty, no source reference is kept.
                ZusatzkostenReferenz refItem = new ZusatzkostenReferenz()
                {
                    Mandant = dataItem.Mandant,
                    ReferenzTyp = dataItem.ReferenzTyp,
                    ReferenzBelPosId = dataItem.ReferenzBelPosID.GetValueOrDefault(),
                    ReferenzBelId = dataItem.ReferenzBelID.GetValueOrDefault(),
                    ReferenzBelegnummer = dataItem.ReferenzBelegnummer,
                    ReferenzText = dataItem.ReferenzText,
                    ReferenzWirkung = dataItem.ReferenzWirkung
                };
                if (ZusatzkostenReferenz.IsNullOrEmpty(refItem)) refItem = null;
                _zusatzkostenReferenzQuelle = refItem;

                // A row with a change number of 0 or less keeps the number the item already had.
                if(dataItem.AenderungsNr > 0)                           // Kommt aus der DB
                    _aenderungsNummer = dataItem.AenderungsNr;

                // A freshly loaded entry counts as unchanged. The child flags are not reset here.
                _dirty = false;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Writes the entry into a flat row for saving. It needs a cost type to be set and reads
        /// the Wirkung from the Belegart's user properties. It does not change Dirty and writes
        /// neither the target reference nor the splits.
        /// </summary>
        public void CopyTo(Mandant man, Beleg beleg, BelegeZusatzkostenDataItem dataItem)
        {
            try
            {
                // A missing Mandant id is filled in on the item itself, not only on the row, so it
                // stays set after this call.
                if (MandantId == 0) MandantId = man.Id;

                dataItem.Mandant = MandantId;
                dataItem.AenderungsNr = _aenderungsNummer;
                dataItem.BelID = beleg.GetHandleOrHandleNew();
                // The Belegart user property "USER_ZusatzkostenWirkung" is converted to Int16
                // through ConversionHelper.
                dataItem.Wirkung = ConversionHelper.ToInt16(beleg.Belegart.UserProperties(man)["USER_ZusatzkostenWirkung"].Value);

                dataItem.ID = _id;
                dataItem.Kostenart = Kostenart;
                dataItem.Bezeichnung = _zusatzkostenArt.Bezeichnung;
                dataItem.UmlageBasis = UmlageBasis;
                dataItem.UmlageBasisME = UmlageBasisME;
                dataItem.Umlageverfahren = (short)_zusatzkostenArt.Umlageverfahren;
                dataItem.Preisfindung = (short)_zusatzkostenArt.Preisfindung;
                dataItem.Zuordnungsart = (short)_zusatzkostenArt.Zuordnungsart;
                dataItem.Prioritaet = _zusatzkostenArt.Prioritaet;
                dataItem.MindestgewichtVE = _zusatzkostenArt.MindestgewichtVE;
                dataItem.GesamtBetragEW = GesamtBetragEw;
                dataItem.Betrag = Betrag;
                dataItem.Prozentsatz = Prozentsatz;
                dataItem.Preiseinheit = Preiseinheit;
                dataItem.IstEinzelpreisManuell = IstEinzelpreisManuell;
                dataItem.IstGesamtBetragManuell = IstGesamtBetragManuell;
                dataItem.IstManuell = IstManuell;
                dataItem.Sachkonto = _zusatzkostenArt.Sachkonto;
                dataItem.Gegenkonto = _zusatzkostenArt.Gegenkonto;
                dataItem.MitRueckstellung = _zusatzkostenArt.MitRueckstellung;
                dataItem.RueckstellungID = RueckstellungId;
                dataItem.FibuTan = FibuTan;
                dataItem.ZusatzkostenBereichID = _zusatzkostenArt.ZusatzkostenBereichId;
                dataItem.ZusatzkostenKontoID = ZusatzkostenKontoId;
                dataItem.ZusatzkostenKontoArtikelID = ZusatzkostenKontoArtikelId;
                dataItem.Kreditor = Kreditor;
                dataItem.MitRahmenvertrag = MitRahmenvertrag;
                dataItem.Rechnungskostenart = _zusatzkostenArt.Rechnungskostenart;

                // An empty or missing source reference clears all reference columns of the row, so
                // stale values from an earlier save are not kept.
                if (!ZusatzkostenReferenz.IsNullOrEmpty(_zusatzkostenReferenzQuelle))
                {
                    dataItem.ReferenzTyp = _zusatzkostenReferenzQuelle.ReferenzTyp;
                    dataItem.ReferenzBelPosID = _zusatzkostenReferenzQuelle.ReferenzBelPosId;
                    dataItem.ReferenzBelID = _zusatzkostenReferenzQuelle.ReferenzBelId;
                    dataItem.ReferenzBelegnummer = _zusatzkostenReferenzQuelle.ReferenzBelegnummer;
                    dataItem.ReferenzText = _zusatzkostenReferenzQuelle.ReferenzText;
                    dataItem.ReferenzWirkung = _zusatzkostenReferenzQuelle.ReferenzWirkung;
                }
                else
                {
                    dataItem.ReferenzTyp = null;
                    dataItem.ReferenzBelPosID = null;
                    dataItem.ReferenzBelID = null;
                    dataItem.ReferenzBelegnummer = null;
                    dataItem.ReferenzText = null;
                    dataItem.ReferenzWirkung = 0;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Uses the number of decimal places of the home currency to pick the tolerance for the
        /// warning.
        /// </summary>
        public decimal CalculateAufteilungsdifferenz(Mandant man)
        {
            short waehrungNks = man.WaehrungsManager.GetEigenwaehrung().Nachkommastellen;
            return CalculateAufteilungsdifferenz(waehrungNks);
        }
        /// <summary>
        /// Assumes two decimal places, which gives a tolerance of 0.01 per split.
        /// </summary>
        public decimal CalculateAufteilungsdifferenz()
        {
            return CalculateAufteilungsdifferenz((short)2);
        }

        /// <summary>
        /// Returns the total minus the sum of the split amounts. A difference beyond the tolerance
        /// is only logged; the value is returned either way.
        /// </summary>
        private decimal CalculateAufteilungsdifferenz(short waehrungNks)
        {
            try
            {
                decimal toleranz;
                // 0, 1 and 2 decimals give tolerances of 1, 0.1 and 0.01. Any other count,
                // including 3 or more, falls back to 1.
                switch (waehrungNks)
                {
                    case 0: toleranz = 1; break;
                    case 1: toleranz = 0.1m; break;
                    case 2: toleranz = 0.01m; break;
                    default: toleranz = 1; break;
                }

                decimal GesamtBetragEwAufgeteilt = 0;
                decimal maxAufteilungsdifferenz = (toleranz*ZusatzkostenSplit.Count); // Aufteilungsdifferenz kann max #ZusatzkostenSplit * 1 cent ausmachen!
                
                foreach (ZusatzkostenSplitItem item in ZusatzkostenSplit)
                    GesamtBetragEwAufgeteilt += item.BetragEW;

                // Example with 2 decimals and three splits of 33.33 against a total of 100.00: the
                // difference is 0.01 and the limit is 0.03, so no warning is logged and 0.01 is
                // returned.
                decimal aufteilungsdifferenz = _gesamtBetragEw - GesamtBetragEwAufgeteilt;
                // With no splits the limit is 0, so any nonzero total logs a warning.
                if (Math.Abs(aufteilungsdifferenz) > maxAufteilungsdifferenz)
                {
                    TraceLog.LogWarning(string.Format(@"Zusatzkosten '{0}' Aufteilungsdifferenz: {1}. (Max. Aufteilungsdifferenz {2})",Kostenart, aufteilungsdifferenz, maxAufteilungsdifferenz));
                }
                return aufteilungsdifferenz;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Compares content, not identity. Uuid, Id, Kreditor, RueckstellungId, FibuTan,
        /// AenderungsNummer and the Mandant are not compared. A null argument throws instead of
        /// returning false.
        /// </summary>
        public bool Equals(ZusatzkostenItem obj, bool mitCollectionKey, bool deep)
        {
            if (obj == null) throw new ArgumentNullException(nameof(obj));
            if (ReferenceEquals(this, obj)) return true;

            if (!ZusatzkostenArtItem.Equals(ZusatzkostenArt, obj.ZusatzkostenArt)) return false;
            // Reading Dirty on either item may latch its flag from its children, so this
            // comparison can change the state it compares.
            if (!Equals(obj.Dirty, Dirty)) return false;
            if (!decimal.Equals(obj.GesamtBetragEw, GesamtBetragEw)) return false;

            if (mitCollectionKey)
            {
                if (!string.Equals(obj.CollectionKey, CollectionKey)) return false;
            }
            if (!decimal.Equals(obj.UmlageBasis, UmlageBasis)) return false;
            if (!string.Equals(obj.UmlageBasisME, UmlageBasisME)) return false;

            if (!decimal.Equals(obj.Betrag, Betrag)) return false;
            if (!decimal.Equals(obj.Prozentsatz, Prozentsatz)) return false;
            if (!Equals(obj.Preiseinheit, Preiseinheit)) return false;
            if (!Equals(obj.IstEinzelpreisManuell, IstEinzelpreisManuell)) return false;
            if (!Equals(obj.IstGesamtBetragManuell, IstGesamtBetragManuell)) return false;
            if (!Equals(obj.IstManuell, IstManuell)) return false;
            if (!Equals(obj.ZusatzkostenKontoId, ZusatzkostenKontoId)) return false;
            if (!Equals(obj.ZusatzkostenKontoArtikelId, ZusatzkostenKontoArtikelId)) return false;
            if (!Equals(obj.MitRahmenvertrag, MitRahmenvertrag)) return false;
            // References are compared with ZusatzkostenReferenz.EqualsReferenz, which receives the
            // values even when one or both are null.
            if (!ZusatzkostenReferenz.EqualsReferenz(obj.ZusatzkostenReferenzQuelle, ZusatzkostenReferenzQuelle)) return false;
            if (!ZusatzkostenReferenz.EqualsReferenz(obj.ZusatzkostenReferenzZiel, ZusatzkostenReferenzZiel)) return false;

            // Splits are compared only on request. This goes through the ZusatzkostenSplit getter,
            // which creates an empty collection on either item if it had none.
            if (deep)
                if (!ZusatzkostenSplit.Equals(obj.ZusatzkostenSplit, mitCollectionKey)) return false;

            return true;
        }

        /// <summary>
        /// Prüft ob obj und der aktuelle ZusatzkostenArtItem gleich sind.
        /// <para>Achtung: Dirty, CollectionKey sowie die ZusatzkostenSplits werden ignoriert</para>
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public bool Equals(ZusatzkostenArtItem obj)
        {
            if (obj == null) throw new ArgumentNullException(nameof(obj));
            // Only the cost type is compared; none of this item's own values are involved.
            if (!ZusatzkostenArtItem.Equals(ZusatzkostenArt, obj)) return false;
            return true;
        }

        /// <summary>
        /// Gibt eine Liste der in <see cref="ZusatzkostenSplit"/> verwendeten 'RahmenvertragsHandle' zurück
        /// </summary>
        /// <returns></returns>
        public IList<int> GetRahmenvertragIdList()
        {
            // Collects the distinct positive handles in split order. For example, splits with
            // handles 5, 0, 5 and 7 give [5, 7]. Zero and negative handles are skipped, and
            // without splits the list is empty.
            IList<int> handleList = new List<int>();
            foreach (ZusatzkostenSplitItem splitItem in ZusatzkostenSplit)
            {
                if (splitItem.RahmenvertragsHandle > 0)
                {
                    if (!handleList.Contains(splitItem.RahmenvertragsHandle))
                        handleList.Add(splitItem.RahmenvertragsHandle);
                }
            }
            return handleList;
        }

        /// <summary>
        /// Overrides object.ToString, so this text is used for every reference to the item,
        /// including calls through object.
        /// </summary>
        public override string ToString()
        {
            // The ?. operators keep this usable when the cost type or the split collection is
            // null. In that case the related fields print as empty.
            return string.Format(@"Kostenart: '{0}' ({1}); GesamtBetragEw: '{2}'; UmlageBasis: '{3}'; Split-Anz.: '{4}'; Betrag: '{5}'; Prozentsatz: '{6}'; Preiseinheit: '{7}'; MitRav: '{8}'; Umlageverfahren: '{9}'; Preisfindung: '{10}'; Zuordnungsart: '{11}'; RE-Kostenart: '{12}'; Prio '{13}'; MindestgewichtVE: '{14}'",
                _zusatzkostenArt?.Kostenart, 
                _zusatzkostenArt?.Bezeichnung, 
                GesamtBetragEw, 
                UmlageBasis,
                _zusatzkostenSplit?.Count, 
                _betrag, 
                _prozentsatz, 
                _preiseinheit, 
                MitRahmenvertrag, 
                _zusatzkostenArt?.Umlageverfahren, 
                _zusatzkostenArt?.Preisfindung, 
                _zusatzkostenArt?.Zuordnungsart,
                _zusatzkostenArt?.Rechnungskostenart,
                _zusatzkostenArt?.Prioritaet,
                _zusatzkostenArt?.MindestgewichtVE
            );
        }

        /// <summary>
        /// Safe to call twice: the second call returns at once. Only the split collection is
        /// disposed; the parent collection and calculator references are just dropped.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_disposed) return;
            if (disposing)
            {
                if (_zusatzkostenSplit != null)
                {
                    _zusatzkostenSplit.Dispose();
                    _zusatzkostenSplit = null;
                }
                _parentCollection = null;

                _kostenCalculator = null;
            }
            _disposed = true;
        }

        /// <summary>
        /// Follows the standard dispose pattern, so a derived class with a finalizer does not run
        /// cleanup twice.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
