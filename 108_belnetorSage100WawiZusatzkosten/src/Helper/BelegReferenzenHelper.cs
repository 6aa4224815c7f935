using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Linq;
using belnetor.Sage100.Integration.Telrirel;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Extensions;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using Renlarex.Core.MultiUser;
using Renlarex.Core.Serialization;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Belegzusatzkosten-Referenzen-Helper (geänderte ZK werden auf Referenzbelegen gesetzt)
    /// </summary>
    public class BelegReferenzenHelper : IDisposable
    {
        #region Variablen/Properties

        /// <summary>
        /// Marker ReferenzBelPosId for synthetic entries that exist only to display cost shares;
        /// InsertReferenzZusatzkostenToBeleg skips any Erfassung item whose entry or target
        /// reference carries this value, so such entries never reach a reference document.
        /// </summary>
        private const int DummyBelPosIdAnzeigeAufteilung = -99;

        /// <summary>
        /// Per-helper error state, not shared with the parent; the Errors getter creates it on
        /// first access, and AddZusatzkostenToBeleg and InsertReferenzZusatzkosten clear it when
        /// they start.
        /// </summary>
        private ApplicationStateInfo _errors;
        private ParameterBag _properties;
        /// <summary>
        /// Working collection of references; ReadZusatzkostenReferenzen fills it with the objects
        /// returned by the data layer, while _zkReferenzenLoad receives clones of the same objects.
        /// </summary>
        private ZusatzkostenReferenzCollection _zkReferenzen;
        /// <summary>
        /// Snapshot taken at read time; unlike the working collection its getter never creates it,
        /// so it is null until a Read method has run and again after Clear or Dispose.
        /// </summary>
        private ZusatzkostenReferenzCollection _zkReferenzenLoad;
        /// <summary>
        /// Captured cost shares per target reference; AddZkItemToErfassung adds entries here and
        /// InsertReferenzZusatzkostenToBeleg reads them when the costs are written into the
        /// reference documents.
        /// </summary>
        private ZusatzkostenReferenzErfassungCollection _zkReferenzErfassungCollection;
        private ZusatzkostenReferenzErfassungCollection _zkReferenzErfassungCollectionLoad;
        /// <summary>
        /// Only used on the root helper; the BelegSemaphoreCollection getter on a child returns the
        /// root's instance, so this field on a child stays null.
        /// </summary>
        private SemaphoreCollection _belegSemaphoreCollection;
        /// <summary>
        /// Link to the parent helper; it is null on the root and on a helper that has never been
        /// initialized, and Clear and Dispose reset it to null.
        /// </summary>
        private BelegReferenzenHelper _parentBelegReferenzenHelper;
        /// <summary>
        /// Loaded reference documents; like the semaphores this list is read only on the root, and
        /// children reach it through the ZkReferenzBelege getter.
        /// </summary>
        private IList<Beleg> _zkReferenzBelege;
        /// <summary>
        /// Counter for new Erfassungen; IncrementErfassungId changes it only on the root, and the
        /// ErfassungId getter of a child ignores this field.
        /// </summary>
        private int _erfassungId;

        /// <summary>
        /// Set to true by Initialize when a helper is passed itself; the public setter allows the
        /// flag to be changed directly, which switches the getters between own and parent state.
        /// </summary>
        private bool _isParentBelegReferenzenHelper = false;
        public bool IsParentBelegReferenzenHelper
        {
            get { return _isParentBelegReferenzenHelper; }
            set { _isParentBelegReferenzenHelper = value; }
        }

        public bool HatParentBelegReferenzenHelper
        {
            get { return (this._parentBelegReferenzenHelper != null); }
        }

        /// <summary>
        /// Resolves recursively: the root returns its own counter, an unlinked helper returns 0,
        /// and a child asks its parent, so a chain of children ends at the root's value.
        /// </summary>
        public int ErfassungId
        {
            get
            {
                if (_isParentBelegReferenzenHelper)
                    return _erfassungId;
                else if (_parentBelegReferenzenHelper == null)
                    return 0;
                else
                    return _parentBelegReferenzenHelper.ErfassungId;
            }
            // Writes this helper's own field even on a child, where the getter does not read it.
            set { _erfassungId = value; }
        }

        public ApplicationStateInfo Errors
        {
            get
            {
                return (this._errors ?? (this._errors = new ApplicationStateInfo()));
            }
            set { this._errors = value; }
        }

        public ParameterBag Properties
        {
            get
            {
                return (this._properties ?? (this._properties = new ParameterBag()));
            }
            set { this._properties = value; }
        }

        /// <summary>
        /// Returns null on a helper that is neither root nor child; LockBeleg, ReleaseBelegLock and
        /// BelegLockExists treat null as "no locking possible" and return false.
        /// </summary>
        public SemaphoreCollection BelegSemaphoreCollection
        {
            get
            {
                if (_isParentBelegReferenzenHelper)
                    return (this._belegSemaphoreCollection ?? (this._belegSemaphoreCollection = new SemaphoreCollection()));
                else if (_parentBelegReferenzenHelper == null)
                    return null;
                else
                    return _parentBelegReferenzenHelper.BelegSemaphoreCollection;
            }
        }

        public ZusatzkostenReferenzCollection ZkReferenzen
        {
            get
            {
                // Created on demand, so callers never see null here even after Clear; Dispose sets
                // the field to null and the next access creates a new collection.
                return (this._zkReferenzen ?? (this._zkReferenzen = new ZusatzkostenReferenzCollection()));
            }
            set { this._zkReferenzen = value; }
        }

        public ZusatzkostenReferenzCollection ZkReferenzenLoad
        {
            get
            {
                // No lazy creation: callers must expect null before ReadZusatzkostenReferenzen has
                // run.
                return (this._zkReferenzenLoad);
            }
            set { this._zkReferenzenLoad = value; }
        }

        public ZusatzkostenReferenzErfassungCollection ZkReferenzErfassungCollection
        {
            get
            {
                // Created on demand; SaveBelegZusatzkostenReferenzen calls Any() on it, which
                // therefore works even before a Read call.
                return (this._zkReferenzErfassungCollection ?? (this._zkReferenzErfassungCollection = new ZusatzkostenReferenzErfassungCollection()));
            }
            set { this._zkReferenzErfassungCollection = value; }
        }

        public ZusatzkostenReferenzErfassungCollection ZkReferenzErfassungCollectionLoad
        {
            get
            {
                return (this._zkReferenzErfassungCollectionLoad);
            }
            set { this._zkReferenzErfassungCollectionLoad = value; }
        }

        public IList<Beleg> ZkReferenzBelege
        {
            get
            {
                // Same delegation as BelegSemaphoreCollection: the root owns and creates the list,
                // a child returns the root's list, and an unlinked helper returns null.
                if (_isParentBelegReferenzenHelper)
                    return (this._zkReferenzBelege ?? (this._zkReferenzBelege = new List<Beleg>()));
                else if (_parentBelegReferenzenHelper == null)
                    return null;
                else
                    return _parentBelegReferenzenHelper.ZkReferenzBelege;
            }
        }
        #endregion

        #region Init/Clean-up
        /// <summary>
        /// Creates only the two working collections; the helper is neither root nor child until
        /// Initialize has been called, so the shared getters return null until then.
        /// </summary>
        public BelegReferenzenHelper()
        {
            _zkReferenzen = new ZusatzkostenReferenzCollection();
            _zkReferenzErfassungCollection = new ZusatzkostenReferenzErfassungCollection();
        }

        /// <summary>
        /// Links the new instance as a child; because the argument exists before this object does,
        /// it can never be this instance, so the root case of Initialize does not apply here.
        /// </summary>
        public BelegReferenzenHelper(BelegReferenzenHelper parentBelegReferenzenHelper)
            : this()
        {
            if (parentBelegReferenzenHelper == null) throw new ArgumentNullException(nameof(parentBelegReferenzenHelper));

            Initialize(parentBelegReferenzenHelper);
        }

        public void Initialize(BelegReferenzenHelper parentBelegReferenzenHelper)
        {
            if (parentBelegReferenzenHelper == null) throw new ArgumentNullException(nameof(parentBelegReferenzenHelper));

            // Passing the helper itself makes it the root and drops any earlier parent link.
            // Passing another helper only sets the parent; a helper already flagged as root keeps
            // the flag, and its getters then go on using its own state.
            if (ReferenceEquals(this, parentBelegReferenzenHelper))
            {
                _isParentBelegReferenzenHelper = true;
                _parentBelegReferenzenHelper = null;
            }
            else
                _parentBelegReferenzenHelper = parentBelegReferenzenHelper;
        }
        #endregion

        #region Referenz-Belege laden/freigeben
        /// <summary>
        /// Referenzbeleg laden,
        /// Referenzbelege-Zusatzkosten-Helper-Klasse wird mit eingelesenem Beleg aktualisiert
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belId"></param>
        /// <param name="erfassungsart"></param>
        /// <returns></returns>
        public Beleg LoadReferenzBeleg(Mandant man, int belId, Erfassungsart erfassungsart)
        {
            try
            {
                // On a helper without root the getter returns null, and the fallback list is
                // local, so a document loaded there is returned but not kept for later lookups.
                var list = ZkReferenzBelege ?? new List<Beleg>();
                if (null == list) return null;

                // A document already in the shared list is returned as it stands and is not loaded
                // again, so changes made to it in memory are kept across calls.
                if (ReferenzBelegLoaded(belId, erfassungsart))
                {
                    return GetLoadedReferenzBeleg(belId, erfassungsart);
                }

                // The document is loaded but not locked here; callers lock it separately through
                // LockBeleg or LockReferenzBelege.
                var ekBel = new Beleg(man, erfassungsart, false);
                if (ekBel.Load(belId))
                {
                    // Only successfully loaded documents enter the shared list; a failed Load
                    // returns null without adding anything.
                    list.Add(ekBel);
                    return ekBel;
                }

                return null;
            }
            catch (Exception ex)
            {
                // Exceptions are logged and rethrown unchanged, so callers such as
                // InsertReferenzZusatzkosten see the original error.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Prüft, ob Referenzbeleg in Liste vorhanden ist
        /// </summary>
        /// <param name="belId"></param>
        /// <param name="erfassungsart"></param>
        /// <returns>true, wenn Beleg in Referenzbelege-Zusatzkosten-Helper-Klasse beleg vorhanden ist, sonst false</returns>
        public bool ReferenzBelegLoaded(int belId, Erfassungsart erfassungsart)
        {
            // Both handle and Erfassungsart must match; the same id under the other Erfassungsart
            // is a separate entry. GetHandleOrHandleNew is used, so a document that has not been
            // saved yet is found under its new handle.
            var list = ZkReferenzBelege;
            if (null == list) return false;
            else if (list.Any(s => s.GetHandleOrHandleNew() == belId && s.Erfassungsart == erfassungsart)) return true;
            else return false;
        }

        /// <summary>
        /// Liefert eingelesenen Referenzbeleg
        /// </summary>
        /// <param name="belId"></param>
        /// <param name="erfassungsart"></param>
        /// <returns></returns>
        public Beleg GetLoadedReferenzBeleg(int belId, Erfassungsart erfassungsart)
        {
            // Returns the first matching document, or null when no root list exists or nothing
            // matches.
            var list = ZkReferenzBelege;
            if (null == list)
                return null;
            else if (ReferenzBelegLoaded(belId, erfassungsart))
                return list.FirstOrDefault(s => s.GetHandleOrHandleNew() == belId && s.Erfassungsart == erfassungsart);
            else
                return null;
        }

        /// <summary>
        /// Schliesst Referenzbeleg
        /// (Entfernt eingelesenen Referenzbeleg von Referenzbelege-Zusatzkosten-Helper-Klasse)
        /// </summary>
        /// <param name="belId"></param>
        /// <param name="erfassungsart"></param>
        /// <returns></returns>
        public bool CloseReferenzBeleg(int belId, Erfassungsart erfassungsart)
        {
            // Disposes the document, removes it from the shared list and then releases its lock.
            // The lock is released only when the document was loaded; for an unknown document the
            // method returns false and leaves any lock in place.
            var list = ZkReferenzBelege;

            if (null == list) return false;
            else if (ReferenzBelegLoaded(belId, erfassungsart))
            {
                var remBel = GetLoadedReferenzBeleg(belId, erfassungsart);
                if (remBel != null)
                {
                    remBel.Dispose();
                    list.Remove(remBel);
                }
                ReleaseBelegLock(belId, erfassungsart);
                return true;
            }
            else return false;
        }

        /// <summary>
        /// Versucht Referenzbeleg zu sperren (sperren geschieht nur in Urklasse)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="belId">Belegnummer</param>
        /// <param name="erfassungsart"></param>
        /// <param name="msg">Fehlermeldung, wenn versperren nicht möglich war</param>
        /// <returns>true, wenn Beleg gesperrt oder schon gesperrt war. false, wenn ein Sperren nicht möglich war.</returns>
        public bool LockBeleg(Mandant man, int belId, Erfassungsart erfassungsart, out string msg)
        {
            // msg is empty on success, on an already held lock and on a helper without a semaphore
            // collection; it is filled only when the acquire fails.
            msg = string.Empty;
            var sCol = BelegSemaphoreCollection;
            if (null == sCol) return false;
            else if (BelegLockExists(belId, erfassungsart)) return true;
            else
            {
                // The semaphore is identified by name plus atom; for example EK document 4711
                // gives name "Beleg (EK)" and atom "4711", and the VK document with the same id
                // gets a separate semaphore.
                var sName = (erfassungsart == Erfassungsart.EK) ? "Beleg (EK)" : "Beleg (VK)";
                var sAtom = belId.ToString();
                // Non-blocking acquire: a lock held elsewhere makes the call return at once with
                // Failed set instead of waiting.
                var sem = man.MultiUserServiceMain.AquireSemaphore(sName, sAtom, SemaphoreLockMode.NonBlocking);
                if (sem.Failed)
                {
                    // The lock description is handed back to the caller, and the failed handle is
                    // released before returning false so that it does not remain.
                    msg = sem.LockDescription;
                    sem.Release();
                    return false;
                }
                else
                {
                    // Only successful semaphores are stored, and they are kept until
                    // ReleaseBelegLock, ReleaseBelegLocks, Clear or Dispose.
                    sCol.Add(sem);
                    return true;
                }
            }
        }

        /// <summary>
        /// Beleg manuell entsperren
        /// </summary>
        /// <param name="belId"></param>
        /// <param name="erfassungsart"></param>
        /// <returns></returns>
        public bool ReleaseBelegLock(int belId, Erfassungsart erfassungsart)
        {
            var sCol = BelegSemaphoreCollection;
            if (null == sCol) return false;
            else
            {
                var sName = (erfassungsart == Erfassungsart.EK) ? "Beleg (EK)" : "Beleg (VK)";
                var sAtom = belId.ToString();
                // Looks the semaphore up by the same name and atom scheme as LockBeleg, so both
                // methods must build the strings the same way.
                var sem = sCol.FirstOrDefault(s => s.Name == sName && s.Atom == sAtom);
                if (sem != null)
                {
                    // Returns true only when a matching semaphore was found and removed; the
                    // meaning of the second argument of Remove is defined by SemaphoreCollection.
                    sCol.Remove(sem, true);
                    return true;
                }
                else return false;
            }
        }

        /// <summary>
        /// Gesperrte Belege freigeben
        /// </summary>
        public void ReleaseBelegLocks()
        {
            // Releases every semaphore, empties the collection and disposes it.
            var sCol = BelegSemaphoreCollection;
            if (null == sCol) return;
            foreach (var s in sCol) s.Release();
            sCol.Clear();
            sCol.Dispose();

            // The field is reset only when the collection belongs to this helper, which is the
            // case on the root; the root getter then creates a fresh collection on the next
            // access.
            if (ReferenceEquals(sCol, _belegSemaphoreCollection))
            {
                _belegSemaphoreCollection = null;
            }
        }

        /// <summary>
        /// Prüft, ob Beleg gesperrt ist
        /// </summary>
        /// <param name="belId"></param>
        /// <param name="erfassungsart"></param>
        /// <returns></returns>
        private bool BelegLockExists(int belId, Erfassungsart erfassungsart)
        {
            // Same name and atom lookup as ReleaseBelegLock; used by LockBeleg to avoid a second
            // acquire.
            var sCol = BelegSemaphoreCollection;
            if (null == sCol) return false;
            else
            {
                var sName = (erfassungsart == Erfassungsart.EK) ? "Beleg (EK)" : "Beleg (VK)";
                var sAtom = belId.ToString();
                if (sCol.Any(s => s.Name == sName && s.Atom == sAtom)) return true;
                else return false;
            }
        }
        #endregion

        #region Zusatzkosten Referenzen einlesen / hinzufügen / ändern
        /// <summary>
        /// ErfassungsId für neue Erfassungen herunterzählen (negative IDs; nur in Urklasse)
        /// </summary>
        public void IncrementErfassungId()
        {
            // Counts downwards despite the name: a positive value first drops to 0, so 5 becomes
            // -1, 0 becomes -1 and -3 becomes -4. New Erfassungen therefore get negative ids.
            if (_isParentBelegReferenzenHelper)
            {
                int tempId = this.ErfassungId;
                if (tempId > 0) tempId = 0;
                tempId--;
                this._erfassungId = tempId;
            }
            else
            {
                // A child forwards the call to its parent; an unlinked helper does nothing.
                if (_parentBelegReferenzenHelper == null) return;
                _parentBelegReferenzenHelper.IncrementErfassungId();
            }
        }

        /// <summary>
        /// Zusatzkosten-Referenzen aus Belegkopf bzw aus Belegkopf mit Position einlesen
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="pos"></param>
        public void ReadZusatzkostenReferenzen(Mandant man, Beleg beleg = null, BelegPosition pos = null)
        {
            // A position takes precedence over the document: with a position, its handle and its
            // document's handle are used; with only a document, the position id stays 0, which
            // selects header-level references.
            if (beleg == null && pos == null) throw new ArgumentException(Resources.ErrBelegOderPositionErforderlich);

            try
            {
                int belId;
                int pPosId = 0;
                Erfassungsart erfassungsart;

                if (pos != null)
                {
                    pPosId = pos.GetHandleOrHandleNew();
                    belId = pos.GetBelegHandleOrHandleNew();
                    erfassungsart = pos.Erfassungsart;
                }
                else
                {
                    belId = beleg.GetHandleOrHandleNew();
                    erfassungsart = beleg.Erfassungsart;
                }

                // Existing collections are cleared in place rather than replaced.
                if (this._zkReferenzen == null)
                    this._zkReferenzen = new ZusatzkostenReferenzCollection();
                else
                    this._zkReferenzen.Clear();

                if (this._zkReferenzenLoad == null)
                    this._zkReferenzenLoad = new ZusatzkostenReferenzCollection();
                else
                    this._zkReferenzenLoad.Clear();

                // The working collection receives the objects read from the data layer, and the
                // snapshot receives clones of them, so edits made to the working items do not show
                // up in ZkReferenzenLoad.
                var col = ZusatzkostenReferenzData.ReadZusatzkostenReferenzen(man, belId, pPosId, erfassungsart);
                this.ZkReferenzen.AddRange(col);
                foreach (var itm in col)
                    this.ZkReferenzenLoad.Add(itm.Clone());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Zusatzkosten-Referenzerfassung für Quelle (Kopf oder Position) einlesen
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="pos"></param>
        public void ReadZusatzkostenReferenzErfassung(Mandant man, Beleg beleg = null, BelegPosition pos = null)
        {
            // Same source selection as ReadZusatzkostenReferenzen: position first, otherwise the
            // document header with position id 0.
            if (beleg == null && pos == null)
                throw new ArgumentException(Resources.ErrBelegOderPositionErforderlich);


            try
            {
                int belId;
                int pPosId = 0;
                Erfassungsart erfassungsart;

                if (pos != null)
                {
                    pPosId = pos.GetHandleOrHandleNew();
                    belId = pos.GetBelegHandleOrHandleNew();
                    erfassungsart = pos.Erfassungsart;
                }
                else
                {
                    belId = beleg.GetHandleOrHandleNew();
                    erfassungsart = beleg.Erfassungsart;
                }

                if (this._zkReferenzErfassungCollection == null)
                    this._zkReferenzErfassungCollection = new ZusatzkostenReferenzErfassungCollection();
                else
                    this._zkReferenzErfassungCollection.Clear();

                if (this._zkReferenzErfassungCollectionLoad == null)
                    this._zkReferenzErfassungCollectionLoad = new ZusatzkostenReferenzErfassungCollection();
                else
                    this._zkReferenzErfassungCollectionLoad.Clear();

                // As with the references, the working collection holds the read objects and the
                // Load collection holds clones for later comparison.
                var col = ZusatzkostenReferenzData.ReadZusatzkostenReferenzErfassungCollection(man, belId, pPosId, erfassungsart);
                this.ZkReferenzErfassungCollection.AddRange(col);
                foreach (var itm in col)
                    this.ZkReferenzErfassungCollectionLoad.Add(itm.Clone());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Zusatzkosten-Kunden-Referenzen für übergebene Zusatzkostenreferenz neu erstellen für den übergebenen Belegkopf
        /// </summary>
        /// <param name="man"></param>
        /// <param name="zrQuelle"></param>
        /// <param name="belId"></param>
        /// <param name="erfassungsart"></param>
        /// <param name="kostenart"></param>
        /// <param name="zkItemId"></param>
        /// <param name="betrag"></param>
        /// <returns>
        ///     true: ok
        ///     false: Fehler
        /// </returns>
        public bool AddZusatzkostenToBeleg(Mandant man, ZusatzkostenReferenz zrQuelle, int belId, Erfassungsart erfassungsart, string kostenart, int zkItemId, decimal betrag)
        {
            // The source reference is required and must point to a document or a position; this
            // check runs before the try block, so this ArgumentException reaches the caller
            // instead of turning into a false result.
            if (zrQuelle == null || (zrQuelle.ReferenzBelId == 0 && zrQuelle.ReferenzBelPosId == 0))
                throw new ArgumentException(Resources.ErrBelegOderPositionErforderlich);

            try
            {
                TraceLog.LogVerbose("Zusatzkosten hinzufügen und aufteilen (" + System.Reflection.MethodBase.GetCurrentMethod().Name + ") ...");
                Errors.Clear();

                // The cost type is looked up once and used only when a new cost item has to be
                // created further down.
                ZusatzkostenArtItem zkArt = ZusatzkostenArtItemData.Get(man, kostenart);

                // Header-level reference to the target document belId, used only to filter the
                // Erfassung entries by document.
                var zkRefQuelleBeleg = new ZusatzkostenReferenz(man.Id, erfassungsart, belId);
                var zkRefErfassung = ZkReferenzErfassungCollection;
                // Narrows the Erfassung collection in two steps: entries with an item from source
                // zrQuelle, then entries with an item targeting document belId. Each step returns
                // a new collection, and entries that AddZkItemToErfassung creates are added both
                // to this filtered collection and to ZkReferenzErfassungCollection.
                zkRefErfassung = GetZusatzkostenReferenzErfassungCollectionByQuellReferenz(zkRefErfassung, zrQuelle);
                zkRefErfassung = GetZusatzkostenReferenzErfassungCollectionByZielReferenzBeleg(zkRefErfassung, zkRefQuelleBeleg);

                // Takes the document from the shared list or loads it; a missing document throws,
                // and the catch below turns that into a false result with the message in Errors.
                var refBeleg = LoadReferenzBeleg(man, belId, erfassungsart);
                if (refBeleg == null)
                {
                    var belDesc = (erfassungsart == Erfassungsart.EK) ? "Einkauf" : "Verkauf";
                    throw new OfficeLineException(25020, string.Format("Referenzbeleg ({1}) (ID={0}) konnte nicht ermittelt werden.", belId, belDesc));
                }

                string msg2;
                // The outcome of the lock attempt is not checked, so the method goes on whether or
                // not the lock was taken.
                LockBeleg(man, belId, erfassungsart, out msg2);

                var zkManQuelle = BasicFunctions.GetZusatzkostenManager(man, refBeleg);
                // The method works on a clone of the document's cost collection.
                var zkCol = zkManQuelle.GetBelegZusatzkosten(man, refBeleg).Clone();

                // Lookup order: first an exact match on cost type, item id, manual flag and
                // source; otherwise a unique manual item of that cost type from the same source.
                // With two such items and no id match the list has two entries, nothing is chosen
                // and a new item is created.
                ZusatzkostenItem zkItemCn = zkCol.FirstOrDefault(zki => zki.Kostenart == kostenart
                    && zki.Id == zkItemId && zki.IstManuell && zki.ZusatzkostenReferenzQuelle != null
                    && zki.ZusatzkostenReferenzQuelle.EqualsReferenz(zrQuelle));
                if (zkItemCn == null)
                {
                    IList<ZusatzkostenItem> zkList = zkCol.Where(zki => zki.Kostenart == kostenart
                        && zki.IstManuell && zki.ZusatzkostenReferenzQuelle != null
                        && zki.ZusatzkostenReferenzQuelle.EqualsReferenz(zrQuelle)).ToList();
                    if (zkList.Count == 1)
                        zkItemCn = zkList[0];
                }

                if (zkItemCn == null)
                {
                    // Framework contract ids of the document's positions; they are passed on when
                    // the new cost item is created.
                    var rpIDList = BasicFunctions.GetBelegRahmenvertragIdList(refBeleg);
                    if (rpIDList.Count == 1 && rpIDList.Contains(0))
                    {
                        zkItemCn = ZusatzkostenManager.AddBelegZusatzkostenItem(man, zkArt, refBeleg, rpIDList, zkCol);
                    }
                    else
                    {
                        zkItemCn = ZusatzkostenManager.AddBelegZusatzkostenItem(man, zkArt, refBeleg, rpIDList, zkCol);
                    }
                    // A new item takes the full amount, is flagged as manual with a manual total,
                    // gets the caller's id and a clone of the source reference; an item that was
                    // found only has its total updated.
                    zkItemCn.GesamtBetragEw = betrag;
                    zkItemCn.IstManuell = true;
                    zkItemCn.IstGesamtBetragManuell = true;
                    zkItemCn.SetId(zkItemId);
                    zkItemCn.ZusatzkostenReferenzQuelle = zrQuelle.Clone();
                }
                else
                    zkItemCn.GesamtBetragEw = betrag;

                // Each split share of the item gets an Erfassung entry for its position, and the
                // sum of those entries must match the total. For example, a total of 100 with
                // split factors 0.5 and 0.3 gives 50 + 30 = 80, a difference of 20, and the method
                // throws.
                decimal zkSplitSum = 0M;
                foreach (var zkSplitItemC in zkItemCn.ZusatzkostenSplit)
                {
                    // Target reference for the split's position within document belId;
                    // AddZkItemToErfassung uses it to find or create the target entry.
                    var zkRefQuelleBelegPos = new ZusatzkostenReferenz(man.Id, erfassungsart, belId, zkSplitItemC.ParentPosInfo.PosHandle);
                    var erfassungZkItem = AddZkItemToErfassung(zkItemId, zkItemCn, zkSplitItemC, zkRefErfassung, zrQuelle, zkRefQuelleBelegPos, betrag);
                    zkSplitSum += erfassungZkItem.GesamtBetrag;

                    // Entries created here are marked as not editable in their total price.
                    erfassungZkItem.IstGesamtpreisAenderbar = false;
                }
                decimal diffSum = zkItemCn.GesamtBetragEw - zkSplitSum;
                // The tolerance is 0.01 (decimal with value 1 and scale 2), so rounding
                // differences up to one cent do not count as a split error.
                if (Math.Abs(diffSum) > new decimal(1, 0, 0, false, 2))
                {
                    var zkErrMsg = $"Kostenart '{zkItemCn.Kostenart}': Aufteilungsdifferenz bei Aufteilung der Kosten auf die Positionen (Split). Differenz: {diffSum.ToString(System.Globalization.CultureInfo.CurrentCulture)}.";
                    // When the allocation basis is zero the message says so, which helps tell an
                    // empty basis apart from other causes of the difference.
                    if (zkItemCn.UmlageBasis == 0M) zkErrMsg += " Umlagebasis ist leer.";
                    TraceLog.LogWarning(zkErrMsg);
                    throw new OfficeLineException(25020, zkErrMsg);
                }

                return true;
            }
            catch (Exception ex)
            {
                // Every exception inside the try block is logged, added to Errors and turned into
                // false; callers must check the return value and Errors.
                TraceLog.LogException(ex);
                Errors.AppendException(ex, $"Zusatzkosten-Referenzen hinzufügen fehlgeschlagen.{Environment.NewLine}{ex.Message}");
                return false;
            }
        }

        private ZusatzkostenReferenzErfassungZkItem AddZkItemToErfassung(
            int zkItemId, ZusatzkostenItem zkItem, ZusatzkostenSplitItem splitItem,
            ZusatzkostenReferenzErfassungCollection zkErfCol,
            ZusatzkostenReferenz zrQuelle, ZusatzkostenReferenz zrZiel, decimal? gesamtBetragBeleg)
        {
            // Finds the target entry by exact reference first, then by document only. When neither
            // exists, a new entry is created and added both to this helper's main collection and
            // to the passed collection so that later lookups in either find it.
            ZusatzkostenReferenzErfassungItem zkRefErfZiel =
                zkErfCol.FirstOrDefault(p => p.EqualsReferenz(zrZiel))
                    ?? zkErfCol.FirstOrDefault(p => p.EqualsBelegReferenz(zrZiel));
            if (zkRefErfZiel == null)
            {
                zkRefErfZiel = new ZusatzkostenReferenzErfassungItem();
                zkRefErfZiel.SetReferenz(zrZiel);
                this.ZkReferenzErfassungCollection.Add(zkRefErfZiel);
                zkErfCol.Add(zkRefErfZiel);
            }

            ZusatzkostenReferenzErfassungZkItem zkErfItem = null;

            // Items of the same cost type for exactly this target; among them, the one with the
            // cost item's id is kept.
            var zkItems = zkRefErfZiel.Zusatzkosten.Where(z => z.Kostenart == zkItem.Kostenart && z.ZusatzkostenReferenzZiel.EqualsReferenz(zrZiel)).ToList();

            var zkItemsForZk = zkItems.Where(z => z.ZkId == zkItem.Id).ToList();

            // Existierendes aktualisieren, übrige Einträge der Kostenart entfernen
            //
            var updItem = zkItemsForZk.FirstOrDefault();
            if (zkItems.Count > 0)
            {
                // The loop runs over the separate list zkItems and removes from the entry's
                // Zusatzkosten collection, so the removals do not disturb the iteration.
                for (int i = zkItems.Count - 1; i >= 0; i--)
                {
                    var itmFC = zkItems[i];
                    if (updItem != null && itmFC.Equals(updItem))
                    {
                    }
                    else
                    {
                        if (zkRefErfZiel.Zusatzkosten.Remove(itmFC))
                        {
                            TraceLog.LogVerbose($"Zusatzkosten-Item (ZkID: {itmFC.ZkId}; Betrag: {itmFC.GesamtBetrag}) wurde entfernt");
                        }
                        else
                        {
                            TraceLog.LogVerbose($"Zusatzkosten-Item (ZkID: {itmFC.ZkId}; Betrag: {itmFC.GesamtBetrag}) entfernen fehlgeschlagen!");
                        }
                    }
                }
            }
            if (updItem == null)
            {
                // A new item takes id, Uuid, cost type and description from the cost item, and
                // clones of both references, so later changes to the passed references do not
                // affect it.
                updItem = new ZusatzkostenReferenzErfassungZkItem()
                {
                    ZkId = zkItem.Id,
                    ZkUuid = zkItem.Uuid,
                    Kostenart = zkItem.Kostenart,
                    Bezeichnung = zkItem.ZusatzkostenArt.Bezeichnung,
                    ZusatzkostenReferenzQuelle = zrQuelle.Clone(),
                    ZusatzkostenReferenzZiel = zrZiel.Clone()
                };
                zkRefErfZiel.Zusatzkosten.Add(updItem);
            }

            // A null document total leaves any previous value in place; AddZusatzkostenToBeleg
            // always passes its amount.
            if (gesamtBetragBeleg != null)
                updItem.GesamtBetragBeleg = gesamtBetragBeleg;

            // The share is computed in double arithmetic and converted back to decimal; for
            // example a total of 100 and a factor of 0.25 give 25. Without a split item the
            // previous share stays.
            if (splitItem != null)
                updItem.GesamtBetrag = Convert.ToDecimal((double)zkItem.GesamtBetragEw * splitItem.Faktor);

            zkErfItem = updItem;

            // Unit amount and percentage are copied from the cost item on every call; the Uuid is
            // copied only when the entry has none.
            if (zkErfItem.Betrag != zkItem.Betrag) zkErfItem.Betrag = zkItem.Betrag;
            if (zkErfItem.Prozentsatz != zkItem.Prozentsatz) zkErfItem.Prozentsatz = zkItem.Prozentsatz;
            if (!string.IsNullOrEmpty(zkItem.Uuid) && string.IsNullOrEmpty(zkErfItem.ZkUuid)) zkErfItem.ZkUuid = zkItem.Uuid;

            return zkErfItem;
        }

        /// <summary>
        /// Zusatzkosten-Referenzen auf andere Belege speichern (Kunden-/Lieferantenseitig)
        /// </summary>
        /// <param name="man"></param>
        /// <param name="zkRefQuelle"></param>
        /// <param name="zk"></param>
        /// <returns></returns>
        private void InsertReferenzZusatzkosten(Mandant man, ZusatzkostenReferenz zkRefQuelle, ZusatzkostenReferenzErfassungCollection zk)
        {
            // A null collection is rejected before the try block and is not added to Errors.
            if (zk == null) throw new ArgumentNullException(nameof(zk));

            try
            {
                TraceLog.LogVerbose("Zusatzkosten-Referenzen einfügen...");

                Errors.Clear();

                // Distinct purchase and sales document ids that have at least one captured cost;
                // purchase documents are processed before sales documents.
                IList<int> rbIdsEk = GetReferenzBelegIdList(zk, Erfassungsart.EK, true);
                IList<int> rbIdsVk = GetReferenzBelegIdList(zk, Erfassungsart.VK, true);

                foreach (var rb in rbIdsEk)
                {
                    // Reuses documents already loaded, so costs from several sources end up on the
                    // same in-memory document that SaveBelegZusatzkostenReferenzen later saves.
                    var refBeleg = LoadReferenzBeleg(man, rb, Erfassungsart.EK);
                    if (refBeleg == null)
                    {
                        var belDesc = "Einkauf";
                        throw new OfficeLineException(25020, string.Format("Referenzbeleg ({1}) (ID={0}) konnte nicht ermittelt werden.", rb, belDesc));
                    }
                    InsertReferenzZusatzkostenToBeleg(man, zkRefQuelle, refBeleg, zk);
                }

                foreach (var rb in rbIdsVk)
                {
                    var refBeleg = LoadReferenzBeleg(man, rb, Erfassungsart.VK);
                    if (refBeleg == null)
                    {
                        var belDesc = "Verkauf";
                        throw new OfficeLineException(25020, string.Format("Referenzbeleg ({1}) (ID={0}) konnte nicht ermittelt werden.", rb, belDesc));
                    }
                    InsertReferenzZusatzkostenToBeleg(man, zkRefQuelle, refBeleg, zk);
                }
            }
            catch (Exception ex)
            {
                // Unlike AddZusatzkostenToBeleg, failures are added to Errors and then rethrown,
                // so the caller's save aborts.
                TraceLog.LogException(ex);
                Errors.AppendException(ex, "Zusatzkosten-Referenzen speichern fehlgeschlagen.");
                throw;
            }
        }

        /// <summary>
        ///  Zusatzkosten-Referenzen auf übergebenen Belegkopf werden als Chargenkosten gespeichert (Kunden-/Lieferantenseitig);
        ///  Referenz-Dictionaries für Belegkopf/Position werden aktualisiert
        /// </summary>
        /// <param name="man"></param>
        /// <param name="zkRefQuelle"></param>
        /// <param name="refBeleg"></param>
        /// <param name="zkRefErfassung"></param>
        private void InsertReferenzZusatzkostenToBeleg(
            Mandant man, ZusatzkostenReferenz zkRefQuelle, Beleg refBeleg, ZusatzkostenReferenzErfassungCollection zkRefErfassung)
        {
            try
            {
                var zkMan = BasicFunctions.GetZusatzkostenManager(man, refBeleg);
                // Works directly on the document's cost collection, not on a clone, so every
                // change made here is part of the document when it is saved.
                var zkCol = zkMan.GetBelegZusatzkosten(man, refBeleg);
                IList<ZusatzkostenItem> zkItemsRef = new List<ZusatzkostenItem>();
                IList<BelegPosition> posList = new List<BelegPosition>();
                // Type code compared with the entries' ReferenzTyp; it must use the same "EK"/"VK"
                // strings as FillZusatzkostenReferenz and GetReferenzBelegIdList.
                string referenzTyp = ((refBeleg.Erfassungsart == Erfassungsart.VK) ? "VK" : "EK");

                // Zuerst Kosten mit Gesamt-Betrag ausgefüllt verarbeiten (siehe DataArea)
                // Danach mit Anteilen verarbeiten (werden ohne Basisproperty-Prüfung gesetzt)
                for (short runCnt = 1; runCnt <= 2; runCnt++) {
                    var zkRefErfassungItemsForRef = new ZusatzkostenReferenzErfassungCollection();

                    var zkRefErfassungItemsForRefWithGesamtbetr = new ZusatzkostenReferenzErfassungCollection();
                    // Pass 1 takes entries of this document with a given document total; pass 2
                    // takes entries with a non-zero share or a changed (Dirty) item.
                    if (runCnt == 1) {
                        zkRefErfassungItemsForRefWithGesamtbetr
                            .AddRange(zkRefErfassung.Where(p => p.ReferenzTyp == referenzTyp && p.ReferenzBelId == refBeleg.GetHandleOrHandleNew()
                                && p.Zusatzkosten.Any(q => q.GesamtBetragBeleg.HasValue)));
                    } else {
                        zkRefErfassungItemsForRefWithGesamtbetr
                            .AddRange(zkRefErfassung.Where(p => p.ReferenzTyp == referenzTyp && p.ReferenzBelId == refBeleg.GetHandleOrHandleNew()
                                && p.Zusatzkosten.Any(q => q.GesamtBetrag != decimal.Zero || q.Dirty)));
                    }

                    // Zusatzkostenreferenzen am Ziel (Kunden-Belegkopf/-Belegposition) für gesamt Beleg bestimmen
                    zkRefErfassungItemsForRef
                        .AddRange(GetZusatzkostenReferenzErfassungCollectionByZielReferenzBeleg(zkRefErfassungItemsForRefWithGesamtbetr,
                            new ZusatzkostenReferenz(man.Id, refBeleg)));

                    foreach (var zkRefErfassungItem in zkRefErfassungItemsForRef) {
                        // ReferenzBelPosId="-99" bedeutet, kein Split
                        IList<int> zkItemsForRef;
                        // Cost item ids are distinct and sorted ascending, so new negative ids
                        // come before stored positive ones; for example ids 5, -2 and -1 are
                        // handled as -2, -1, 5.
                        if (runCnt == 1)
                            zkItemsForRef = zkRefErfassungItem.Zusatzkosten.Where(p => !string.IsNullOrWhiteSpace(p.Kostenart) && p.GesamtBetragBeleg.HasValue)
                                .Select(p => p.ZkId).Distinct().OrderBy(i => i).ToList();
                        else
                            zkItemsForRef = zkRefErfassungItem.Zusatzkosten.Where(p => !string.IsNullOrWhiteSpace(p.Kostenart) && (p.GesamtBetrag != decimal.Zero || p.Dirty))
                                .Select(p => p.ZkId).Distinct().OrderBy(i => i).ToList();
                        foreach (var zkId in zkItemsForRef) {
                            // The filter admits items that qualify for either pass; in pass 1 the
                            // check below then skips those without a document total.
                            foreach (ZusatzkostenReferenzErfassungZkItem erfassungZkItem in zkRefErfassungItem.Zusatzkosten
                                .Where(p => !string.IsNullOrWhiteSpace(p.Kostenart) && 
                                    (p.GesamtBetragBeleg.HasValue || p.GesamtBetrag != decimal.Zero || p.Dirty)
                                    && p.ZkId == zkId)) {
                                if (runCnt == 1 && !erfassungZkItem.GesamtBetragBeleg.HasValue)
                                    continue;

                                // Items taken over by the cost manager are only reported here;
                                // they are skipped further down only on the position branch when
                                // their id is not positive.
                                if (erfassungZkItem.IstVonErfassungInZielUebernommen)
                                {
                                    Debug.Print($"ZkItem bereits vom ZK-Manager mit automatischer Aufteilung hinzugefügt (Kostenart '{erfassungZkItem.Kostenart}')");
                                    TraceLog.LogWarning($"ZkItem bereits vom ZK-Manager mit automatischer Aufteilung hinzugefügt (Kostenart '{erfassungZkItem.Kostenart}')");
                                }

                                // Pass 1 uses the item's document total. Pass 2 adds up the shares
                                // of all captured items of this cost type and id that target the
                                // document, for example 40 and 60 for two positions giving 100.
                                decimal gesamtbetragZkSum = 0;
                                if (runCnt == 1) {
                                    if (erfassungZkItem.GesamtBetragBeleg.HasValue)
                                        gesamtbetragZkSum = erfassungZkItem.GesamtBetragBeleg.Value;
                                }
                                else {
                                    gesamtbetragZkSum = GetZusatzkostenGesamtbetrag(man.Id, zkRefErfassung, erfassungZkItem.Kostenart, zkId, refBeleg);
                                }

                                // Synthetische Zusatzkostenreferenz (zur Anzeige von Zusatzkostenanteilen) mit ReferenzBelPosId="-99" 
                                // nicht beim Beleg-Speichern verarbeiten
                                if (zkRefErfassungItem.ReferenzBelPosId == DummyBelPosIdAnzeigeAufteilung || erfassungZkItem.ZusatzkostenReferenzZiel?.ReferenzBelPosId == DummyBelPosIdAnzeigeAufteilung)
                                    continue;

                                // A null target reference makes both comparisons false and ends in
                                // the assertion of the last branch.
                                if (erfassungZkItem.ZusatzkostenReferenzZiel?.ReferenzBelPosId > 0)
                                {
                                    // Zusatzkosten-Referenzen am Ziel (Kunden-/Lieferanten-Belegposition)
                                    var refPos = refBeleg.Positionen
                                        .FirstOrDefault(rp => rp.GetHandleOrHandleNew() == erfassungZkItem.ZusatzkostenReferenzZiel?.ReferenzBelPosId);
                                    if (refPos == null)
                                    {
                                        var belDesc = (refBeleg.Erfassungsart == Erfassungsart.EK) ? "Einkauf" : "Verkauf";
                                        throw new OfficeLineException(25020, string.Format("Belegposition (ID={0}) konnte im Referenzbeleg ({1}) nicht ermittelt werden.", erfassungZkItem.ZusatzkostenReferenzZiel?.ReferenzBelPosId, belDesc));
                                    }

                                    // Matching prefers cost type, id and Uuid, and falls back to
                                    // cost type and id, so an item whose Uuid differs is still
                                    // found by id.
                                    IList<ZusatzkostenItem> zkItemsRef2 = zkCol.Where(zkItemC =>
                                        zkItemC.Kostenart == erfassungZkItem.Kostenart && zkItemC.Id == erfassungZkItem.ZkId
                                        && zkItemC.Uuid == erfassungZkItem.ZkUuid).ToList();
                                    if (!zkItemsRef2.Any())
                                        zkItemsRef2 = zkCol.Where(zkItemC =>
                                            zkItemC.Kostenart == erfassungZkItem.Kostenart && zkItemC.Id == erfassungZkItem.ZkId).ToList();

                                    // ZusatzkostenSplit muss selbst verarbeitet werden.
                                    var zkItemRef2 = zkItemsRef2.FirstOrDefault();

                                    // A positive id means the item should already exist; a missing
                                    // one is only logged and asserted, and the block below then
                                    // creates it.
                                    if (erfassungZkItem.ZkId > 0) {
                                        if (zkItemRef2 == null) {
                                            TraceLog.LogWarning($"ZusatzkostenItem mit ID={erfassungZkItem.ZkId} ({erfassungZkItem.Kostenart}) nicht vorhanden!");
                                            System.Diagnostics.Debug.Assert(false, $"ZusatzkostenItem mit ID={erfassungZkItem.ZkId} ({erfassungZkItem.Kostenart}) nicht vorhanden!");
                                        }
                                    } else {
                                        // Erstsplit
                                        if (erfassungZkItem.IstVonErfassungInZielUebernommen)
                                        {
                                            if (zkItemRef2 != null)
                                                TraceLog.LogWarning($"Kostenart '{zkItemRef2.Kostenart}': ZkItem bereits vom ZK-Manager mit automatischer Aufteilung hinzugefügt.");
                                            continue;
                                        }
                                    }

                                    if (zkItemRef2 == null)
                                    {
                                        // In pass 1 a missing item is created at document level
                                        // with the document total, while pass 2 creates it at
                                        // position level.
                                        if (runCnt == 1) {
                                            var rpIDList = BasicFunctions.GetBelegRahmenvertragIdList(refBeleg);
                                            zkItemRef2 = ZusatzkostenManager.AddBelegZusatzkostenItem(man,
                                                erfassungZkItem.Kostenart, refBeleg, rpIDList, zkCol);
                                            if (erfassungZkItem.GesamtBetragBeleg.HasValue)
                                            {
                                                zkItemRef2.GesamtBetragEw = erfassungZkItem.GesamtBetragBeleg.Value;
                                                // When only a total is known, the unit amount is
                                                // derived from the allocation basis; for example a
                                                // total of 120 and a basis of 40 give 3. With a zero
                                                // basis the amount stays 0.
                                                if (zkItemRef2.GesamtBetragEw != decimal.Zero && zkItemRef2.Betrag == decimal.Zero && zkItemRef2.Prozentsatz == decimal.Zero) {
                                                    if (zkItemRef2.UmlageBasis != decimal.Zero) {
                                                        zkItemRef2.Betrag = (zkItemRef2.GesamtBetragEw / zkItemRef2.UmlageBasis);
                                                    }
                                                }
                                                if (!zkItemRef2.IstGesamtBetragManuell)
                                                    zkItemRef2.IstGesamtBetragManuell = true;
                                            }
                                        }
                                        else
                                        {
                                            // ! Position !
                                            zkItemRef2 = ZusatzkostenManager.AddPositionZusatzkostenItem(
                                                man, erfassungZkItem.Kostenart, refPos, zkCol);
                                        }

                                        // Created items are flagged as manual with a manual total
                                        // and take the captured id. Then ErsetzeRechnungskostenart
                                        // sets to zero any item of an undetermined cost type whose
                                        // invoice cost type is this one.
                                        zkItemRef2.IstManuell = true;
                                        if (!zkItemRef2.IstGesamtBetragManuell)
                                            zkItemRef2.IstGesamtBetragManuell = true;
                                        zkItemRef2.SetId(erfassungZkItem.ZkId);
                                        ErsetzeRechnungskostenart(zkCol, zkItemRef2.Kostenart);
                                    }

                                    // Source reference and amounts are written only in pass 2,
                                    // after pass 1 has made sure that items with document totals
                                    // exist.
                                    if (runCnt == 2) {
                                        if (!zkRefQuelle.Equals(zkItemRef2.ZusatzkostenReferenzQuelle))
                                            zkItemRef2.ZusatzkostenReferenzQuelle = zkRefQuelle;
                                        SetZusatzkostenDetails(man, zkRefQuelle, erfassungZkItem, gesamtbetragZkSum, zkItemRef2, refPos);
                                        TraceLog.LogVerbose($"Kostenart '{zkItemRef2.Kostenart}': Gesamtbetrag '{zkItemRef2.GesamtBetragEw}' mit Bezug '{erfassungZkItem.ZusatzkostenReferenzZiel?.ReferenzKey}' gesetzt.");
                                    }

                                    // Items and positions are collected once each so that the
                                    // recalculation below runs once per object.
                                    if (!zkItemsRef.Contains(zkItemRef2))
                                        zkItemsRef.Add(zkItemRef2);
                                    if (!posList.Contains(refPos))
                                        posList.Add(refPos);
                                }
                                else if (erfassungZkItem.ZusatzkostenReferenzZiel?.ReferenzBelId > 0)
                                {
                                    // Zusatzkosten-Referenzen am Ziel (Kunden-/Lieferanten-Belegkopf)
                                    IList<ZusatzkostenItem> zkItemsRef2 = zkCol.Where(zkItemC =>
                                        zkItemC.Kostenart == erfassungZkItem.Kostenart && zkItemC.Id == erfassungZkItem.ZkId
                                        && zkItemC.Uuid == erfassungZkItem.ZkUuid).ToList();
                                    if (!zkItemsRef2.Any())
                                        zkItemsRef2 = zkCol.Where(zkItemC =>
                                            zkItemC.Kostenart == erfassungZkItem.Kostenart && zkItemC.Id == erfassungZkItem.ZkId).ToList();
                                    ZusatzkostenItem zkItemRef2 = zkItemsRef2.FirstOrDefault();
                                    if (erfassungZkItem.ZkId > 0) {
                                        if (zkItemRef2 == null) System.Diagnostics.Debug.Assert(false, $"ZusatzkostenItem mit ID={erfassungZkItem.ZkId} nicht vorhanden!");
                                    }

                                    if (zkItemRef2 == null)
                                    {
                                        var rpIDList = BasicFunctions.GetBelegRahmenvertragIdList(refBeleg);
                                        zkItemRef2 = ZusatzkostenManager.AddBelegZusatzkostenItem(man, erfassungZkItem.Kostenart, refBeleg, rpIDList, zkCol);
                                        zkItemRef2.IstManuell = true;
                                        zkItemRef2.SetId(erfassungZkItem.ZkId);
                                        ErsetzeRechnungskostenart(zkCol, zkItemRef2.Kostenart);
                                    }

                                    if (runCnt == 2) {
                                        if (!zkRefQuelle.Equals(zkItemRef2.ZusatzkostenReferenzQuelle))
                                            zkItemRef2.ZusatzkostenReferenzQuelle = zkRefQuelle;
                                        // No position is passed, so SetZusatzkostenDetails does
                                        // not create or adjust a split share.
                                        SetZusatzkostenDetails(man, zkRefQuelle, erfassungZkItem, gesamtbetragZkSum, zkItemRef2, null);
                                        TraceLog.LogVerbose($"Kostenart '{zkItemRef2.Kostenart}': Gesamtbetrag '{zkItemRef2.GesamtBetragEw}' mit Bezug '{erfassungZkItem.ZusatzkostenReferenzZiel?.ReferenzKey}' gesetzt.");
                                    }

                                    if (!zkItemsRef.Contains(zkItemRef2))
                                        zkItemsRef.Add(zkItemRef2);
                                }
                                else
                                {
                                    Debug.Assert(false, "Referenz fehlt im ZusatzkostenReferenzErfassungItem!");
                                }
                            }
                        }
                    }
                }

                // After both passes every touched item recalculates itself. Then only the touched
                // positions are recalculated, or the whole document when no position was touched.
                if (zkItemsRef.Any())
                {
                    foreach (var itm in zkItemsRef)
                    {
                        itm.KostenCalculator?.Calculate(itm);
                    }
                    if (posList.Any())
                    {
                        foreach (var pos in posList)
                            pos.Calculate();
                    }
                    else
                        refBeleg.Calculate(true);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Zusatzkosten-Werte in Zusatzkosten-Referenz entsprechend der Kalkulationslogik in ZusatzkostenArtManager setzen;
        /// Belegposition wird in die Zusatzkostenaufteilung (splitItem) integriert. 
        /// </summary>
        /// <param name="man"></param>
        /// <param name="zrQuelle"></param>
        /// <param name="erfassungZkItem"></param>
        /// <param name="gesamtbetragZkSum"></param>
        /// <param name="zkItem"></param>
        /// <param name="refPos"></param>
        private void SetZusatzkostenDetails(Mandant man, ZusatzkostenReferenz zrQuelle, ZusatzkostenReferenzErfassungZkItem erfassungZkItem
            , decimal gesamtbetragZkSum, ZusatzkostenItem zkItem, BelegPosition refPos)
        {
            // Same precondition as AddZusatzkostenToBeleg: the source must reference a document or
            // a position.
            if (zrQuelle == null || (zrQuelle.ReferenzBelId == 0 && zrQuelle.ReferenzBelPosId == 0))
                throw new ArgumentException(global::belnetor.Sage100.Wawi.Zusatzkosten.Properties.Resources.ErrBelegOderPositionErforderlich);

            try
            {
                if (!zrQuelle.Equals(zkItem.ZusatzkostenReferenzQuelle))
                    zkItem.ZusatzkostenReferenzQuelle = zrQuelle;

                // Wenn ZK aus dem Kunden-Beleg nicht bekannt, dann Position auslesen und ZK Referenzpositionskollektion hinzufügen
                ZusatzkostenSplitItem zkSplitItemR = null;

                // Split selection: with a stored cost item and split id the existing split is
                // looked up, with a stored cost item but no split id a new split is added for the
                // position, and for a new cost item an existing split of the position is reused or
                // one is added.
                if (erfassungZkItem.ZkId > 0)
                {
                    if (erfassungZkItem.ZkSplitId > 0)
                    {
                        zkSplitItemR = zkItem.ZusatzkostenSplit.FirstOrDefault(s => s.Id == erfassungZkItem.ZkSplitId);
                        if (zkSplitItemR == null) System.Diagnostics.Debug.Assert(false, $"ZusatzkostenSplitItem mit ID={erfassungZkItem.ZkSplitId} nicht vorhanden!");
                    }
                    else
                        if (refPos != null)
                        {
                            zkSplitItemR = zkItem.ZusatzkostenSplit.AddSplitItem(man, refPos);
                        }
                }
                else
                {
                    if (refPos != null)
                    {
                        zkSplitItemR = zkItem.ZusatzkostenSplit
                            .FirstOrDefault(s => s.ParentPosInfo.PosHandle ==
                                refPos.GetHandleOrHandleNew());
                        if (zkSplitItemR == null)
                            zkSplitItemR = zkItem.ZusatzkostenSplit.AddSplitItem(man, refPos);
                    }
                }

                // The total is replaced only when it differs by more than 0.01; for example 100.00
                // against 100.005 is kept, while 100.00 against 100.02 is replaced.
                if (zkItem.GesamtBetragEw != gesamtbetragZkSum)
                {
                    if (Math.Abs(zkItem.GesamtBetragEw - gesamtbetragZkSum) > new decimal(1, 0, 0, false, 2))
                        // Nur größere Differenz setzen - Rundungsdifferenzen vermeiden
                        zkItem.GesamtBetragEw = gesamtbetragZkSum;
                }
                // Same derivation as in InsertReferenzZusatzkostenToBeleg: the unit amount becomes
                // total divided by allocation basis when neither amount nor percentage is set.
                if (zkItem.GesamtBetragEw != decimal.Zero && zkItem.Betrag == decimal.Zero && zkItem.Prozentsatz == decimal.Zero) {
                    if (zkItem.UmlageBasis != decimal.Zero) {
                        zkItem.Betrag = (zkItem.GesamtBetragEw / zkItem.UmlageBasis);
                    }
                }

                // The split share is adjusted only when its amount differs from the captured share
                // by more than 0.01.
                if (zkSplitItemR != null)
                {
                    if (zkSplitItemR.BetragEW != erfassungZkItem.GesamtBetrag)
                    {
                        if (Math.Abs(zkSplitItemR.BetragEW - erfassungZkItem.GesamtBetrag) > new decimal(1, 0, 0, false, 2))
                        {
                            if (!erfassungZkItem.IstGesamtBetragManuell)
                            {
                                Debug.Print($"ZusatzkostenSplitItem mit ID={erfassungZkItem.ZkSplitId} Gesamtbetrag abweichend.");
                            }

                            var dif = zkSplitItemR.BetragEW - erfassungZkItem.GesamtBetrag;
                            if (Math.Abs(dif) > new decimal(1, 0, 0, false, 2))
                            {
                                // The warning is written only when the split had a non-zero amount
                                // before, so newly added splits do not produce it.
                                if (zkSplitItemR.BetragEW != decimal.Zero)
                                    TraceLog.LogWarning($"Kostenart '{zkItem.Kostenart}' SplitItem ID={erfassungZkItem.ZkSplitId} : Betrag geändert. Differenz: {(dif).ToString(System.Globalization.CultureInfo.CurrentCulture)}.");

                                //Gesamtbetrag = Faktor x Umlage_Basis
                                //Betrag = Gesamtbetrag / Umlage_Belegposition
                                //Calculator:
                                //Item.GesamtBetragEW = parent.GesamtBetragEW * splitItem.Faktor
                                //Umlage_Belegposition = (parent.Umlage_Basis / Faktor1) * Split1.Faktor +... 

                                double sp_FaktorR = 0;
                                // The new factor is captured share divided by total, limited to 0
                                // through 1; for example 30 of 120 gives 0.25 and 150 of 120 gives
                                // 1. With a zero total the factor becomes 0.
                                if (gesamtbetragZkSum != decimal.Zero)
                                {
                                    sp_FaktorR = System.Convert.ToDouble(erfassungZkItem.GesamtBetrag) / System.Convert.ToDouble(gesamtbetragZkSum);
                                    if (sp_FaktorR < 0 || sp_FaktorR > 1)
                                    {
                                        if (sp_FaktorR < 0) sp_FaktorR = 0;
                                        if (sp_FaktorR > 1) sp_FaktorR = 1;
                                    }
                                }

                                // The factor is written only when it changes by more than 0.001,
                                // so small rounding does not replace a stored factor.
                                if (Math.Abs(zkSplitItemR.Faktor - sp_FaktorR) > 0.001)
                                {
                                    zkSplitItemR.Faktor = sp_FaktorR;
                                }

                                // The split's own calculator recomputes its amount from the new
                                // factor.
                                zkSplitItemR.KostenCalculator.Calculate(zkSplitItemR);

                                if (erfassungZkItem.IstGesamtBetragManuell && !zkSplitItemR.IstBetragManuell)
                                    zkSplitItemR.IstBetragManuell = true;
                            }
                        }
                    }

                }

                // Manual flags are only raised, never cleared, and they come from the captured
                // item.
                if (!zkItem.IstManuell && erfassungZkItem.IstManuell) zkItem.IstManuell = true;

                // ! Achtung !
                // Flags nicht in zkSplitItem übetragen, weil der dann beim Speichern der Belege geholt wird und
                // in der DB gesetzte Zusatzkostenflags überschreibt.
                // Andere Integrationen, Test-Simulationen und auch Sage100 setzen Flag IstManuell=true, 
                // damit die Zusatzkosten nicht vom Manager umgelegt werden. Werden Flags von zkItem nach zkSplitItem
                // kopiert, verfälscht dies Zusatzkosten SetZusatzkostenForDetailedArticles()!
                if (zkSplitItemR != null)
                {
                    // The split's flags are taken from the captured item, not from the cost item,
                    // and they too are only raised.
                    if (!zkSplitItemR.IstManuell && erfassungZkItem.IstManuell) zkSplitItemR.IstManuell = true;
                    if (!zkSplitItemR.IstBetragManuell && erfassungZkItem.IstGesamtBetragManuell) zkSplitItemR.IstBetragManuell = true;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion

        /// <summary>
        /// Bereinigen
        /// </summary>
        public void Clear()
        {
            // Resets this helper's own state; a child does not touch the root's shared list or
            // semaphores, because those fields on a child are null.
            this._erfassungId = 0;
            if (this._zkReferenzen != null)
                this._zkReferenzen.Clear();
            if (this._zkReferenzenLoad != null)
                this._zkReferenzenLoad.Clear();
            // The snapshots are dropped entirely, so ZkReferenzenLoad and
            // ZkReferenzErfassungCollectionLoad are null afterwards.
            this._zkReferenzenLoad = null;

            if (this._zkReferenzErfassungCollection != null)
                this._zkReferenzErfassungCollection.Clear();
            if (this._zkReferenzErfassungCollectionLoad != null)
                this._zkReferenzErfassungCollectionLoad.Clear();
            this._zkReferenzErfassungCollectionLoad = null;

            if (this._errors != null)
                this._errors.Clear();

            // Unlinking the parent turns a child into an unlinked helper whose shared getters
            // return null; a root keeps its root flag.
            this._parentBelegReferenzenHelper = null;
            // The loaded documents are removed from the list here without being disposed.
            if (this._zkReferenzBelege != null)
                this._zkReferenzBelege.Clear();

            if (this._belegSemaphoreCollection != null)
            {
                // The semaphores are released and the collection is emptied but kept for reuse.
                foreach (var s in this._belegSemaphoreCollection) s.Release();
                this._belegSemaphoreCollection.Clear();
            }
        }

        /// <summary>
        /// Stellt den berechneten Gesamtbetrag der Zusatzkosten (Wert, den bei der Erfassung des Belegs bei der Positionsaufteilung eingegeben wurde)
        /// für den Referenz-Beleg und die zugehörigen Positionen (wenn vorhanden) zurück
        /// </summary>
        /// <param name="mandantId"></param>
        /// <param name="zk"></param>
        /// <param name="kostenart"></param>
        /// <param name="zkId"></param>
        /// <param name="refBeleg"></param>
        /// <returns></returns>
        public static decimal GetZusatzkostenGesamtbetrag
            (short mandantId, ZusatzkostenReferenzErfassungCollection zk, string kostenart, int zkId, Beleg refBeleg)
        {
            // Sums the shares of all captured items with this cost type and id whose target lies
            // in the given document, over entries of the same type and document; with no match the
            // result is 0.
            if (zk == null) throw new ArgumentNullException("zk");

            var zkRefZielBeleg = new ZusatzkostenReferenz(mandantId, refBeleg);

            var sum = zk
                .Where(r => r.ReferenzTyp == zkRefZielBeleg.ReferenzTyp && r.ReferenzBelId == zkRefZielBeleg.ReferenzBelId)
                .SelectMany(erfItem =>
                {
                    return erfItem.Zusatzkosten.Where(z => z.Kostenart == kostenart && z.ZkId == zkId
                        && z.ZusatzkostenReferenzZiel != null && z.ZusatzkostenReferenzZiel.EqualsBelegReferenz(zkRefZielBeleg));
                },
                (erfItem, erfZkItem) => erfZkItem.GesamtBetrag)
                .Sum();

            return sum;
        }

        /// <summary>
        /// Referenz-Belege sperren
        /// </summary>
        /// <param name="man"></param>
        /// <param name="zk"></param>
        /// <returns></returns>
        public bool LockReferenzBelege(Mandant man, ZusatzkostenReferenzErfassungCollection zk)
        {
            // Tries to lock every referenced document and collects the failures. A single
            // exception with all messages follows at the end; locks taken before a failure stay
            // held in the collection.
            if (zk == null) throw new ArgumentNullException("zk");

            try
            {
                var errors = new ApplicationStateInfo();

                IList<int> rbIdsEk = GetReferenzBelegIdList(zk, Erfassungsart.EK, true);
                IList<int> rbIdsVk = GetReferenzBelegIdList(zk, Erfassungsart.VK, true);

                if (rbIdsEk.Any())
                {
                    foreach (var rb in rbIdsEk)
                    {
                        string msg;
                        if (!LockBeleg(man, rb, Erfassungsart.EK, out msg))
                        {
                            TraceLog.LogVerbose(msg);
                            errors.AppendError(25020, msg);
                        }
                    }
                }

                if (rbIdsVk.Any())
                {
                    foreach (var rb in rbIdsVk)
                    {
                        string msg;
                        if (!LockBeleg(man, rb, Erfassungsart.VK, out msg))
                        {
                            TraceLog.LogVerbose(msg);
                            errors.AppendError(25020, msg);
                        }
                    }
                }

                if (errors.NumberOfErrors > 0)
                {
                    throw new OfficeLineException(25020, string.Format(Resources.Err_Referenzbelege_sperren_fehlgeschlagen_X0, errors.GetDescriptionSummary()));
                }

                // The method returns true or throws; it never returns false.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// Zusatzkostenreferenz (Quelle) mit Dictionaries füllen (ID, Typ, Text)
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="zkReferenz"></param>
        /// <param name="beleg"></param>
        public static void FillZusatzkostenReferenz(Mandant mandant, ZusatzkostenReferenz zkReferenz, Beleg beleg)
        {
            FillZusatzkostenReferenz(mandant, zkReferenz, beleg, null);
        }

        /// <summary>
        /// Zusatzkostenreferenz (Quelle) mit Dictionaries füllen (ID, Typ, Text)
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="zkReferenz"></param>
        /// <param name="pos"></param>
        public static void FillZusatzkostenReferenz(Mandant mandant, ZusatzkostenReferenz zkReferenz, BelegPosition pos)
        {
            // The position's parent document supplies type, id and document texts.
            FillZusatzkostenReferenz(mandant, zkReferenz, pos.Parent, pos);
        }

        /// <summary>
        /// Zusatzkostenreferenz (Quelle) mit Dictionaries füllen (ID, Typ, Text)
        /// </summary>
        /// <param name="mandant"></param>
        /// <param name="zkReferenz"></param>
        /// <param name="beleg"></param>
        /// <param name="pos"></param>
        private static void FillZusatzkostenReferenz(Mandant mandant, ZusatzkostenReferenz zkReferenz, Beleg beleg, BelegPosition pos)
        {
            // Both the reference and the document are required; the position is optional and
            // selects position-level fields.
            if (zkReferenz == null) throw new ArgumentNullException("zkReferenz");
            if (beleg == null) throw new ArgumentNullException("beleg");

            zkReferenz.Mandant = mandant.Id;
            zkReferenz.ReferenzTyp = (beleg.Erfassungsart == Erfassungsart.EK) ? "EK" : "VK";
            zkReferenz.ReferenzBelId = beleg.GetHandleOrHandleNew();
            // The effect value comes from the document type's user property
            // USER_ZusatzkostenWirkung and is converted to a 16-bit integer.
            zkReferenz.ReferenzWirkung = ConversionHelper.ToInt16(beleg.Belegart.UserProperties(mandant)["USER_ZusatzkostenWirkung"].Value);

            const string posStringFormat = "Pos.$1: $2 $3 ($4)"; // {0}: {1} {2} ({3})

            string refPosText;
            if (pos == null)
            {
                // Without a position the reference stays at header level with position id 0 and an
                // empty position text.
                zkReferenz.ReferenzBelPosId = 0;
                refPosText = "";
            }
            else
            {
                zkReferenz.ReferenzBelPosId = pos.GetHandleOrHandleNew();
                // Format: Pos.1: 100001 Artikel 1 Kleingehäuse (HMI) (2)
                refPosText = posStringFormat;
                refPosText = refPosText.CustomReplace(pos.Positionsnummer, "$1");
                refPosText = refPosText.CustomReplace(pos.Artikelnummer, "$2");
                refPosText = refPosText.CustomReplace(pos.Bezeichnung1, "$3");
                refPosText = refPosText.CustomReplace(pos.Menge.ToString(System.Globalization.CultureInfo.CurrentCulture), "$4");
            }

            zkReferenz.ReferenzBelegnummer = beleg.BelegnummerFormatiert;

            const string refStringFormat = "$1 $2, $3"; // {0} {1}, ({2})

            // The reference text combines the document description, the formatted document number
            // and the position text in the template's order.
            string zkRef = refStringFormat;
            zkRef = zkRef.CustomReplace(beleg.Bezeichnung, "$1");
            zkRef = zkRef.CustomReplace(beleg.BelegnummerFormatiert, "$2");
            zkRef = zkRef.CustomReplace(refPosText, "$3");

            zkReferenz.ReferenzText = zkRef;
        }

        /// <summary>
        /// Liste mit Einträgen der Referenz-Zusatzkosten für die übergebene Zielreferenz (Kundenbeleg-Referenz) ermittlen
        /// </summary>
        /// <param name="zk"></param>
        /// <param name="zkReferenz"></param>
        /// <returns></returns>
        public static ZusatzkostenReferenzErfassungCollection GetZusatzkostenReferenzErfassungCollectionByZielReferenz(ZusatzkostenReferenzErfassungCollection zk, ZusatzkostenReferenz zkReferenz)
        {
            var list = new ZusatzkostenReferenzErfassungCollection();

            // Exact comparison via EqualsReferenz, so a header reference does not match entries
            // that target one of its positions.
            list.AddRange(zk.Where(p => p.Zusatzkosten != null && p.Zusatzkosten.Any(zkItem => zkItem.ZusatzkostenReferenzZiel != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzZiel, zkReferenz))));

            return list;
        }

        /// <summary>
        /// Liste mit Einträgen der Referenz-Zusatzkosten für die übergebene Zielreferenz (Kundenbeleg-Referenz) ermittlen
        /// </summary>
        /// <param name="zk"></param>
        /// <param name="zkReferenz"></param>
        /// <returns></returns>
        public static ZusatzkostenReferenzErfassungCollection GetZusatzkostenReferenzErfassungCollectionByZielReferenzBeleg(ZusatzkostenReferenzErfassungCollection zk, ZusatzkostenReferenz zkReferenz)
        {
            var list = new ZusatzkostenReferenzErfassungCollection();

            // Document-level comparison via EqualsBelegReferenz, so entries that target the header
            // or any position of the same document match.
            list.AddRange(zk.Where(p => p.Zusatzkosten != null && p.Zusatzkosten.Any(zkItem => zkItem.ZusatzkostenReferenzZiel != null && ZusatzkostenReferenz.EqualsBelegReferenz(zkItem.ZusatzkostenReferenzZiel, zkReferenz))));

            return list;
        }

        /// <summary>
        /// Liste mit Einträgen der Erfassungsreferenzen für die übergebene Quellreferenz (Einkaufsbeleg-Referenz) ermittlen
        /// </summary>
        /// <param name="zk"></param>
        /// <param name="zkReferenz"></param>
        /// <returns></returns>
        public static ZusatzkostenReferenzErfassungCollection GetZusatzkostenReferenzErfassungCollectionByQuellReferenz(ZusatzkostenReferenzErfassungCollection zk, ZusatzkostenReferenz zkReferenz)
        {
            var list = new ZusatzkostenReferenzErfassungCollection();

            // Filters by source reference with exact comparison; used by AddZusatzkostenToBeleg
            // before narrowing to the target document.
            list.AddRange(zk.Where(p => p.Zusatzkosten != null && p.Zusatzkosten.Any(zkItem => zkItem.ZusatzkostenReferenzQuelle != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzQuelle, zkReferenz))));

            return list;
        }

        /// <summary>
        /// Liste mit Einträgen der Erfassungsreferenzen für die übergebene Quell- und Zielreferenzen ermittlen
        /// </summary>
        /// <param name="zk"></param>
        /// <param name="zkReferenzQuelle"></param>
        /// <param name="zkReferenzZiel"></param>
        /// <returns></returns>
        public static ZusatzkostenReferenzErfassungCollection GetZusatzkostenReferenzErfassungCollectionByQuellUndZielReferenz(ZusatzkostenReferenzErfassungCollection zk, ZusatzkostenReferenz zkReferenzQuelle, ZusatzkostenReferenz zkReferenzZiel)
        {
            var list = new ZusatzkostenReferenzErfassungCollection();

            // An entry matches when one of its items matches both the source and the target
            // exactly; source and target matches on different items do not count.
            list.AddRange(zk.Where(p => p.Zusatzkosten != null && p.Zusatzkosten.Any(zkItem => zkItem.ZusatzkostenReferenzQuelle != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzQuelle, zkReferenzQuelle)
                                                                                                && zkItem.ZusatzkostenReferenzZiel != null && ZusatzkostenReferenz.EqualsReferenz(zkItem.ZusatzkostenReferenzZiel, zkReferenzZiel))));
            return list;
        }

        /// <summary>
        /// Zusatzkosten des übergebene Belegs/Belegposition und der evtl. vorhandene Referenz-Beleg 
        /// für diesen Beleg/Belegposition in der Datenbank speichern.
        /// Sowie die Referenz-Belege kalkulieren
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="saveMode"></param>
        /// <param name="lockBeleg"></param>
        /// <param name="useOwnTransaction"></param>
        /// <param name="errors"></param>
        /// <returns></returns>
        public static bool SaveBelegZusatzkostenReferenzen(Mandant man, Beleg beleg, ZkEnum.SaveMode saveMode, bool lockBeleg, bool useOwnTransaction, ApplicationStateInfo errors)
        {
            // Document types without additional costs count as saved without touching the database
            // or the transaction.
            if (BasicFunctions.GetBelegartZusatzkostenModus(man, beleg.Belegart.Kennzeichen, beleg.Erfassungsart) == ZkEnum.ZusatzkostenBelegartModus.BelegartOhneZusatzkosten)
                return true;

            var traOwnt = false;

            // When the caller passes no error state, errors are collected locally, and the caller
            // sees only the return value.
            if (errors == null)
                errors = new ApplicationStateInfo();

            try
            {
                #region Transaktion
                // An own transaction is refused while a rollback is pending; traOwnt records that
                // the finally block must roll back unless the commit succeeds.
                if (useOwnTransaction)
                {
                    if (man.MainDevice.GenericConnection.PendingRollback)
                        throw new OfficeLineException(25020,
                            "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

                    man.MainDevice.GenericConnection.BeginTransaction();
                    traOwnt = true;
                }
                #endregion

                // Pass 1 locks the reference documents of the header helper and of every
                // article-position helper, and pass 2 writes the captured costs into them, so
                // every lock is attempted before any reference document is changed.
                for (short runCnt = 1; runCnt <= 2; runCnt++)
                {
                    #region Referenz-Belege sperren (ausführen bevor Beleg gespeichert wird)
                    if (BasicFunctions.BelegHatZusatzkostenBelegReferenzenHelper(beleg))
                    {
                        var refHelper = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(man, beleg);
                        if (refHelper.ZkReferenzErfassungCollection.Any())
                        {
                            if (runCnt == 1)
                            {
                                if (lockBeleg)
                                {
                                    try
                                    {
                                        refHelper.LockReferenzBelege(man, refHelper.ZkReferenzErfassungCollection);
                                    }
                                    catch (Exception ex)
                                    {
                                        // A lock failure is wrapped and thrown; the outer catch
                                        // returns false and the finally block rolls back an own
                                        // transaction.
                                        throw new OfficeLineException(25020, "Referenzbelege sperren fehlgeschlagen. " + ex.Message);
                                    }
                                }
                            }
                            else if (runCnt == 2)
                            {
                                var zkRefQuelle = new ZusatzkostenReferenz();
                                // The source reference for the header is built from the document
                                // itself, and for positions below from the position.
                                FillZusatzkostenReferenz(man, zkRefQuelle, beleg);
                                refHelper.InsertReferenzZusatzkosten(man, zkRefQuelle, refHelper.ZkReferenzErfassungCollection);
                            }
                        }
                    }

                    // Only article positions are checked for their own reference helpers.
                    foreach (BelegPosition posC in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                    {
                        if (BasicFunctions.PositionHatZusatzkostenBelegReferenzenHelper(posC))
                        {
                            var refHelper = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(man, posC);
                            if (refHelper.ZkReferenzErfassungCollection.Any())
                            {
                                if (runCnt == 1)
                                {
                                    if (lockBeleg)
                                    {
                                        try
                                        {
                                            refHelper.LockReferenzBelege(man, refHelper.ZkReferenzErfassungCollection);
                                        }
                                        catch (Exception ex)
                                        {
                                            throw new OfficeLineException(25020, "Referenzbelege sperren fehlgeschlagen. " + ex.Message);
                                        }
                                    }
                                }
                                else if (runCnt == 2)
                                {
                                    var zkRefQuelle = new ZusatzkostenReferenz();
                                    FillZusatzkostenReferenz(man, zkRefQuelle, posC);
                                    refHelper.InsertReferenzZusatzkosten(man, zkRefQuelle, refHelper.ZkReferenzErfassungCollection);
                                }
                            }
                        }
                    }
                    #endregion
                }

                if (BasicFunctions.BelegHatZusatzkostenBelegReferenzenHelper(beleg))
                {
                    TraceLog.LogVerbose("Referenz-Belege mit Zusatzkosten speichern...");

                    // The documents to save come from the header helper's ZkReferenzBelege, which
                    // is the root's list, so documents loaded through helpers linked to that root
                    // are included.
                    var refHelper = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(man, beleg);
                    if (refHelper.ZkReferenzBelege.Any())
                    {
                        for (int i = refHelper.ZkReferenzBelege.Count - 1; i >= 0; i += -1)
                        {
                            bool fehler = false;
                            var refBelegC = refHelper.ZkReferenzBelege[i];

                            // The save method comes from a configuration value read through the
                            // PropertyManager; unknown values throw NotSupportedException and
                            // abort the whole save.
                            var method = (ZkEnum.BelegzuordnungSpeichernMethoden)ConversionHelper.ToInt32(man.PropertyManager.GetValue(250204501));
                            var zkManBelC = BasicFunctions.GetZusatzkostenManager(man, refBelegC);
                            var zkColBelC = zkManBelC.GetBelegZusatzkosten(man, refBelegC);
                            if (method == ZkEnum.BelegzuordnungSpeichernMethoden.Standard)
                                TraceLog.LogVerbose($"Referenz-Beleg '{refBelegC.BelegnummerFormatiert}' mit {zkColBelC.Count} Zusatzkosten wird gespeichert.");
                            else
                                TraceLog.LogVerbose($"Zusatzkosten für Referenz-Beleg '{refBelegC.BelegnummerFormatiert}' mit {zkColBelC.Count} Zusatzkosten werden gespeichert.");

                            switch (method) {
                                case ZkEnum.BelegzuordnungSpeichernMethoden.Standard:
                                    if (!refBelegC.Save(false)) // false: don't lock/call new transaction; must be done by calling method!
                                    {
                                        fehler = true;
                                    }
                                    break;
                                // This path runs the before-save hook and then saves only the
                                // costs; errors from the hook are copied into the document's
                                // Errors so that they appear in the message below.
                                case ZkEnum.BelegzuordnungSpeichernMethoden.DoNotUseBelegSaveMethod:
                                    var errors2 = new ApplicationStateInfo();
                                    if (BelegZusatzkostenHelper.BelegBeforeSave(man, refBelegC, errors2)) {
                                        if (!BelegZusatzkostenHelper.BelegSaveZusatzkosten(man, refBelegC, saveMode)) {
                                            fehler = true;
                                        }
                                    } else {
                                        if (errors2.Any()) errors2.CopyTo(refBelegC.Errors);
                                        fehler = true;
                                    }
                                    break;
                                default:
                                    throw new NotSupportedException($"Speicher-Methode '{method}' nicht unterstützt.");
                            }

                            // A failed document is recorded as an error, and the loop goes on with
                            // the remaining documents; the method returns false afterwards.
                            if (fehler)
                            {
                                var msgC = $"Belegzuordnung für Referenz-Beleg '{refBelegC.BelegnummerFormatiert}' speichern fehlgeschlagen. {refBelegC.Errors.GetDescriptionSummary()}";
                                errors.AppendError(25020, msgC);
                                TraceLog.LogError(msgC);
                            }
                        }

                        // Batch cost prices are recalculated for purchase documents only, after
                        // every document has been saved.
                        TraceLog.LogVerbose("Chargenkosten für Referenz-Belege (Einkauf) mit Zusatzkosten neu kalkulieren...");
                        foreach (var itm in refHelper.ZkReferenzBelege)
                        {
                            if (itm.Erfassungsart == Erfassungsart.EK)
                                ChargenKostenFactory.ChargenKostenRecalculateBelegChargenpreisEinkauf(man, itm.GetHandleOrHandleNew());
                        }

                        // The documents are removed from the shared list here without being
                        // disposed.
                        for (int i = refHelper.ZkReferenzBelege.Count -1; i >= 0; i += -1)
                        {
                            Beleg refBelegC = refHelper.ZkReferenzBelege[i];
                            bool remRes = refHelper.ZkReferenzBelege.Remove(refBelegC);
                        }
                    }
                }

                // Locks are released only when this call took them.
                if (lockBeleg)
                {
                    if (BasicFunctions.BelegHatZusatzkostenBelegReferenzenHelper(beleg))
                    {
                        var refHelper = BasicFunctions.GetZusatzkostenBelegReferenzenHelper(man, beleg);
                        if (refHelper.BelegSemaphoreCollection.Any())
                            refHelper.ReleaseBelegLocks();
                    }
                }

                // Returning false here leaves an own transaction uncommitted, so the finally block
                // rolls it back.
                if (errors.NumberOfErrors > 0)
                    return false;

                #region Transaktion ausführen (commit)
                if (useOwnTransaction && traOwnt)
                {
                    if (man.MainDevice.GenericConnection.PendingRollback)
                        throw new OfficeLineException(25020,
                    "Für die Transaktion kann kein Committed ausgeführt werden, da ein Rollback ausstehend ist. (PendingRollback)");

                    // Resetting traOwnt after the commit stops the finally block from rolling
                    // back.
                    man.MainDevice.GenericConnection.CommitTransaction();
                    traOwnt = false;
                }
                #endregion

                return true;
            }
            catch (Exception ex)
            {
                // Every exception is logged and added to errors; the method returns false instead
                // of throwing.
                TraceLog.LogException(ex);
                errors.AppendException(ex);
                return false;
            }
            #region Transaktion zurückrollen
            finally
            {
                // Rolls back whenever an own transaction is still open, which covers exceptions
                // and the early false return.
                if (useOwnTransaction && traOwnt)
                    man.MainDevice.GenericConnection.RollbackTransaction();
            }
            #endregion
        }

        private static IList<int> GetReferenzBelegIdList(ZusatzkostenReferenzErfassungCollection zk, Erfassungsart erfassungsart, bool mitZusatzkosten)
        {
            var referenzTyp = (erfassungsart == Erfassungsart.EK) ? "EK" : "VK";
            // Returns distinct positive document ids of the given type; with mitZusatzkosten,
            // entries without captured costs are left out. For example VK entries for ids 12, 12
            // and 0 give the list 12.
            return zk.Where(
                refItem => refItem.ReferenzTyp == referenzTyp && refItem.ReferenzBelId > 0
                    && (!mitZusatzkosten || refItem.Zusatzkosten.Any())
                )
                .Select(refItem2 => refItem2.ReferenzBelId).Distinct().ToList();
        }

        private static void ErsetzeRechnungskostenart(ZusatzkostenCollection zk, string kostenart)
        {
            // Selects items whose cost type has an undetermined assignment, whose invoice cost
            // type equals the given one and whose total is not zero.
            var zkItmR = zk.Where(c => c.ZusatzkostenArt.Zuordnungsart == ZkEnum.ZusatzkostenZuordnungsarten.Unbestimmt
                && c.ZusatzkostenArt.Rechnungskostenart == kostenart
                && c.GesamtBetragEw != decimal.Zero).ToList();
            if (!zkItmR.Any()) return;
            zkItmR.ForEach(zkItem =>
                {
                    TraceLog.LogVerbose($"Kalkulatorische Kostenart '{zkItem.Kostenart}' (Rechnungskostenart '{zkItem.ZusatzkostenArt.Rechnungskostenart}'): Gesamtbetrag '{zkItem.GesamtBetragEw}' wird auf 0 gesetzt.");
                    // Such items are set to zero and flagged as manual, so a later automatic
                    // allocation does not recompute their total.
                    zkItem.GesamtBetragEw = decimal.Zero;
                    zkItem.IstGesamtBetragManuell = true;
                    zkItem.IstManuell = true;
                }
            );
        }

        /// <summary>
        /// Method to be called before serialisation of belegRefHelper
        /// Ensures that at this point no references are open in non-serializable objects
        /// </summary>
        public void PrepareForSerialisierung()
        {
            try
            {
                // Closes every loaded document, which disposes it, removes it and releases its
                // lock; the loop runs backwards because CloseReferenzBeleg removes entries from
                // the same list.
                if (this.ZkReferenzBelege != null && this.ZkReferenzBelege.Any())
                {
                    for (int i = this.ZkReferenzBelege.Count - 1; i >= 0; i += -1)
                    {
                        Beleg bC = this.ZkReferenzBelege[i];
                        bool remRes = this.CloseReferenzBeleg(bC.Handle, bC.Erfassungsart);
                    }
                }
                // Releases any locks still held, for documents that were locked but never loaded.
                if (this.BelegSemaphoreCollection != null && this.BelegSemaphoreCollection.Any())
                {
                    this.ReleaseBelegLocks();
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #region IDisposable-Member
        /// <summary>
        /// Flag: Wurde Dispose bereits aufgerufen?
        /// </summary>
        private bool _disposed = false;

        /// <summary>
        /// Freigeben
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // A second call does nothing. The flag is set even when disposing is false, in which
            // case no field is touched.
            if (!this._disposed)
            {
                if (disposing)
                {
                    #region disposing-Teil
                    if (this._zkReferenzen != null)
                    {
                        this._zkReferenzen.Dispose();
                        this._zkReferenzen = null;
                    }

                    if (this._zkReferenzenLoad != null)
                    {
                        this._zkReferenzenLoad.Dispose();
                        this._zkReferenzenLoad = null;
                    }

                    if (this._zkReferenzErfassungCollection != null)
                    {
                        this._zkReferenzErfassungCollection.Dispose();
                        this._zkReferenzErfassungCollection = null;
                    }

                    if (this._zkReferenzErfassungCollectionLoad != null)
                    {
                        this._zkReferenzErfassungCollectionLoad.Dispose();
                        this._zkReferenzErfassungCollectionLoad = null;
                    }

                    // The parent is only unlinked, not disposed, because the root's state belongs
                    // to the root.
                    if (this._parentBelegReferenzenHelper != null)
                        this._parentBelegReferenzenHelper = null;

                    if (this._errors != null)
                    {
                        this._errors.Clear();
                        this._errors = null;
                    }

                    if (this._belegSemaphoreCollection != null)
                    {
                        // Semaphores owned by this helper are released before the collection is
                        // disposed.
                        foreach (var s in this._belegSemaphoreCollection) s.Release();
                        this._belegSemaphoreCollection.Clear();
                        this._belegSemaphoreCollection.Dispose();
                        this._belegSemaphoreCollection = null;
                    }

                    if (this._zkReferenzBelege != null)
                    {
                        // The loaded documents are removed from the list here, but the documents
                        // themselves are not disposed.
                        this._zkReferenzBelege.Clear();
                        this._zkReferenzBelege = null;
                    }

                    if (this._properties != null)
                    {
                        this._properties.Clear();
                        this._properties = null;
                    }
                    #endregion
                }
            }
            this._disposed = true;
        }

        //Finalizer wird nicht benötigt, da keine unmanaged-Ressourcen benutzt/gekapselt werden!
        /// <summary>
        /// Objekt freigeben
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
