/*
 * Finds, creates, re-prices, re-distributes, prunes and validates the additional-cost items
 * (ZusatzkostenItem) of a document (Beleg) and of its article positions. Every item carries split
 * entries that hold each position's share. The instance methods share one cached BelegCalculator
 * in _belegCalculator, which supplies cost types, account-article entries, price lists, vendor
 * zones and framework contracts. Before use they rebuild it whenever BelegCalculatorGueltig
 * reports it as not valid for the given document; the static overloads take the calculator as an
 * argument instead. Item creation funnels through AddBelegZusatzkostenart and AddInternMain, and
 * prices are set by RefreshEinzelpreis according to the cost type's price-finding mode. Exceptions
 * are logged through TraceLog and then rethrown unchanged.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using Renlarex.OfficeLine.Wawi.Tools;
using Renlarex.Shared.Core;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using belnetor.Sage100.Integration.Logging;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    /// <summary>
    /// Holds a cached BelegCalculator plus lazily created error info and parameter bag between
    /// calls; Dispose clears and releases all three.
    /// </summary>
    public class ZusatzkostenManager : IDisposable
    {
        #region Var.

        /// <summary>
        /// Backing field for Errors; created on first read and cleared by Dispose.
        /// </summary>
        ApplicationStateInfo _errors;
        /// <summary>
        /// Backing field for Properties; created on first read and cleared by Dispose.
        /// </summary>
        ParameterBag _properties;

        /// <summary>
        /// Calculator cache shared by the instance methods; it stays null until a method builds it
        /// or a caller assigns it through the BelegCalculator property, and it is replaced whenever
        /// BelegCalculatorGueltig returns false for the document being processed.
        /// </summary>
        private BelegCalculator _belegCalculator;

        /// <summary>
        /// Set once Dispose(bool) has run, so a second Dispose call clears nothing again.
        /// </summary>
        private bool _disposed = false;

        #endregion

        #region Konstruktor.

        /// <summary>
        /// Builds nothing; the calculator is created on demand by the first method that finds no
        /// valid cached one.
        /// </summary>
        public ZusatzkostenManager()
        { }

        #endregion

        #region Properties.

        /// <summary>
        /// Lazily creates an ApplicationStateInfo on first read; assigning null makes the next read
        /// create a fresh empty one.
        /// </summary>
        public ApplicationStateInfo Errors
        {
            get { if (_errors == null) _errors = new ApplicationStateInfo(); return _errors; }
            set { _errors = value; }
        }

        /// <summary>
        /// Lazily creates a ParameterBag on first read; assigning null makes the next read create a
        /// fresh empty one.
        /// </summary>
        public ParameterBag Properties
        {
            get { if (_properties == null) _properties = new ParameterBag(); return _properties; }
            set { _properties = value; }
        }

        /// <summary>
        /// Exposes the cache without lazy creation, so reading it before any method has built a
        /// calculator yields null; an assigned calculator is still replaced by the next method that
        /// finds it not valid for its document.
        /// </summary>
        public BelegCalculator BelegCalculator
        {
            get { return _belegCalculator; }
            set { _belegCalculator = value; }
        }

        #endregion

        #region Public Methoden.

        /// <summary>
        /// Returns false when no calculator is cached, otherwise the cached calculator's own
        /// verdict for this document; callers read false as the signal to build a new
        /// BelegCalculator.
        /// </summary>
        public bool BelegCalculatorGueltig(Beleg beleg)
        {
            // A null document throws before the cache is examined, so the methods that call this
            // without their own null check also reject a null document here.
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            if (_belegCalculator == null) return false;

            if (!_belegCalculator.BelegCalculatorGueltig(beleg)) return false;

            return true;
        }

        /// <summary>
        /// Static variant for an explicitly passed calculator; unlike the instance version, a null
        /// calculator throws instead of yielding false.
        /// </summary>
        public static bool BelegCalculatorGueltig(BelegCalculator belegCalculator, Beleg beleg)
        {
            if (belegCalculator == null) throw new System.ArgumentNullException("belegCalculator");
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            if (!belegCalculator.BelegCalculatorGueltig(beleg)) return false;

            return true;
        }

        /// <summary>
        /// Null-checks the document and delegates to BasicFunctions; the client object man is
        /// passed through unchecked.
        /// </summary>
        public ZusatzkostenCollection GetBelegZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg)
        {
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            return BasicFunctions.GetBelegZusatzkosten(man, beleg);
            // Ende GetBelegZusatzkosten
        }

        /// <summary>
        /// Same delegation as GetBelegZusatzkosten, but for the reference collection of the
        /// document.
        /// </summary>
        public ZusatzkostenCollection GetBelegZusatzkostenReferenzen(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg)
        {
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            return BasicFunctions.GetBelegZusatzkostenReferenzen(man, beleg);
            // Ende GetBelegZusatzkostenReferenzen
        }

        /// <summary>
        /// Same delegation, for the loaded variant of the reference collection.
        /// </summary>
        public ZusatzkostenCollection GetBelegZusatzkostenReferenzenLoad(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg)
        {
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            return BasicFunctions.GetBelegZusatzkostenReferenzenLoad(man, beleg);
            // Ende GetBelegZusatzkostenReferenzenLoad
        }

        /// <summary>
        /// Fills both lists through the shared traversal and returns only the items that have at
        /// least one split on this position; the collected splits are dropped.
        /// </summary>
        public IList<ZusatzkostenItem> GetPositionZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos)
        {
            if (pos == null) throw new System.ArgumentNullException("pos");

            IList<ZusatzkostenItem> zkItems = new List<ZusatzkostenItem>();
            IList<ZusatzkostenSplitItem> zkSplitItems = new List<ZusatzkostenSplitItem>();

            GetPositionZusatzkostenItemsBase(man, pos, zkItems, zkSplitItems);

            return zkItems;
            // Ende GetPositionZusatzkosten
        }

        /// <summary>
        /// Same traversal as GetPositionZusatzkosten, but returns the matching split entries, so an
        /// item with two splits on this position contributes both.
        /// </summary>
        public IList<ZusatzkostenSplitItem> GetPositionZusatzkostenSplitItems(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos)
        {
            if (pos == null) throw new System.ArgumentNullException("pos");

            IList<ZusatzkostenItem> zkItems = new List<ZusatzkostenItem>();
            IList<ZusatzkostenSplitItem> zkSplitItems = new List<ZusatzkostenSplitItem>();

            GetPositionZusatzkostenItemsBase(man, pos, zkItems, zkSplitItems);

            return zkSplitItems;
            // Ende GetPositionZusatzkostenSplitItems
        }

        /// <summary>
        /// Like GetPositionZusatzkosten, but searches the document's reference collection.
        /// </summary>
        public IList<ZusatzkostenItem> GetPositionZusatzkostenReferenzen(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos)
        {
            if (pos == null) throw new System.ArgumentNullException("pos");

            IList<ZusatzkostenItem> zkItems = new List<ZusatzkostenItem>();
            IList<ZusatzkostenSplitItem> zkSplitItems = new List<ZusatzkostenSplitItem>();

            GetPositionZusatzkostenReferenzenItemsBase(man, pos, zkItems, zkSplitItems);

            return zkItems;
            // Ende GetPositionZusatzkostenReferenzen
        }

        /// <summary>
        /// Like GetPositionZusatzkostenReferenzen, but searches the loaded reference collection.
        /// </summary>
        public IList<ZusatzkostenItem> GetPositionZusatzkostenReferenzenLoad(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos)
        {
            if (pos == null) throw new System.ArgumentNullException("pos");

            IList<ZusatzkostenItem> zkItems = new List<ZusatzkostenItem>();
            IList<ZusatzkostenSplitItem> zkSplitItems = new List<ZusatzkostenSplitItem>();

            GetPositionZusatzkostenReferenzenLoadItemsBase(man, pos, zkItems, zkSplitItems);

            return zkItems;
        }

        /// <summary>
        /// Determines the automatic cost types that apply to the document and creates items for
        /// those not yet present, first per contract scope and then from each framework contract's
        /// own cost entries. Only the newly created items are returned. With addToBeleg false the
        /// items are built in a fresh, detached ZusatzkostenCollection, so the document's
        /// collection is left alone and every applicable type yields a new candidate;
        /// RefreshBelegAutoZusatzkosten relies on this. With refreshZusatzkosten true, or when the
        /// cache is not valid, a new BelegCalculator is built; otherwise the cached one only
        /// re-reads the positions' framework contracts.
        /// </summary>
        public IList<ZusatzkostenItem> InitBelegZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, bool addToBeleg, bool refreshZusatzkosten)
        {
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            // Verbose trace naming the current method, obtained through reflection.
            TraceLog.LogVerbose("Zusatzkosten zum Beleg aus Stammdaten ermitteln... (" + System.Reflection.MethodBase.GetCurrentMethod().Name + ")");

            // Collects each created item once; the count logged at the end is the size of this
            // list, not of the collection.
            IList<ZusatzkostenItem> zkReturn = new List<ZusatzkostenItem>();

            ZusatzkostenCollection zusatzkosten;

            // Everything inside is logged through TraceLog on failure and rethrown with its
            // original stack.
            try
            {
                // Zusatzkostenberechnung holen
                if (refreshZusatzkosten || !BelegCalculatorGueltig(beleg))
                    _belegCalculator = new BelegCalculator(man, beleg);
                else
                    _belegCalculator.ReadPositionenRahmenvertraege(man, beleg);

                // Liste der Zusatzkosten holen
                if (addToBeleg)
                    zusatzkosten = GetBelegZusatzkosten(man, beleg);
                else
                    zusatzkosten = new ZusatzkostenCollection();

                // Alle gültigen rav-ids holen
                IList<int> rahmenvertragIds = new List<int>();

                // Aufschlag ohne Rahmenvertrag
                rahmenvertragIds.Add(0);

                // Id 0 is added first and stands for cost items without a framework contract; then
                // every contract key from the calculator follows. Example: contracts 17 and 42
                // give the list [0, 17, 42], so each automatic cost type is checked three times.
                foreach (KeyValuePair<int, RahmenvertragItem> p in BelegCalculator.RahmenvertraegeList)
                    rahmenvertragIds.Add(p.Key);

                // Pro RAV alle automatischen Zusatzkostenarten hinzufügen
                for (int ctr = 0; ctr <= (rahmenvertragIds.Count - 1); ctr++)
                {
                    // Each contract scope is combined with every cost type in the calculator's
                    // ZkArtenList.
                    int ravId = rahmenvertragIds[ctr];
                    // Only cost types whose assignment mode is Automatisch go further; all others
                    // are skipped by the continue below.
                    foreach (ZusatzkostenArtItem zkArt in BelegCalculator.ZkArtenList.Values)
                    {
                        // Reset for each pair of contract id and cost type, so an item found in
                        // one scope does not block another scope.
                        bool vorhandeneZkVorhanden = false;

                        // Non-automatic types are never created here; they only come from explicit
                        // calls such as AddBelegZusatzkostenItem.
                        if (zkArt.Zuordnungsart != ZkEnum.ZusatzkostenZuordnungsarten.Automatisch)
                            continue;

                        // Prüfen ob es schon Zusatzkosten gibt
                        if (ravId == 0)
                        {
                            // Aufschlag ohne RAV
                            if (zusatzkosten.Where(p => p.Kostenart == zkArt.Kostenart && !p.MitRahmenvertrag).Any())
                            {
                                // After the cheap Kostenart pre-check, only items without manual
                                // total or manual unit price, without contract and matching zkArt
                                // through Equals count as already present. An existing manually
                                // priced item of the same type therefore does not block, and a new
                                // automatic item is added next to it.
                                Dictionary<string, ZusatzkostenItem> vorhandeneZk = zusatzkosten.Where(p => !p.IstGesamtBetragManuell && !p.IstEinzelpreisManuell && !p.MitRahmenvertrag && p.Equals(zkArt)).ToDictionary(x => x.CollectionKey, x => x);
                                // Any such automatic item in this scope means the type is already
                                // covered.
                                if (vorhandeneZk.Any())
                                    vorhandeneZkVorhanden = true;
                            }
                        }
                        else
                        {
                            // Aufschlag aus RAV
                            if (zusatzkosten.Where(p => p.Kostenart == zkArt.Kostenart && p.MitRahmenvertrag).Any())
                            {
                                // Same test for a contract scope, additionally requiring that the
                                // item's contract id list contains the current id; an item bound
                                // to contract 17 does not cover contract 42.
                                var vorhandeneZk = zusatzkosten.Where(p => !p.IstGesamtBetragManuell && !p.IstEinzelpreisManuell && p.MitRahmenvertrag && p.GetRahmenvertragIdList().Contains(ravId) && p.Equals(zkArt)).ToDictionary(x => x.CollectionKey, x => x);
                                // Any such automatic item bound to this contract means the type is
                                // already covered.
                                if (vorhandeneZk.Any())
                                    vorhandeneZkVorhanden = true;
                            }
                        }

                        // Only uncovered types reach AddBelegKostenart, which decides by
                        // price-finding mode whether master data supports the type at all.
                        if (!vorhandeneZkVorhanden)
                        {
                            // The single-entry list limits the new item's splits and price lookup
                            // to positions of this one contract, or to positions without contract
                            // for id 0.
                            AddBelegKostenart(man, beleg, zusatzkosten, zkArt, new List<int>() { ravId }, zkReturn);
                        }
                    }                    
                }

                // Prüfen, ob es einen Rahmenvertrag mit Zusatzkosten gibt
                if (BelegCalculator.RahmenvertraegeList.Count > 0)
                {
                    // Second pass: the cost entries stored on each framework contract either
                    // update matching existing items or create new ones.
                    foreach(KeyValuePair<int, RahmenvertragItem> rav in BelegCalculator.RahmenvertraegeList)
                    {
                        // Dictionary values can be null; those contracts are skipped below.
                        RahmenvertragItem rahmenvertrag = rav.Value;
                        // Null contract entries are skipped instead of failing.
                        if (rahmenvertrag != null)
                            InitZusatzkostenFromRahmenvertrag(man, zusatzkosten, beleg, rahmenvertrag, zkReturn);
                    }
                }

                // Reports how many items this run created.
                TraceLog.LogVerbose(string.Format("Es wurden {0} Zusatzkostenarten aus den Stammdaten ermittelt.", zkReturn.Count));
                // Returns the created items; when addToBeleg is false they belong to the detached
                // collection built above.
                return zkReturn;
            }
            catch (Exception ex)
            {
                // Logged before rethrowing so the failure is traced even if a caller swallows it.
                TraceLog.LogException(ex);
                // The bare throw keeps the original exception and stack trace.
                throw;
            }
            // Ende InitBelegZusatzkosten
        }

        /// <summary>
        /// Re-evaluates the automatic cost items for one article position; any other position type
        /// returns an empty list without touching the calculator or the collection. In the
        /// position's contract scope, each automatic item loses this position's split, gets it back
        /// when master data still applies and is re-priced. Items left with no split are removed,
        /// missing automatic cost types are then added, and finally the position's framework
        /// contract entries are applied. Returns the items that were re-split or created, each
        /// once.
        /// </summary>
        public IList<ZusatzkostenItem> InitPositionZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos)
        {
            if (pos == null) throw new System.ArgumentNullException("pos");

            // Verbose trace naming the current method, obtained through reflection.
            TraceLog.LogVerbose("Zusatzkosten zur Belegposition aus Stammdaten ermitteln... (" + System.Reflection.MethodBase.GetCurrentMethod().Name + ")");

            // Result list; stays empty for non-article positions.
            IList<ZusatzkostenItem> zkReturn = new List<ZusatzkostenItem>();

            // Aktuelle Positionen aus dem Beleg lesen
            switch (pos.Positionstyp)
            {
                // Only article positions carry cost splits in this class.
                case Positionstyp.Artikel:

                    // Records every item from which this position's split was taken, so items that
                    // end up with no split at all can be deleted afterwards.
                    IList<ZusatzkostenItem> zkSplitEntfernt = new List<ZusatzkostenItem>();

                    // Failures are logged through TraceLog and rethrown.
                    try
                    {
                        // Zusatzkostenberechnung holen
                        if (!BelegCalculatorGueltig(pos.Parent))
                            _belegCalculator = new BelegCalculator(man, pos.Parent);

                        // Holds the document's live collection, fetched below; the same object
                        // later receives newly created items.
                        ZusatzkostenCollection zusatzkosten;                    
                        // Rahmenvertrag-Id der Position holen
                        int ravId = BasicFunctions.GetPositionRahmenvertragId(pos);
                        // The parent document's collection, not a copy, so split removals and
                        // additions below change the document directly.
                        zusatzkosten = GetBelegZusatzkosten(man, pos.Parent);

                        // Positionen Zusatzkosten mit Rahmenvertrag ({ravId})
                        IList<ZusatzkostenItem> zusatzkostenPos = zusatzkosten.ToList();
                        // Scope filter: a position under contract 17 sees only contract items
                        // whose id list contains 17; a position without contract (id 0 or less)
                        // sees only items without contract.
                        if (ravId > 0)
                            zusatzkostenPos = zusatzkostenPos.Where(x => x.MitRahmenvertrag && x.GetRahmenvertragIdList().Contains(ravId)).ToList();
                        else
                            zusatzkostenPos = zusatzkostenPos.Where(x => !x.MitRahmenvertrag).ToList();

                        // Bestehenden Zusatzkostensplit der Position löschen und pro Zusatzkostenart den Preis neu ermitteln
                        foreach (ZusatzkostenItem zkItem in zusatzkostenPos)
                        {
                            // Only automatic items are reprocessed; items with any other
                            // assignment mode keep their split for this position unchanged.
                            switch (zkItem.ZusatzkostenArt.Zuordnungsart)
                            {
                                case ZkEnum.ZusatzkostenZuordnungsarten.Automatisch:
                                    break;
                                default:
                                    continue;
                            }

                            // Splits are matched by the position key from
                            // BasicFunctions.GetBelegPositionKey; only the first match is removed
                            // below.
                            var zkSplitItem = zkItem.ZusatzkostenSplit.Where(x => string.Equals(x.ParentPosInfo.PosKeyGuid, BasicFunctions.GetBelegPositionKey(pos))).ToList();
                            if (zkSplitItem.Any())
                            {
                                // The split is removed before the price-finding check, so it stays
                                // removed when the check finds no matching master data.
                                zkItem.ZusatzkostenSplit.Remove(zkSplitItem[0]);
                                // An item is recorded once even when reached again.
                                if (!zkSplitEntfernt.Contains(zkItem))
                                    zkSplitEntfernt.Add(zkItem);
                            }

                            // Whether the split comes back depends on the price-finding mode;
                            // unknown modes throw NotSupportedException.
                            switch (zkItem.ZusatzkostenArt.Preisfindung)
                            {
                                // Without price finding the same account-article test as NachKonto
                                // is applied.
                                case ZkEnum.ZusatzkostenPreisfindung.KeinePreisfindung:
                                // Account-based price finding requires a matching account-article
                                // entry.
                                case ZkEnum.ZusatzkostenPreisfindung.NachKonto:
                                    // An entry matches when it has the item's Kostenart, the
                                    // item's account id or account-article id, and either the
                                    // position's article number or "*"; an entry with "*"
                                    // therefore matches every article.
                                    var zk = BelegCalculator.ZkKontoArtikelList.Where(x => x.Value.Kostenart == zkItem.Kostenart && (x.Value.ZusatzkostenKontoId == zkItem.ZusatzkostenKontoId || x.Value.Id == zkItem.ZusatzkostenKontoArtikelId) && (x.Value.Artikelnummer == pos.Artikelnummer || x.Value.Artikelnummer == "*")).ToDictionary(p => p.Value.Id, p => p.Value);
                                    // With no matching entry the split stays removed and the item
                                    // may be deleted below.
                                    if (zk.Any())
                                    {
                                        // The split is added back and the whole item is re-priced
                                        // against the parent document; false keeps a manually set
                                        // unit price.
                                        zkItem.ZusatzkostenSplit.AddSplitItem(man, pos);
                                        // Re-pricing happens after the split is re-added, so the
                                        // new share is included in the distribution.
                                        RefreshEinzelpreis(man, pos.Parent, zkItem, false);
                                        // Each item appears at most once in the result.
                                        if (!zkReturn.Contains(zkItem))
                                            zkReturn.Add(zkItem);
                                    }
                                    // Leaves the price-finding switch for this item.
                                    break;
                                // Shipping-based items always take the position back, without a
                                // master-data check.
                                case ZkEnum.ZusatzkostenPreisfindung.NachVersandartLieferbedingung:
                                    // Re-adds the position's split unconditionally for
                                    // shipping-based price finding.
                                    zkItem.ZusatzkostenSplit.AddSplitItem(man, pos);
                                    // Re-prices the whole item; a manually set unit price is kept.
                                    RefreshEinzelpreis(man, pos.Parent, zkItem, false);
                                    if (!zkReturn.Contains(zkItem))
                                        zkReturn.Add(zkItem);
                                    // Leaves the price-finding switch for this item.
                                    break;
                                default:
                                    // Any other price-finding value aborts the whole run; the
                                    // exception is logged and rethrown by the catch below.
                                    throw new NotSupportedException(string.Format(Resources.errPreisfindungX0nichtUnterstuetzt, zkItem.ZusatzkostenArt.Preisfindung));
                            }
                        }

                        // Zusatzkostenarten, die nicht zugeordnet wurden, müssen aus der Liste gelöscht werden
                        if (zkSplitEntfernt.Any(x => !x.ZusatzkostenSplit.Any()))
                        {
                            // Only reached when some touched item ended with no split; the
                            // document's collection is fetched again and those items are removed
                            // by key when still present.
                            ZusatzkostenCollection zusatzkostenBeleg = GetBelegZusatzkosten(man, pos.Parent);

                            // Count zero here means the last split of the item was the one removed
                            // above and it was not re-added.
                            foreach (ZusatzkostenItem zkItem in zkSplitEntfernt.Where(x => x.ZusatzkostenSplit.Count == 0))
                            {
                                // The key check avoids removing an item that is no longer in the
                                // collection.
                                if (zusatzkostenBeleg.Contains(zkItem.CollectionKey))
                                    zusatzkostenBeleg.RemoveByKey(zkItem.CollectionKey);
                            }
                        }

                        // Prüfen, ob es fehlende Kostenarten für die Position gibt?!
                        bool checkZkPositionsart = true;
                        // The flag is set to true right above, so this block always runs.
                        if (checkZkPositionsart)
                        {
                            // Alle Kostenartem der Position
                            IList<ZusatzkostenItem> zusatzkostenPosAll = GetBelegZusatzkosten(man, pos.Parent).ToList();
                            if (ravId > 0)
                                zusatzkostenPosAll = zusatzkostenPosAll.Where(x => x.MitRahmenvertrag && x.GetRahmenvertragIdList().Contains(ravId)).ToList();
                            else
                                zusatzkostenPosAll = zusatzkostenPosAll.Where(x => !x.MitRahmenvertrag).ToList();

                            // Prüfen welche Kostenarten aus Kalkulation fehlen
                            IList<string> kostenartKeysNotExist = BelegCalculator.ZkArtenList.Keys.Except(zusatzkostenPosAll.Select(z => z.Kostenart)).ToList();
                            // Keeps the calculator's cost types whose Kostenart is among the keys
                            // missing from this scope, ordered and keyed by Kostenart. Example:
                            // the calculator knows types A and B, the scope already has an item
                            // for A, so only B is considered.
                            IDictionary<string, ZusatzkostenArtItem> zkArtItems = BelegCalculator.ZkArtenList.OrderBy(entry => entry.Value.Kostenart).Where(entry => kostenartKeysNotExist.Contains(entry.Value.Kostenart)).ToDictionary(p => p.Value.Kostenart, p => p.Value);

                            foreach (ZusatzkostenArtItem zkArt in zkArtItems.Values)
                            {
                                // Reset for each missing cost type.
                                bool zkArtNeu = false;

                                // Non-automatic types are never added for a position.
                                if (zkArt.Zuordnungsart != ZkEnum.ZusatzkostenZuordnungsarten.Automatisch)
                                    continue;

                                // The applicability test mirrors AddBelegKostenart, except that
                                // account-article entries are matched against this position's
                                // article number only.
                                switch (zkArt.Preisfindung)
                                {
                                    // Without price finding the account-article test below is used
                                    // as well.
                                    case ZkEnum.ZusatzkostenPreisfindung.KeinePreisfindung:
                                    // Account-based price finding needs an account-article entry
                                    // of this type.
                                    case ZkEnum.ZusatzkostenPreisfindung.NachKonto:
                                        // An entry qualifies when it has the type's Kostenart and
                                        // an article number of "*" or equal to the position's
                                        // article.
                                        IDictionary<int, ZusatzkostenKontoArtikelItem> zkKontoArtikel = BelegCalculator.ZkKontoArtikelList.Where(x => x.Value.Kostenart == zkArt.Kostenart && (x.Value.Artikelnummer == "*" || x.Value.Artikelnummer == pos.Artikelnummer)).ToDictionary(p => p.Value.Id, p => p.Value);
                                        if (zkKontoArtikel.Any())
                                            zkArtNeu = true;
                                        // Leaves the applicability switch for this cost type.
                                        break;

                                    // Shipping-based types need no account-article entry.
                                    case ZkEnum.ZusatzkostenPreisfindung.NachVersandartLieferbedingung:
                                        // Preislisten oder Zonen des Kreditors vorhanden => hinzufügen
                                        if (BelegCalculator.GetBelegPreislisten(zkArt.Kostenart).Count > 0)
                                            zkArtNeu = true;
                                        else if (BelegCalculator.ZkKreditorAlleZonenList.Count > 0)
                                            zkArtNeu = true;
                                        // Leaves the applicability switch for this cost type.
                                        break;

                                    default:
                                        // Unknown price-finding values abort the run.
                                        throw new NotSupportedException(string.Format(Resources.errPreisfindungX0nichtUnterstuetzt, zkArt.Preisfindung));
                                }

                                // Only types that passed the test are created.
                                if (zkArtNeu)
                                {
                                    // New items go into the document's collection fetched earlier,
                                    // scoped to this position's single contract id; with
                                    // account-based price finding one item can be created per
                                    // matching account-article entry.
                                    var zkItemsNew = AddBelegZusatzkostenart(man, zkArt, zusatzkosten, pos.Parent, new List<int>() { ravId });
                                    foreach (ZusatzkostenItem zkItemNew in zkItemsNew)
                                    {
                                        // Each new item is added to the result once.
                                        if (!zkReturn.Contains(zkItemNew))
                                            zkReturn.Add(zkItemNew);
                                    }
                                }
                            }
                        }

                        // Prüfen, ob es einen Rahmenvertrag mit Zusatzkosten gibt
                        if (ravId > 0)
                        {
                            // Contracts not present in the calculator's list are skipped without
                            // loading them.
                            if (BelegCalculator.RahmenvertraegeList.ContainsKey(ravId))
                            {
                                // Looks up the cached contract of this position.
                                RahmenvertragItem rahmenvertrag = BelegCalculator.RahmenvertraegeList[ravId];
                                // A null dictionary entry is skipped.
                                if (rahmenvertrag != null)
                                    InitZusatzkostenFromRahmenvertrag(man, zusatzkosten, pos.Parent, rahmenvertrag, zkReturn);
                            }
                        }

                        // Reports how many items were re-split or created.
                        TraceLog.LogVerbose(string.Format("Es wurden {0} Zusatzkostenarten aus den Stammdaten ermittelt.", zkReturn.Count));
                        // Returns from inside the switch; the default branch handles all other
                        // position types.
                        return zkReturn;
                    }
                    catch (Exception ex)
                    {
                        // Logged before rethrowing.
                        TraceLog.LogException(ex);
                        // Rethrows the original exception.
                        throw;
                    }
                // Non-article positions return the empty list.
                default:
                    // Returns without touching the calculator or the collection.
                    return zkReturn;
            }
        }

        /// <summary>
        /// Brings the document's automatic cost items in line with master data. First, every item
        /// without manual total or unit price is re-priced. Then a detached candidate set is built
        /// with InitBelegZusatzkosten(addToBeleg false), automatic items whose type no longer
        /// appears among the candidates are removed, and candidate types missing from the document
        /// are added as clones. A null document throws ArgumentNullException from
        /// BelegCalculatorGueltig.
        /// </summary>
        public void RefreshBelegAutoZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg)
        {
            // Verbose trace naming the current method, obtained through reflection.
            TraceLog.LogVerbose("Automatische Zusatzkosten aktualisieren... (" + System.Reflection.MethodBase.GetCurrentMethod().Name + ")");

            // The cache is rebuilt when not valid before the document collection is fetched; the
            // automatic items are captured in a dictionary before any removal, so the loops below
            // never iterate the collection while it changes.
            try
            {
                // Bereits gecachten Calculator prüfen                
                if (!BelegCalculatorGueltig(beleg))
                    _belegCalculator = new BelegCalculator(man, beleg);

                // Zusatzkostenberechnung holen
                ZusatzkostenCollection zk = GetBelegZusatzkosten(man, beleg);

                // Zusatzkosten über Zusatzkostenart holen quasi kopieren
                IDictionary<string, ZusatzkostenItem> zk1 = zk.Where(p => !p.IstManuell && !p.IstGesamtBetragManuell && !p.IstEinzelpreisManuell).ToDictionary(x => x.CollectionKey, x => x);

                // Neuberechnen der Zusatzkosten über EW
                foreach (KeyValuePair<string, ZusatzkostenItem> k in zk1)
                {
                    // wurde der GesamtBetrag schon manuell geändert, nachdem Einzelpreis manuell zugewiesen wurde?
                    if (!k.Value.IstGesamtBetragManuell && !k.Value.IstEinzelpreisManuell)
                        RefreshEinzelpreis(man, beleg, k.Value, false);
                }
                // Ende Neuberechung der Zusatzkosten über EW

                // Neuermittlung der Zk aus dem Beleg
                IList<ZusatzkostenItem> zkInit = InitBelegZusatzkosten(man, beleg, false, false);

                // Berechnung der Zusatzkosten, die beim Einfügen nicht berechnet werden können (Z.B. über Anteilig) wenn Positionen vorhanden sind
                if (zkInit.Any())
                {
                    // Candidates with a non-zero total but at least one split of zero are
                    // recalculated with Calculate(zkItem, true). Example: total 30.00 split into
                    // 30.00 and 0.00 over two positions is distributed again.
                    foreach (ZusatzkostenItem zkItem in zkInit)
                    {
                        // Both conditions must hold; a candidate whose total is zero is left as it
                        // is.
                        if (zkItem.GesamtBetragEw != decimal.Zero && zkItem.ZusatzkostenSplit.Where(s => s.BetragEW == decimal.Zero).Any())
                            zkItem.KostenCalculator.Calculate(zkItem, true);
                    }
                }

                // Nicht mehr ermittelte Zusatzkosten entfernen
                IDictionary<string, ZusatzkostenItem> dictselZkRemove = zk1.Where(p => !p.Value.IstManuell && !zkInit.Any(q => q.Kostenart == p.Value.Kostenart)).ToDictionary(x => x.Value.CollectionKey, x => x.Value);
                // Nothing to remove when every automatic type is still among the candidates.
                if (dictselZkRemove.Any())
                {
                    // Removes from the document's collection by item object.
                    foreach (KeyValuePair<string, ZusatzkostenItem> p in dictselZkRemove)
                        zk.Remove(p.Value);
                }

                // Prüfen ob Zusatzkosten hinzugefügt werden müssen
                IDictionary<string, ZusatzkostenItem> dictZkAdd = zkInit.Where(p => p.Kostenart != "" && !zk.Any(q => q.Kostenart == p.Kostenart)).ToDictionary(x => x.CollectionKey, x => x);
                // Nothing to add when every candidate type is already present.
                if (dictZkAdd.Any())
                {                    
                    // Each qualifying candidate is handled once.
                    foreach (var p in dictZkAdd)
                    {
                        // A candidate whose total is zero is not added; for the others, Clone(zk)
                        // creates the item that is added to the document's collection, not the
                        // detached candidate itself.
                        if (p.Value.GesamtBetragEw != decimal.Zero)
                            zk.Add(p.Value.Clone(zk));
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende RefreshBelegAutoZusatzkosten
        }

        /// <summary>
        /// Instance entry point: builds a new cached calculator when the current one is not valid
        /// for the document and passes it to the static overload, which checks validity again.
        /// </summary>
        public void RefreshEinzelpreis(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, ZusatzkostenItem zkItem, bool refreshEinzelpreisManuell)
        {
            // The instance check also rejects a null document.
            if (!BelegCalculatorGueltig(beleg))
            {
                // The new calculator replaces the cache for all later calls on this instance.
                _belegCalculator = new BelegCalculator(man, beleg);
            }
            // The static overload does the actual price finding with the cached calculator.
            RefreshEinzelpreis(man, beleg, _belegCalculator, zkItem, refreshEinzelpreisManuell);
            // Ende RefreshEinzelpreis
        }

        /// <summary>
        /// Sets the unit price of one item and recalculates it. The passed calculator is reloaded
        /// for the document when not valid, and the allocation basis is always refreshed. A manual
        /// total is left alone unless refreshEinzelpreisManuell is true. Contract items take their
        /// values from their contracts; when any contract supplied data, the switch over the
        /// price-finding mode is skipped. Otherwise the mode decides how amount, percentage and
        /// price unit are set before the final Calculate.
        /// </summary>
        public static void RefreshEinzelpreis(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, BelegCalculator belegCalculator, ZusatzkostenItem zkItem, bool refreshEinzelpreisManuell)
        {
            // Unlike the instance overload, a missing calculator is an argument error here.
            if (belegCalculator == null) throw new System.ArgumentNullException("belegCalculator");
            // A null item throws before anything is reloaded.
            if (zkItem == null) throw new System.ArgumentNullException("zkItem");

            // Failures are logged and rethrown.
            try
            {
                // Änderung am Beleg seit letztem Laden? Dann neu laden..
                if (!BelegCalculatorGueltig(belegCalculator, beleg))
                {
                    // The passed calculator is reloaded in place rather than replaced, so the
                    // caller's object holds the document's current data afterwards.
                    belegCalculator.InitZusatzkosten(man, beleg);
                }

                // The allocation basis is refreshed before the manual-total exit, so even items
                // with a manual total get a current basis; the tiered lookup below compares
                // against this value.
                ZusatzkostenCalculator.RefreshUmlageBasis(man, beleg, zkItem);

                // Wenn GesamtBetrag manuell geändert wurde, Einzelpreis nicht neu ermitteln
                if (zkItem.IstGesamtBetragManuell && !refreshEinzelpreisManuell)
                    return;

                // Zusatzkostenart mit Rahmenvertrag?
                if (zkItem.MitRahmenvertrag)
                {
                    // True as soon as any of the item's contracts supplied cost data.
                    bool updated = false;
                    // Every contract id of the item is tried, so with several contracts carrying
                    // the same type the last one found sets the values.
                    foreach (int ravId in zkItem.GetRahmenvertragIdList())
                    {
                        // keine Meldung wenn Werte kopiert wurden, der Einzelpreis wird nachfolgend berechnet
                        if (CopyZusatzkostenFromRahmenvertrag(man, belegCalculator, ravId, zkItem, refreshEinzelpreisManuell))
                            updated = true;
                    }

                    // When a contract supplied values, the item is recalculated here and price
                    // finding by master data is skipped.
                    if (updated)
                    {
                        // Recalculates the item with the values taken from the contract.
                        zkItem.KostenCalculator.Calculate(zkItem);
                        return;
                    }
                }

                // Einzelpreis abhängig von der Preisfindung der Zusatzkostenart ermitteln
                switch (zkItem.ZusatzkostenArt.Preisfindung)
                {
                    // Without price finding the item is reset to amount 0, percentage 0 and price
                    // unit 1.
                    case ZkEnum.ZusatzkostenPreisfindung.KeinePreisfindung:
                        // Effectively "not manual, or refresh forced": a manual unit price with
                        // refreshEinzelpreisManuell false is left as it is.
                        if (!zkItem.IstEinzelpreisManuell || zkItem.IstEinzelpreisManuell & refreshEinzelpreisManuell)
                        {                            
                            // Clears amount, percentage and price unit to their neutral values.
                            zkItem.Betrag = 0;
                            zkItem.Prozentsatz = 0;
                            zkItem.Preiseinheit = 1;
                            // The manual flag is cleared when a forced refresh overwrote the
                            // manual price.
                            if (zkItem.IstEinzelpreisManuell) zkItem.IstEinzelpreisManuell = false;
                        }
                        break;

                    // Looks up the account-article entry recorded on the item by id; the
                    // dictionary is keyed by Kostenart, so at most one entry is used.
                    case ZkEnum.ZusatzkostenPreisfindung.NachKonto:

                        IDictionary<string, ZusatzkostenKontoArtikelItem> zkKontoArtikel = belegCalculator.ZkKontoArtikelList
                            .Where(x => x.Value.Kostenart == zkItem.Kostenart && x.Value.Id == zkItem.ZusatzkostenKontoArtikelId)
                            .ToDictionary(p => p.Value.Kostenart, p => p.Value);

                        // Without a matching entry the values are reset in the else branch.
                        if (zkKontoArtikel.Any())
                        {                            
                            // The loop breaks after its first entry.
                            foreach (ZusatzkostenKontoArtikelItem zkKontoArtikelItem in zkKontoArtikel.Values)
                            {
                                // A manual unit price is only replaced when the refresh is forced.
                                if (!zkItem.IstEinzelpreisManuell || zkItem.IstEinzelpreisManuell & refreshEinzelpreisManuell)
                                {
                                    // A non-zero amount wins over the percentage. Example: an
                                    // entry with Betrag 5 and Prozentsatz 3 gives amount 5 and
                                    // percentage 0.
                                    if (zkKontoArtikelItem.Betrag != decimal.Zero)
                                    {
                                        // The amount is only assigned when it differs.
                                        if (zkItem.Betrag != zkKontoArtikelItem.Betrag)
                                            zkItem.Betrag = zkKontoArtikelItem.Betrag;

                                        // The percentage is cleared when an amount applies.
                                        zkItem.Prozentsatz = 0;
                                        zkItem.Preiseinheit = 1;
                                    }
                                    else if (zkKontoArtikelItem.Prozentsatz != decimal.Zero)
                                    {
                                        // Without an amount, the entry's percentage applies and
                                        // the amount is cleared.
                                        zkItem.Betrag = 0;
                                        if (zkItem.Prozentsatz != zkKontoArtikelItem.Prozentsatz)
                                            zkItem.Prozentsatz = zkKontoArtikelItem.Prozentsatz;

                                        // The price unit is 1 in every account-based case.
                                        zkItem.Preiseinheit = 1;
                                    }
                                    else
                                    {
                                        // An entry with neither amount nor percentage gives
                                        // all-neutral values.
                                        zkItem.Betrag = 0;
                                        zkItem.Prozentsatz = 0;
                                        zkItem.Preiseinheit = 1;
                                    }

                                    // The manual flag is cleared once the entry's values are
                                    // applied.
                                    if (zkItem.IstEinzelpreisManuell) zkItem.IstEinzelpreisManuell = false;
                                }

                                // Stops after the first entry.
                                break;
                            }
                        }
                        else
                        {
                            // No entry for the recorded id: reset unless a manual price is kept.
                            if (!zkItem.IstEinzelpreisManuell || zkItem.IstEinzelpreisManuell & refreshEinzelpreisManuell)
                            {   
                                // Resets amount, percentage and price unit.
                                zkItem.Betrag = 0;
                                zkItem.Prozentsatz = 0;
                                zkItem.Preiseinheit = 1;
                                // The manual flag is cleared when the reset overwrote a manual
                                // price.
                                if (zkItem.IstEinzelpreisManuell) zkItem.IstEinzelpreisManuell = false;
                            }
                        }
                        // Leaves the price-finding switch.
                        break;

                    // Shipping-based price finding reads the tiered price lists that the
                    // calculator returns for this Kostenart.
                    case ZkEnum.ZusatzkostenPreisfindung.NachVersandartLieferbedingung:
                        // Price lists the calculator reports for this document and cost type.
                        IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> zkKreditorZonenPreislisten = belegCalculator.GetBelegPreislisten(zkItem.Kostenart);
                        // No price list: amount and percentage are reset, while the price unit
                        // keeps its previous value.
                        if (zkKreditorZonenPreislisten.Count == 0)
                        {
                            // A manual unit price survives unless the refresh is forced.
                            if (!zkItem.IstEinzelpreisManuell || zkItem.IstEinzelpreisManuell & refreshEinzelpreisManuell)
                            {                                
                                // Clears amount and percentage only.
                                zkItem.Betrag = 0;
                                zkItem.Prozentsatz = 0;
                                // The manual flag is cleared when the reset overwrote a manual
                                // price.
                                if (zkItem.IstEinzelpreisManuell) zkItem.IstEinzelpreisManuell = false;
                            }
                        }
                        else
                        {
                            // A forced refresh clears the manual flag first, which lets the write
                            // below apply the tier price.
                            if (!zkItem.IstEinzelpreisManuell || zkItem.IstEinzelpreisManuell & refreshEinzelpreisManuell)
                            {   
                                // Clears the manual flag for a forced refresh.
                                if (zkItem.IstEinzelpreisManuell) zkItem.IstEinzelpreisManuell = false;
                            }

                            // Counts the lists that hold positions for this cost type; more than
                            // one raises the exception below.
                            int zkZonenPreislistenFoundCount = 0;

                            // Each price list of the document is searched for tiers of this cost
                            // type.
                            foreach (ZusatzkostenKreditorZonenPreislistenItem zkZonenPreisliste in zkKreditorZonenPreislisten.Values)
                            {
                                // Tiers belong to a list through PreislistenId and must have the
                                // item's Kostenart.
                                IDictionary<int, ZusatzkostenKreditorZonenPreislistenPosItem> zkKreditorZonenPreislistenPos = belegCalculator.ZkKreditorZonenPreislistenPosList.Where(x => x.Value.Kostenart == zkItem.Kostenart && x.Value.PreislistenId == zkZonenPreisliste.Id).ToDictionary(p => p.Value.Id, p => p.Value);

                                // Lists without tiers for this type are neither counted nor
                                // priced.
                                if (zkKreditorZonenPreislistenPos.Count == 0)
                                    continue;

                                // Counts this list as one that holds tiers for the type.
                                zkZonenPreislistenFoundCount++;

                                // Preis aus der höchsten Staffel ermitteln, deren Ab-Menge die Umlagebasis nicht überschreitet
                                IDictionary<int, ZusatzkostenKreditorZonenPreislistenPosItem> zkKreditorZonenPreislistenPosFiltered = zkKreditorZonenPreislistenPos
                                    .Where(x => x.Value.AbMenge <= zkItem.UmlageBasis)
                                    .OrderBy(entry => entry.Value.AbMenge)
                                    .ToDictionary(p => p.Value.Id, p => p.Value);

                                // Stays 0 when no tier qualifies, so the item then gets amount 0.
                                decimal ekPreisEw = 0;
                                // Stays 0 with no qualifying tier, so the price unit is set to 0
                                // in that case.
                                short preiseinheit = 0;
                                
                                // Example: tiers from 0, 10 and 50 with an allocation basis of 25
                                // keep 0 and 10, and Last selects the tier from 10.
                                if (zkKreditorZonenPreislistenPosFiltered.Count > 0)
                                {
                                    // The ordering by AbMenge above makes Last the highest
                                    // qualifying tier.
                                    ZusatzkostenKreditorZonenPreislistenPosItem zkKreditorZonenPreislistenPosItem = zkKreditorZonenPreislistenPosFiltered.Values.Last();
                                    // The unit price comes from the tier.
                                    ekPreisEw = zkKreditorZonenPreislistenPosItem.Einzelpreis;
                                    // The price unit comes from the list header, not from the
                                    // tier.
                                    preiseinheit = zkZonenPreisliste.Preiseinheit;
                                }

                                // The values are written only while the unit price is not manual.
                                if (!zkItem.IstEinzelpreisManuell)
                                {
                                    // Sets the tier price as amount and clears the percentage
                                    // below.
                                    zkItem.Betrag = ekPreisEw;
                                    // The percentage is cleared when a tier price applies.
                                    zkItem.Prozentsatz = 0;
                                    // Takes the price unit from the list header.
                                    zkItem.Preiseinheit = preiseinheit;
                                }
                            }

                            // More than one price list with positions for this cost type raises an
                            // OfficeLineException that names every price list. By this point the
                            // loop has already written the last list's price into zkItem, unless
                            // its unit price stays manual.
                            if (zkZonenPreislistenFoundCount > 1)
                            {
                                // Joins the names of all lists returned for the type, including
                                // those without tiers, for example "L1, L2".
                                string belegPreislisteBeschreibung = "";
                                // Every list returned by the calculator is named, not only the
                                // counted ones.
                                foreach (ZusatzkostenKreditorZonenPreislistenItem zkZonenPreisliste in zkKreditorZonenPreislisten.Values)
                                {
                                    // A separator goes between names, not before the first.
                                    if (belegPreislisteBeschreibung.Length > 0)
                                        belegPreislisteBeschreibung += ", ";

                                    // Appends this list's Bezeichnung.
                                    belegPreislisteBeschreibung += zkZonenPreisliste.Bezeichnung;
                                }
                                throw new Renlarex.OfficeLine.Shared.OfficeLineException(25020, string.Format("Zusatzkostenart '{0}' wurden Kosten in {1} Preislisten zugeodnet.{2} ({3})", zkItem.Kostenart, zkZonenPreislistenFoundCount, System.Environment.NewLine, belegPreislisteBeschreibung));
                            }
                        }
                        // Leaves the price-finding switch.
                        break;

                    // Any other price-finding value is not handled and throws.
                    default:
                        // Reports the unhandled price-finding value.
                        throw new NotSupportedException(string.Format(Resources.errPreisfindungX0nichtUnterstuetzt, zkItem.ZusatzkostenArt.Preisfindung));
                }

                // Reached for every price-finding case that did not throw; recalculates the item
                // from its new values.
                zkItem.KostenCalculator.Calculate(zkItem);
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende RefreshEinzelpreis
        }

        /// <summary>
        /// Document-level creation by cost-type code: a blank code throws OfficeLineException, the
        /// cost type is loaded from master data, an unknown code throws, and AddInternMain builds
        /// the item without a position, so its splits come from the type's allocation method and
        /// the given contract ids.
        /// </summary>
        public static ZusatzkostenItem AddBelegZusatzkostenItem(Renlarex.OfficeLine.Engine.Mandant man, string kostenart, Beleg beleg, IList<int> rahmenvertragIdList, ZusatzkostenCollection zk)
        {
            // A null, empty or whitespace-only code is rejected before any lookup.
            if (string.IsNullOrWhiteSpace(kostenart))
                throw new OfficeLineException(Resources.errKostenartIsEmpty);
            if (beleg == null)
                throw new ArgumentNullException("beleg");
            if (zk == null)
                throw new ArgumentNullException("zk");

            try
            {
                // The cost type is read from master data for this client.
                ZusatzkostenArtItem kostenartItem = ZusatzkostenArtItemData.Get(man, kostenart);
                // An unknown code throws with the code in the message.
                if (kostenartItem == null)
                    throw new OfficeLineException(25020, string.Format(Resources.errKostenartX0NotFound, kostenart));

                // Passing null for the position selects the document-wide split path in
                // AddInternMain.
                return AddInternMain(man, kostenartItem, beleg, null, rahmenvertragIdList, zk);
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende AddBelegZusatzkostenItem
        }

        /// <summary>
        /// Same as the string overload, but takes an already loaded cost type, so no master-data
        /// lookup happens per call.
        /// </summary>
        public static ZusatzkostenItem AddBelegZusatzkostenItem(Renlarex.OfficeLine.Engine.Mandant man, ZusatzkostenArtItem kostenartItem, Beleg beleg, IList<int> rahmenvertragIdList, ZusatzkostenCollection zk)
        {
            // wurde zusätzlich eingeführt, damit nicht mit jedem Positionshinzufügen beim Beleg die Artikel-ZK neu ermittelt werden
            if (kostenartItem == null)
                throw new ArgumentNullException("kostenartItem");
            // The loaded type must still carry a non-blank code.
            if (string.IsNullOrWhiteSpace(kostenartItem.Kostenart))
                throw new OfficeLineException(Resources.errKostenartIsEmpty);
            if (beleg == null)
                throw new ArgumentNullException("beleg");
            if (zk == null)
                throw new ArgumentNullException("zk");

            try
            {
                // Null position selects the document-wide split path.
                return AddInternMain(man, kostenartItem, beleg, null, rahmenvertragIdList, zk);
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende AddBelegZusatzkostenItem
        }

        /// <summary>
        /// Creates an item that is split onto one position only; the list passed on holds just the
        /// position's own contract id, so the membership check in AddInternMain always passes here.
        /// </summary>
        public static ZusatzkostenItem AddPositionZusatzkostenItem(Renlarex.OfficeLine.Engine.Mandant man, string kostenart, BelegPosition pos, ZusatzkostenCollection zk)
        {
            if (pos == null)
                throw new ArgumentNullException("pos");
            if (zk == null)
                throw new ArgumentNullException("zk");

            try
            {
                // The cost-type code is resolved from master data; an unknown code throws below.
                ZusatzkostenArtItem zkArtItem = ZusatzkostenArtItemData.Get(man, kostenart);
                // Unknown codes throw with the code in the message.
                if (zkArtItem == null)
                    throw new OfficeLineException(25020, string.Format(Resources.errKostenartX0NotFound, kostenart));

                // Rahmenvertrag-Id der Position holen
                int ravId = BasicFunctions.GetPositionRahmenvertragId(pos);

                // The document argument is null; AddInternMain uses the position's parent document
                // instead.
                return AddInternMain(man, zkArtItem, null, pos, new List<int> { ravId }, zk);
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende AddPositionZusatzkostenItem
        }
        
        /// <summary>
        /// Builds one item: sets its cost type, determines the positions to split onto, creates and
        /// initialises a ZusatzkostenCalculator, adds the item to the collection, adds a split per
        /// position and calculates the item. When a position is given it must belong to one of the
        /// given contract ids. On any failure the item is taken out of the collection again and
        /// disposed, so the collection is left without a half-built item.
        /// </summary>
        private static ZusatzkostenItem AddInternMain(Renlarex.OfficeLine.Engine.Mandant man, ZusatzkostenArtItem kostenartItem, Beleg beleg, BelegPosition pos, IList<int> rahmenvertragIdList, ZusatzkostenCollection zk)
        {
            // The client object is required here, unlike in most public wrappers.
            if (man == null)
                throw new ArgumentNullException("man");
            if (kostenartItem == null)
                throw new ArgumentNullException("kostenartItem");
            // At least one of document or position is needed; the exception names only the
            // document.
            if (beleg == null && pos == null)
                throw new ArgumentNullException("beleg");
            // The cost type must carry a non-blank code.
            if (string.IsNullOrWhiteSpace(kostenartItem.Kostenart))
                throw new OfficeLineException(Resources.errKostenartIsEmpty);
            if (zk == null)
                throw new ArgumentNullException("zk");

            // Kept outside the try so the catch block can undo a partly built item.
            ZusatzkostenItem zkItem = null;

            try
            {
                // Art zufügen
                zkItem = new ZusatzkostenItem(man, zk);
                // The cost type must be set before the allocation method is read from the item
                // below.
                zkItem.SetKostenart(kostenartItem);

                // Prüfen auf welchem Segment liegt die Art?, wurde die Position übergeben => keine komplette Segment-Prüfung notwendig
                List<BelegPosition> belegPositionen = new List<BelegPosition>();
                // Only set in the position case; the document case never assigns a contract handle
                // to its splits.
                int? posRavId = null;
                // wurde Rahmenvertrag-Id angegeben => prüfen ob Position im Rahmenvertrag vorliegt
                if (pos == null)
                {
                    // Document case: positions are chosen by BasicFunctions from the type's
                    // allocation method and the contract id list.
                    belegPositionen.AddRange(BasicFunctions.GetBelegPositionenByUmlageverfahren(man, beleg, zkItem.ZusatzkostenArt.Umlageverfahren, rahmenvertragIdList).ToList());
                }
                else
                {
                    // Position case: the position's own contract id is read.
                    posRavId = BasicFunctions.GetPositionRahmenvertragId(pos);
                    // A position under contract 17 with list [42] throws; id 0 with list [0]
                    // passes.
                    if (!rahmenvertragIdList.Contains((int)posRavId)) throw new OfficeLineException(string.Format("Die RahmnenvertragsID '{0}' der Position ist nicht in der angegebenen Rahmnenvertragsliste ({1}) enthalten!", posRavId, rahmenvertragIdList.Count));

                    // Only the passed position is split onto.
                    belegPositionen.Add(pos);
                }

                // Anteilige Berechnungsart vorbereiten (notwendige Daten für die Initialisierung)
                zkItem.KostenCalculator = new ZusatzkostenCalculator(zkItem.ZusatzkostenArt);
                if (pos == null)
                    zkItem.KostenCalculator.Initialize(man, beleg, belegPositionen, rahmenvertragIdList);
                else
                {
                    // In the position case the parent document of the position is used.
                    zkItem.KostenCalculator.Initialize(man, pos.Parent, belegPositionen, rahmenvertragIdList);
                }

                // Added before the splits are created, which is why the catch block checks the
                // collection and removes the item.
                zk.Add(zkItem);

                // One split is created per chosen position.
                foreach (BelegPosition p in belegPositionen)
                {
                    //Split-Art zum BElegPosition zufügen
                    ZusatzkostenSplitItem split = zkItem.ZusatzkostenSplit.AddSplitItem(man, p);

                    // wurde die Position übergeben => prüfen ob Rahmnenvertrag zugewiesen werden muss
                    if (pos != null && p.CollectionKey == pos.CollectionKey)
                    {
                        // Only a positive contract id that is in the list is recorded; id 0 leaves
                        // the item without contract. Example: position under contract 17 with list
                        // [17] sets handle 17 and MitRahmenvertrag true.
                        if (posRavId.HasValue && posRavId.Value > 0 && rahmenvertragIdList.Contains((int)posRavId))
                        {
                            // Stores the contract id on the split.
                            split.RahmenvertragsHandle = posRavId.Value;
                            // Marks the item as contract-bound.
                            zkItem.MitRahmenvertrag = true;
                        }
                    }

                    // A new split never keeps a manual amount, so the following Calculate
                    // distributes the total over all splits.
                    if (split.IstBetragManuell)
                        split.IstBetragManuell = false;
                }

                // Art-Betrag neu berechnen
                zkItem.KostenCalculator.Calculate(zkItem);

                // Only clears the local list; the item keeps its own splits.
                belegPositionen.Clear();

                // Returns the item, already added to the collection and calculated.
                return zkItem;
            }
            catch (Exception ex)
            {
                // Undoes the add when the failure happened after the item entered the collection.
                if (zkItem != null && zk.Contains(zkItem))
                    zk.Remove(zkItem);

                // A partly built item is disposed before the exception propagates.
                if (zkItem != null)
                    zkItem.Dispose();

                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }

            // Ende AddInternMain
        }

        /// <summary>
        /// Recalculates all cost items of a document after position changes. It ensures
        /// GarritixProperties exists (creating an empty bag on the document when null) and reads
        /// the ignore flag for the capture type. It then removes splits of deleted or missing
        /// positions without dropping empty items, re-prices every item without manual total or
        /// unit price through the document's manager, and writes each article position's cost total
        /// to its user fields. Returns true or throws.
        /// </summary>
        public static bool RecalcZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, ZusatzkostenCollection zk, Beleg beleg, bool isGarritixBelegRecalculate)
        {
            // Aktualisieren der Zusatzkosten (bei Artikeländerungen oder Positionslöschungen)

            try
            {
                // Aktualisieren der gleichnamigen Felder..
                bool ignoreGarritixRecalculate = false;
                
                // Felder neu berechnen..                
                if (beleg.GarritixProperties == null)
                    beleg.GarritixProperties = new ParameterBag();

                // Capture type 4100 reads the EK flag key and 4000 the VK flag key; the stored
                // short is converted with Convert.ToBoolean, so any non-zero value gives true.
                if ((int)beleg.Erfassungsart == 4100)
                {
                    // Einkauf
                    if (beleg.GarritixProperties.ExistParameter(Resources.IgnoreGarritixEKBelegRecalculate))
                        ignoreGarritixRecalculate = System.Convert.ToBoolean(beleg.GarritixProperties.ShortValues[Resources.IgnoreGarritixEKBelegRecalculate]);
                }
                else if ((int)beleg.Erfassungsart == 4000)
                {
                    // The VK flag is only read when present in the bag.
                    if (beleg.GarritixProperties.ExistParameter(Resources.IgnoreGarritixVKBelegRecalculate))
                        ignoreGarritixRecalculate = System.Convert.ToBoolean(beleg.GarritixProperties.ShortValues[Resources.IgnoreGarritixVKBelegRecalculate]);
                }

                // removeEmpty false keeps items even when all their splits are gone.
                RemoveDeletedPositionen(zk, beleg, false); // gelöschte Positionen aus der Zk-Tabelle entfernen

                // ZusatzkostenManager für Neuberechnung vorbereiten
                var zkMgr = BasicFunctions.GetZusatzkostenManager(man, beleg);
                // Re-prices through the manager that BasicFunctions returns for this document, so
                // its cached calculator is used.
                foreach (ZusatzkostenItem zkItem in zk)
                {                   
                    // Items with a manual total or a manual unit price are not re-priced.
                    if (!zkItem.IstGesamtBetragManuell && !zkItem.IstEinzelpreisManuell)
                        zkMgr.RefreshEinzelpreis(man, beleg, zkItem, false);
                }

                // Positionsaufteilung neu berechnen..
                foreach (BelegPosition bestPos in beleg.Positionen.Where(p => p.Positionstyp == Positionstyp.Artikel))
                    RecalculateBelegposition(zk, bestPos, isGarritixBelegRecalculate);

                // Only reached when every step succeeded; failures rethrow.
                return true;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            //Ende RecalcZusatzkosten
        }

        /// <summary>
        /// Sums the shares of one position over all cost items and stores the result in the
        /// position's USER_ZusatzKostenGesamtEW field. Example: item A holds 3.50 and item B 1.25
        /// for this position, giving 4.75. When isGarritixBelegRecalculate is true, the position's
        /// internal total price is first copied to USER_GesamtpreisInternEwFibu.
        /// </summary>
        public static void RecalculateBelegposition(ZusatzkostenCollection zk, BelegPosition pos, bool isGarritixBelegRecalculate)
        {            
            // Failures are logged and rethrown.
            try
            {
                // Summe der Zusatzkosten-Anteile der Position
                decimal gesamtpreisZk = 0;
                // Every item and every one of its splits is visited; splits are matched to the
                // position by key.
                foreach (ZusatzkostenItem k in zk)
                {
                    // Scans the splits of the current item.
                    foreach (ZusatzkostenSplitItem s in k.ZusatzkostenSplit)
                    {
                        // Only splits whose key equals this position's key add their share.
                        if (string.Equals(s.ParentPosInfo.PosKeyGuid, BasicFunctions.GetBelegPositionKey(pos)))
                            gesamtpreisZk += s.BetragEW;
                    }
                }

                // The KeyedCollection indexer throws KeyNotFoundException when the position has no
                // such user field; the previous total is read before being overwritten.
                decimal gesamtZusatzKostenFI = ConversionHelper.ToDecimal(((KeyedCollection<string, UserDefinedField>)pos.UserProperties)["USER_ZusatzKostenGesamtEW"].Value);

                // Holds false, so the condition below depends only on isGarritixBelegRecalculate.
                bool gesamtZKManuell = false;

                // The internal price is copied before the new cost total is written.
                if (isGarritixBelegRecalculate && !gesamtZKManuell)
                    ((KeyedCollection<string, UserDefinedField>)pos.UserProperties)["USER_GesamtpreisInternEwFibu"].Value = pos.GesamtpreisInternEW;

                ((KeyedCollection<string, UserDefinedField>)pos.UserProperties)["USER_ZusatzKostenGesamtEW"].Value = gesamtpreisZk;
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende RecalculateBelegposition
        }

        /// <summary>
        /// Removes split entries in up to three passes: splits of deleted article positions, then
        /// splits whose position is no longer an article position of the document, and with
        /// removeEmpty true also zero splits and items left worthless. All loops run backwards, so
        /// removing an entry never shifts an index not yet visited.
        /// </summary>
        public static void RemoveDeletedPositionen(ZusatzkostenCollection zk, Beleg beleg, bool removeEmpty)
        {            
            // Failures are logged and rethrown.
            try
            {
                // gelöschte Positionen aus der Zk-Tabelle entfernen
                foreach (BelegPosition p in beleg.PositionenDeleted)
                {
                    if (p.Positionstyp != Positionstyp.Artikel)
                        continue;

                    // Walks items backwards; this pass removes splits only, never items.
                    for (int i = zk.Count - 1; i >= 0; i += -1)
                    {
                        // Current item of the backward walk.
                        ZusatzkostenItem zkItem = zk[i];

                        // Backwards, so removal by key does not skip the next split.
                        for (int j = zkItem.ZusatzkostenSplit.Count - 1; j >= 0; j += -1)
                        {
                            // Current split of the backward walk.
                            ZusatzkostenSplitItem zkSplitItem = zkItem.ZusatzkostenSplit[j];

                            // A split is removed when its position key equals the deleted
                            // position's key.
                            if (string.Equals(zkSplitItem.ParentPosInfo.PosKeyGuid, BasicFunctions.GetBelegPositionKey(p)))
                                zkItem.ZusatzkostenSplit.RemoveByKey(zkSplitItem.CollectionKey);
                        }
                    }
                }

                // Ungültige Positionsteile entfernen..
                for (int i = zk.Count - 1; i >= 0; i += -1)
                {
                    // Second pass over all items, including those already touched.
                    ZusatzkostenItem zkItem = zk[i];

                    // Backwards over the splits, since entries may be removed.
                    for (int j = zkItem.ZusatzkostenSplit.Count - 1; j >= 0; j += -1)
                    {
                        // Becomes true when a current article position with the same key exists.
                        bool findParnet = false;
                        // Split examined in this step.
                        ZusatzkostenSplitItem splitItem = zkItem.ZusatzkostenSplit[j];

                        // alle Belege durchlaufen..
                        foreach (BelegPosition p in beleg.Positionen)
                        {
                            // Non-article positions never count as owners, so their splits are
                            // removed too.
                            if (p.Positionstyp != Positionstyp.Artikel)
                                continue;

                            // The first matching position ends the search.
                            if (string.Equals(splitItem.ParentPosInfo.PosKeyGuid, BasicFunctions.GetBelegPositionKey(p)))
                            {
                                // Marks the split as having a current owner.
                                findParnet = true;
                                // Stops searching once an owner is found.
                                break;
                            }
                        }

                        // nicht selektierten löschen..
                        if (!findParnet)
                            zkItem.ZusatzkostenSplit.RemoveByKey(splitItem.CollectionKey);
                    }
                }

                // leere Zusatzkosten löschen..
                if (removeEmpty)
                {
                    // Only with removeEmpty; RecalcZusatzkosten passes false.
                    for (int i = zk.Count - 1; i >= 0; i += -1)
                    {
                        // Current item; it may be removed at the end of this step.
                        ZusatzkostenItem zkItem = zk[i];

                        // Sums only the non-zero shares that stay.
                        decimal splitBetragEwSum = decimal.Zero;
                        // Backwards, since zero splits are removed.
                        for (int j = zkItem.ZusatzkostenSplit.Count - 1; j >= 0; j += -1)
                        {
                            // Split examined in this step.
                            ZusatzkostenSplitItem zkSplitItem = zkItem.ZusatzkostenSplit[j];

                            // Zero shares are dropped; the others are summed.
                            if (zkSplitItem.BetragEW == decimal.Zero)
                                zkItem.ZusatzkostenSplit.RemoveByKey(zkSplitItem.CollectionKey);
                            else
                                splitBetragEwSum += zkSplitItem.BetragEW;                            
                        }

                        // The item goes when its remaining shares sum to zero or its own total is
                        // zero. Example: splits 0.00 and 2.00 with total 0.00 are removed through
                        // the second branch.
                        if (splitBetragEwSum == decimal.Zero)
                            zk.RemoveByKey(zkItem.CollectionKey);
                        else if (zkItem.GesamtBetragEw == decimal.Zero)
                            zk.RemoveByKey(zkItem.CollectionKey);
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
        }

        /// <summary>
        /// Clears the document's whole collection, manually entered items included.
        /// </summary>
        public void RemoveBelegZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg)
        {
            // The document must not be null.
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            // Failures are logged and rethrown.
            try
            {
                // The document's live collection is cleared in place.
                ZusatzkostenCollection zusatzkostenCol = GetBelegZusatzkosten(man, beleg);
                // Removes every item from the collection.
                zusatzkostenCol.Clear();
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende RemoveBelegZusatzkosten
        }

        /// <summary>
        /// Removes every item that has a split on this position, as a whole item; such an item also
        /// disappears for the other positions it was split onto.
        /// </summary>
        public void RemovePositionZusatzkosten(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos)
        {
            // The position must not be null.
            if (pos == null) throw new System.ArgumentNullException("pos");

            // Failures are logged and rethrown.
            try
            {
                // The item list is a separate list, so removing from the collection does not
                // disturb this loop.
                IList<ZusatzkostenItem> zkPosItems = GetPositionZusatzkosten(man, pos);
                // The parent document's live collection.
                ZusatzkostenCollection zkCol = GetBelegZusatzkosten(man, pos.Parent);
                // Each listed item is looked up by reference.
                for (int j = (zkPosItems.Count - 1); j >= 0; j += -1)
                {
                    // Searches the collection for the same object.
                    foreach (ZusatzkostenItem zkItem in zkCol)
                    {
                        // Reference comparison, so an item equal by value but a different object
                        // is not removed.
                        if (object.ReferenceEquals(zkPosItems[j], zkItem))
                        {
                            // Removes the matching item by its key.
                            zkCol.RemoveByKey(zkItem.CollectionKey);
                            // The break leaves the foreach right after the removal, before the
                            // enumerator would step over the changed collection.
                            break;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende RemovePositionZusatzkosten
        }

        /// <summary>
        /// Checks for every item that its splits add up to its total within a tolerance, and
        /// appends one error per item that does not. The base tolerance comes from the home
        /// currency's decimal places (0 gives 1, 1 gives 0.1, 2 gives 0.01, anything else 1.0) and
        /// is multiplied by the item's split count. Returns true when this call appended no error.
        /// </summary>
        public bool ValidateAufteilungsdifferenzen(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, ApplicationStateInfo validateErrors)
        {
            // The error container must be supplied.
            if (validateErrors == null) throw new System.ArgumentNullException("validateErrors");
            // The document must be supplied.
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            // Failures are logged and rethrown.
            try
            {
                // Items of the document to be checked.
                ZusatzkostenCollection zk = GetBelegZusatzkosten(man, beleg);

                // Reset to zero for each item.
                decimal belegAufteilungssumme;

                // Errors already present are remembered, so they do not make this check fail.
                int validateErrorsCount = validateErrors.Count;
                // Every branch of the switch below overwrites this start value.
                decimal countNachkommastellen = 0.001M;
                // The argument -1 is passed on to the currency manager as it stands.
                var nachkommastellen = man.WaehrungsManager.GetEigenwaehrung(-1).Nachkommastellen;
                switch (nachkommastellen)
                {
                    // No decimals gives a base tolerance of 1.
                    case 0:
                        countNachkommastellen = 1.0M;
                        break;

                    // One decimal gives a base tolerance of 0.1.
                    case 1:
                        countNachkommastellen = 0.1M;
                        break;

                    // Two decimals give a base tolerance of 0.01.
                    case 2:
                        countNachkommastellen = 0.01M;
                        break;

                    // Any other number of decimals, three included, gives 1.0.
                    default:
                        countNachkommastellen = 1.0M;
                        break;
                }


                // Recomputed per item inside the loop.
                decimal differenceBreakValue = countNachkommastellen;

                // Each item is checked independently.
                foreach (ZusatzkostenItem zkItem in zk)
                {
                    // Starts the split sum at zero for this item.
                    belegAufteilungssumme = 0;

                    // Break-Value abhängig von der Anzahl der Split-Items
                    differenceBreakValue = countNachkommastellen * zkItem.ZusatzkostenSplit.Count;

                    // Sums the shares of all splits of this item.
                    foreach (ZusatzkostenSplitItem zkSplitItem in zkItem.ZusatzkostenSplit)
                        belegAufteilungssumme += zkSplitItem.BetragEW;

                    // Positive when the splits fall short of the total, negative when they exceed
                    // it.
                    var positionDifference = zkItem.GesamtBetragEw - belegAufteilungssumme;

                    // Example: two decimals and three splits give 0.03; total 100.00 with splits
                    // summing to 99.96 differs by 0.04 and is reported.
                    if (Math.Abs(positionDifference) > differenceBreakValue)
                        validateErrors.AppendError(25020, string.Format(Resources.AufteilungsdifferenzBeiZusatzkostenX0GesamtBetragX1AnteiligX2DifferenzX3, zkItem.ZusatzkostenArt.Bezeichnung, zkItem.GesamtBetragEw.ToString(CultureInfo.CurrentCulture), belegAufteilungssumme.ToString(CultureInfo.CurrentCulture), positionDifference.ToString(CultureInfo.CurrentCulture)));
                }

                // True when no error was added by this call.
                return (validateErrors.Count == validateErrorsCount);
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
        }

        /// <summary>
        /// Checks items with a posting number (FibuTan greater than zero) for recorded reversal
        /// postings and reports at most one error for the whole document.
        /// </summary>
        public bool ValidateRueckstellungenOhneAufloesungen(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, ApplicationStateInfo validateErrors)
        {
            // The error container must be supplied.
            if (validateErrors == null) throw new System.ArgumentNullException("validateErrors");
            // The document must be supplied.
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            // Failures are logged and rethrown.
            try
            {
                // Earlier errors do not affect the result.
                int validateErrorsCount = validateErrors.Count;

                // Items of the document to be checked.
                ZusatzkostenCollection zk = GetBelegZusatzkosten(man, beleg);

                // Items without a posting number are skipped.
                foreach (ZusatzkostenItem zkItem in zk.ToList().Where(p => p.FibuTan > 0))
                {
                    // The check itself is delegated to RueckstellHelper.
                    if (RueckstellHelper.FibuBuchungMitAufloesungsbuchungen(man, zkItem.FibuTan))
                    {
                        // The message is formatted with an empty string as its only argument.
                        validateErrors.AppendError(25020, string.Format(Resources.errAufloesungsBuchungenErfasst, ""));
                        // The first hit ends the search, so one error is appended at most.
                        break;
                    }
                }

                // True when this call appended nothing.
                return (validateErrors.Count == validateErrorsCount);
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
        }

        /// <summary>
        /// Checks every item's vendor: an empty vendor, a "*" wildcard when platzhalterZulaessig is
        /// false, or a vendor unknown to BasicFunctions.KreditorExists each append an error.
        /// Returns true when this call appended none.
        /// </summary>
        public bool ValidateKreditoren(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, bool platzhalterZulaessig, ApplicationStateInfo validateErrors)
        {
            // The error container must be supplied.
            if (validateErrors == null) throw new System.ArgumentNullException("validateErrors");
            // The document must be supplied.
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            // Failures are logged and rethrown.
            try
            {
                // Items of the document to be checked.
                ZusatzkostenCollection zk = GetBelegZusatzkosten(man, beleg);
                
                // Earlier errors do not affect the result.
                int validateErrorsCount = validateErrors.Count;

                // Each item can add at most one error.
                foreach (ZusatzkostenItem zkItem in zk)
                {
                    // Null or empty vendors are reported without an existence check.
                    if (string.IsNullOrEmpty(zkItem.Kreditor))
                        validateErrors.AppendError(25020, string.Format(Resources.errKostenartX0KreditorLeer, zkItem.ZusatzkostenArt.Bezeichnung));
                    else
                    {
                        // With wildcards allowed, a vendor containing "*" still goes through the
                        // existence check below.
                        if (!platzhalterZulaessig)
                        {
                            // Any "*" anywhere in the vendor counts.
                            if (zkItem.Kreditor.IndexOf("*", System.StringComparison.InvariantCultureIgnoreCase) >= 0)
                            {
                                // Reports the wildcard vendor with the cost type's name.
                                validateErrors.AppendError(25020, string.Format(Resources.errKostenartX0KreditorX1Ungueltig1Platzhalter, zkItem.ZusatzkostenArt.Bezeichnung, zkItem.Kreditor));
                                // The existence check is skipped for wildcard vendors, so they get
                                // one error, not two.
                                continue;
                            }
                        }

                        // Vendors are checked against master data for this client.
                        if (!BasicFunctions.KreditorExists(man, zkItem.Kreditor))
                            validateErrors.AppendError(25020, string.Format(Resources.errKostenartX0KreditorX1Ungueltig, zkItem.ZusatzkostenArt.Bezeichnung, zkItem.Kreditor));
                    }
                }

                // True when this call appended nothing.
                return (validateErrors.Count == validateErrorsCount);
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
        }

        #endregion

        #region Private Methoden.

        /// <summary>
        /// Searches the document's plain collection (load false, references false).
        /// </summary>
        private void GetPositionZusatzkostenItemsBase(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos, IList<ZusatzkostenItem> zkItems, IList<ZusatzkostenSplitItem> zkSplitItems)
        {
            GetPositionZusatzkostenItemsBase2(man, pos, zkItems, zkSplitItems, false, false);
        }

        /// <summary>
        /// Searches the reference collection (load false, references true).
        /// </summary>
        private void GetPositionZusatzkostenReferenzenItemsBase(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos, IList<ZusatzkostenItem> zkItems, IList<ZusatzkostenSplitItem> zkSplitItems)
        {
            GetPositionZusatzkostenItemsBase2(man, pos, zkItems, zkSplitItems, false, true);
        }

        /// <summary>
        /// Searches the loaded reference collection (load true, references true).
        /// </summary>
        private void GetPositionZusatzkostenReferenzenLoadItemsBase(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos, IList<ZusatzkostenItem> zkItems, IList<ZusatzkostenSplitItem> zkSplitItems)
        {
            GetPositionZusatzkostenItemsBase2(man, pos, zkItems, zkSplitItems, true, true);
        }

        /// <summary>
        /// Picks one of four BasicFunctions collections by the two flags, then collects every item
        /// with a split on this position once into zkItems and every such split into zkSplitItems;
        /// both lists are filled, never cleared, so callers pass empty ones.
        /// </summary>
        private void GetPositionZusatzkostenItemsBase2(Renlarex.OfficeLine.Engine.Mandant man, BelegPosition pos, IList<ZusatzkostenItem> zkItems, IList<ZusatzkostenSplitItem> zkSplitItems, bool zusatzkostenLoad, bool zusatzkostenReferenzen)
        {
            // The position must be supplied.
            if (pos == null)
                throw new ArgumentNullException("pos");
            // The item list must be supplied.
            if (zkItems == null)
                throw new ArgumentNullException("zkItems");
            // The split list must be supplied.
            if (zkSplitItems == null)
                throw new ArgumentNullException("zkSplitItems");

            // Failures are logged and rethrown.
            try
            {
                // Source collection chosen by the two flags.
                ZusatzkostenCollection zusatzkosten;

                // The load flag selects the loaded variants.
                if (zusatzkostenLoad)
                {
                    if (zusatzkostenReferenzen)
                        zusatzkosten = BasicFunctions.GetBelegZusatzkostenReferenzenLoad(man, pos.Parent);
                    else
                        zusatzkosten = BasicFunctions.GetBelegZusatzkostenLoad(man, pos.Parent);
                }
                else
                {
                    // Without the load flag the plain or reference collection of the parent
                    // document is used.
                    if (zusatzkostenReferenzen)
                        zusatzkosten = BasicFunctions.GetBelegZusatzkostenReferenzen(man, pos.Parent);
                    else
                        zusatzkosten = BasicFunctions.GetBelegZusatzkosten(man, pos.Parent);
                }

                // Every item of the chosen collection is examined.
                foreach (ZusatzkostenItem zkItem in zusatzkosten)
                {
                    // Guards against adding the same item once per matching split.
                    bool zkItemsAddedFirst = false;
                    // Examines every split of the item.
                    foreach (ZusatzkostenSplitItem zkItemSplit in zkItem.ZusatzkostenSplit)
                    {
                        // Each split is resolved to a position of the parent document through its
                        // ParentPosInfo.
                        BelegPosition splittedBelegPosition = BasicFunctions.GetBelegPositionByPosInfo(pos.Parent, zkItemSplit.ParentPosInfo, false);
                        // The resolved position is compared with the given one by ==.
                        if (splittedBelegPosition != null && pos == splittedBelegPosition)
                        {
                            // The item is added only on its first matching split.
                            if (!zkItemsAddedFirst)
                            {
                                // Adds the item the first time one of its splits matches.
                                zkItems.Add(zkItem);
                                // Further matching splits of the same item are not added again as
                                // items.
                                zkItemsAddedFirst = true;
                            }
                                
                            // Every matching split is collected, including several from one item.
                            zkSplitItems.Add(zkItemSplit);
                        }
                        else if (splittedBelegPosition == null)
                            TraceLog.LogVerbose("'" + zkItem.Kostenart + "': Zusatzkosten-Split-Item ohne gültigen Parent-Verweis.");
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende GetPositionZusatzkostenItemsBase
        }

        /// <summary>
        /// Decides whether master data supports a cost type in the given contract scope and, if so,
        /// creates its items through AddBelegZusatzkostenart and records each new one once in
        /// zkReturn. Account-based types need an account-article entry for "*" or for an article of
        /// some position in scope; shipping-based types need a price list for the type or any
        /// vendor zone.
        /// </summary>
        private void AddBelegKostenart(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, ZusatzkostenCollection zk, ZusatzkostenArtItem zkArt, IList<int> rahmenvertragIdList, IList<ZusatzkostenItem> zkReturn)
        {
            // Stays false when master data does not support the type.
            bool zkArtVorhanden = false;
            // The price-finding mode decides which master data is required.
            switch (zkArt.Preisfindung)
            {
                // Without price finding the account-article test is applied.
                case ZkEnum.ZusatzkostenPreisfindung.KeinePreisfindung:
                // Account-based price finding needs an account-article entry.
                case ZkEnum.ZusatzkostenPreisfindung.NachKonto:
                    // Positions of the given contracts, used to match article numbers.
                    IList<BelegPosition> belegPosList = BasicFunctions.GetBelegPositionenByRahmenvertragId(beleg, rahmenvertragIdList);
                    // An entry qualifies with the type's Kostenart and an article number of "*" or
                    // of any position in scope.
                    IDictionary<int, ZusatzkostenKontoArtikelItem> zkKontoArtikel = BelegCalculator.ZkKontoArtikelList.Where(x => x.Value.Kostenart == zkArt.Kostenart && (x.Value.Artikelnummer == "*" || belegPosList.Any(p => p.Artikelnummer == x.Value.Artikelnummer))).ToDictionary(p => p.Value.Id, p => p.Value);

                    // Any qualifying entry makes the type applicable.
                    if (zkKontoArtikel.Count > 0)
                        zkArtVorhanden = true;

                    // Leaves the applicability switch.
                    break;

                // Shipping-based price finding needs a price list or a vendor zone.
                case ZkEnum.ZusatzkostenPreisfindung.NachVersandartLieferbedingung:
                    // Preislisten oder Zonen des Kreditors vorhanden => hinzufügen
                    bool preislistenVorhanden = (BelegCalculator.GetBelegPreislisten(zkArt.Kostenart).Count > 0);
                    // A price list for the type is enough.
                    if (preislistenVorhanden)
                        zkArtVorhanden = true;
                    else
                    {
                        // Without price lists, any vendor zone is enough.
                        if (BelegCalculator.ZkKreditorAlleZonenList.Count > 0)
                            zkArtVorhanden = true;
                    }
                    // Leaves the applicability switch.
                    break;

                // Unknown price-finding values are not handled.
                default:
                    // Reports the unhandled price-finding value.
                    throw new NotSupportedException(string.Format(Resources.errPreisfindungX0nichtUnterstuetzt, zkArt.Preisfindung));
            }

            // Only applicable types are created.
            if (zkArtVorhanden)
            {
                // Uses the cached calculator through the instance overload.
                var zkItemsNew = AddBelegZusatzkostenart(man, zkArt, zk, beleg, rahmenvertragIdList);
                foreach (ZusatzkostenItem zkItemNew in zkItemsNew)
                {
                    // Each new item is added to the result once.
                    if (!zkReturn.Contains(zkItemNew))
                        zkReturn.Add(zkItemNew);
                }
            }
        }

        /// <summary>
        /// Applies one framework contract's own cost entries. For each entry, existing automatic
        /// contract items of the same type with a split bound to this contract are updated from the
        /// contract; when none exist, the entry's cost type is loaded from master data and new
        /// items are created for this contract only.
        /// </summary>
        private void InitZusatzkostenFromRahmenvertrag(Renlarex.OfficeLine.Engine.Mandant man, ZusatzkostenCollection zk, Beleg beleg, RahmenvertragItem rav, IList<ZusatzkostenItem> zkReturn)
        {
            // Failures are logged and rethrown.
            try
            {
                // Cost entries stored on this contract.
                RahmenvertragZusatzkostenItems rmvZkItems = BasicFunctions.GetRahmenvertragZusatzkostenItems(man, rav);
                // Each contract cost entry is handled on its own.
                foreach (RahmenvertragZusatzkostenItem ravZkItem in rmvZkItems.Values)
                {
                    // Zusatzkosten vorhanden? => in diesem Fall Daten aktualisieren                    
                    bool vorhandeneZkVorhanden = false;
                    // Set when existing items were updated; vorhandeneZkVorhanden becomes true
                    // exactly when it stays false.
                    bool zusatzkostenAktualisiert = false;
                    // Cheap pre-check for any contract item of this type.
                    if (zk.Where(p => p.Kostenart == ravZkItem.Kostenart && p.MitRahmenvertrag).Any())
                    {
                        // Keeps the items of this type without manual total or unit price, with or
                        // without contract.
                        IDictionary<string, ZusatzkostenItem> vorhandeneZk = zk.Where(p => !p.IstGesamtBetragManuell && !p.IstEinzelpreisManuell && string.Equals(p.Kostenart, ravZkItem.Kostenart)).ToDictionary(x => x.CollectionKey, x => x);
                        // Nothing to update when all matching items are manually priced.
                        if (vorhandeneZk.Any())
                        {
                            // Narrows to contract items with at least one split whose contract
                            // handle equals this contract's id.
                            var vorhandeneZkRav = vorhandeneZk.Values.Where(p => p.MitRahmenvertrag && p.ZusatzkostenSplit.Any(q => q.RahmenvertragsHandle == rav.Id)).ToList();
                            // Only items bound to this contract are updated.
                            if (vorhandeneZkRav.Any())
                            {
                                // Marks the entry as handled by updating.
                                zusatzkostenAktualisiert = true;
                                // Values are copied with a forced refresh; the items are not
                                // recalculated here.
                                foreach(ZusatzkostenItem zusatzkostenItem in vorhandeneZkRav)
                                    CopyZusatzkostenFromRahmenvertrag(man, rav, zusatzkostenItem, true);
                            }
                        }                       
                    }                    

                    // The entry is handled by creation when nothing was updated.
                    if (!zusatzkostenAktualisiert)
                        vorhandeneZkVorhanden = true;

                    // Artikel hinzufügen
                    if (vorhandeneZkVorhanden)
                    {
                        // The cost type of the contract entry is read from master data.
                        ZusatzkostenArtItem zkArt = ZusatzkostenArtItemData.Get(man, ravZkItem.Kostenart);
                        // Unknown cost types are skipped silently.
                        if (zkArt != null)
                        {
                            // Creation is scoped to this contract's id only.
                            var zkItemsNew = AddBelegZusatzkostenart(man, zkArt, zk, beleg, new List<int>() { rav.Id });
                            foreach (ZusatzkostenItem zkItemNew in zkItemsNew)
                            {
                                // Each new item is added to the result once.
                                if (!zkReturn.Contains(zkItemNew))
                                    zkReturn.Add(zkItemNew);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende InitZusatzkostenFromRahmenvertrag
        }

        /// <summary>
        /// Passes the cached calculator to the static overload; the cache must already be built by
        /// the caller.
        /// </summary>
        private IList<ZusatzkostenItem> AddBelegZusatzkostenart(Renlarex.OfficeLine.Engine.Mandant man, ZusatzkostenArtItem zkArt, ZusatzkostenCollection zk, Beleg beleg, IList<int> rahmenvertragIdList)
        {
            return AddBelegZusatzkostenart(man, this._belegCalculator, zkArt, zk, beleg, rahmenvertragIdList);
        }

        /// <summary>
        /// Creates the items of one cost type by price-finding mode and returns them. Without price
        /// finding, one item with no account, no account article and empty vendor. Account-based,
        /// one item per account-article entry for "*" or an article in scope, or one contract
        /// fallback item when none match and the scope holds a positive contract id.
        /// Shipping-based, nothing without vendor zones, else one item per price list with tiers
        /// for the type, or one default item when no list has tiers.
        /// </summary>
        private static IList<ZusatzkostenItem> AddBelegZusatzkostenart(Renlarex.OfficeLine.Engine.Mandant man, BelegCalculator belegCalculator, ZusatzkostenArtItem zkArt, ZusatzkostenCollection zk, Beleg beleg, IList<int> rahmenvertragIdList)
        {
            // The document must be supplied.
            if (beleg == null) throw new System.ArgumentNullException("beleg");

            // Items created in this call.
            IList<ZusatzkostenItem> retColl = new List<ZusatzkostenItem>();

            ZusatzkostenItem zkItem;

            // Failures are logged and rethrown.
            try
            {
                // The price-finding mode decides how many items are created.
                switch (zkArt.Preisfindung)
                {
                    // Exactly one item, without account data.
                    case ZkEnum.ZusatzkostenPreisfindung.KeinePreisfindung:

                        // The item is added to zk and split by its allocation method.
                        zkItem = AddBelegZusatzkostenItem(man, zkArt, beleg, rahmenvertragIdList, zk);

                        // Copies the area id from the passed type onto the item's type.
                        zkItem.ZusatzkostenArt.ZusatzkostenBereichId = zkArt.ZusatzkostenBereichId;
                        // No account applies without price finding.
                        zkItem.ZusatzkostenKontoId = 0;
                        // No account article applies either.
                        zkItem.ZusatzkostenKontoArtikelId = 0;
                        // The vendor is cleared.
                        zkItem.Kreditor = "";
                        // Only when the allocation method gave no position are all article
                        // positions in contract scope used as splits.
                        if (zkItem.ZusatzkostenSplit.Count == 0)
                            AddZusatzkostenSplitItems(man, beleg, zkItem, rahmenvertragIdList);

                        // Sets the neutral price and recalculates the item.
                        RefreshEinzelpreis(man, beleg, belegCalculator, zkItem, false);
                        // Records the created item.
                        retColl.Add(zkItem);
                        // Leaves the price-finding switch.
                        break;

                    // One item per matching account-article entry.
                    case ZkEnum.ZusatzkostenPreisfindung.NachKonto:
                        // All account-article entries of this cost type.
                        IDictionary<int, ZusatzkostenKontoArtikelItem> zkKontoArtikel = belegCalculator.ZkKontoArtikelList.Where(x => x.Value.Kostenart == zkArt.Kostenart).ToDictionary(p => p.Value.Id, p => p.Value);
                        // Positions in the given contract scope.
                        IList<BelegPosition> belegPosList = BasicFunctions.GetBelegPositionenByRahmenvertragId(beleg, rahmenvertragIdList);

                        // Keeps entries for "*" or for an article that occurs among the positions
                        // in scope; two qualifying entries produce two items of the same type.
                        IDictionary<int, ZusatzkostenKontoArtikelItem> zkKontoArtikel2 = zkKontoArtikel.Where(x => x.Value.Artikelnummer == "*" || belegPosList.Any(p => p.Artikelnummer == x.Value.Artikelnummer)).ToDictionary(p => p.Value.Id, p => p.Value);

                        // Stays false when no entry qualified, which triggers the contract
                        // fallback below.
                        bool zkItemsAdded = false;
                        // Each qualifying entry becomes its own item.
                        foreach (ZusatzkostenKontoArtikelItem zkKontoArtikel3 in zkKontoArtikel2.Values)
                        {
                            // The item is added to zk and split by its allocation method.
                            zkItem = AddBelegZusatzkostenItem(man, zkArt, beleg, rahmenvertragIdList, zk);
                            // Only without splits from the allocation method are positions
                            // attached here.
                            if (zkItem.ZusatzkostenSplit.Count == 0)
                            {
                                // Positions in the given contract scope.
                                IList<BelegPosition> belegPositionen = BasicFunctions.GetBelegPositionenByRahmenvertragId(beleg, rahmenvertragIdList);
                                // Article positions matching this entry's article number, or all
                                // of them for "*".
                                var belegPosKontoArtikelList = belegPositionen.Where(x => x.Positionstyp == Positionstyp.Artikel && (x.Artikelnummer == zkKontoArtikel3.Artikelnummer || zkKontoArtikel3.Artikelnummer == "*")).ToList();
                                // Adds one split per matching position.
                                foreach (BelegPosition belegPos in belegPosKontoArtikelList)
                                {
                                    // Creates the split for the position.
                                    ZusatzkostenSplitItem split = zkItem.ZusatzkostenSplit.AddSplitItem(man, belegPos);
                                    // New splits never keep a manual amount.
                                    if (split.IstBetragManuell)
                                        split.IstBetragManuell = false;
                                }
                            }                            

                            // Copies the area id onto the item's type.
                            zkItem.ZusatzkostenArt.ZusatzkostenBereichId = zkArt.ZusatzkostenBereichId;
                            // Account data comes from the entry.
                            zkItem.ZusatzkostenKontoId = zkKontoArtikel3.ZusatzkostenKontoId;
                            // The entry id is what RefreshEinzelpreis later looks up.
                            zkItem.ZusatzkostenKontoArtikelId = zkKontoArtikel3.Id;
                            // Amount and percentage are copied together; when both are zero the
                            // item keeps its own values, and RefreshEinzelpreis below then lets a
                            // non-zero amount win over the percentage.
                            if (zkKontoArtikel3.Betrag != decimal.Zero || zkKontoArtikel3.Prozentsatz != decimal.Zero)
                            {
                                // Takes the entry's amount.
                                zkItem.Betrag = zkKontoArtikel3.Betrag;
                                // Takes the entry's percentage.
                                zkItem.Prozentsatz = zkKontoArtikel3.Prozentsatz;
                                // Price unit 1 for account-based pricing.
                                zkItem.Preiseinheit = 1;
                            }
                            // Both accounts are copied when either is set, so an empty one
                            // overwrites the type's account with empty.
                            if (!string.IsNullOrEmpty(zkKontoArtikel3.Sachkonto) || !string.IsNullOrEmpty(zkKontoArtikel3.Gegenkonto))
                            {
                                // General ledger account from the entry.
                                zkItem.ZusatzkostenArt.Sachkonto = zkKontoArtikel3.Sachkonto;
                                // Offset account from the entry.
                                zkItem.ZusatzkostenArt.Gegenkonto = zkKontoArtikel3.Gegenkonto;
                            }
                            // The vendor comes from the entry.
                            zkItem.Kreditor = zkKontoArtikel3.Kreditor;
                            // Applies the account-based price and recalculates.
                            RefreshEinzelpreis(man, beleg, belegCalculator, zkItem, false);
                            // Records the created item.
                            retColl.Add(zkItem);
                            // Prevents the contract fallback.
                            zkItemsAdded = true;
                        }

                        // Kein passender KontoArtikel => Zusatzkosten aus dem Rahmenvertrag
                        if (!zkItemsAdded)
                        {
                            // The fallback needs a positive contract id in scope; the list [0]
                            // creates nothing.
                            if (rahmenvertragIdList.Any(r => r > 0))
                            {
                                // Single fallback item for the contract scope.
                                zkItem = AddBelegZusatzkostenItem(man, zkArt, beleg, rahmenvertragIdList, zk);

                                // Copies the area id onto the item's type.
                                zkItem.ZusatzkostenArt.ZusatzkostenBereichId = zkArt.ZusatzkostenBereichId;
                                // No account applies to the fallback item.
                                zkItem.ZusatzkostenKontoId = 0;
                                // No account article either.
                                zkItem.ZusatzkostenKontoArtikelId = 0;
                                // The vendor is the calculator's Versender.
                                zkItem.Kreditor = belegCalculator.Versender;

                                // RAV Zusatzkostendaten als Grundlage für die Preisfindung nutzen
                                if (rahmenvertragIdList.Any(r => r > 0))
                                {
                                    // Only the first positive contract id supplies the values.
                                    int posRavId = rahmenvertragIdList.FirstOrDefault(r => r > 0);
                                    // Forced refresh copies the contract's amount and percentage
                                    // and clears the manual flags.
                                    CopyZusatzkostenFromRahmenvertrag(man, belegCalculator, posRavId, zkItem, true);
                                }

                                // Positions are attached only when the allocation method gave
                                // none.
                                if (zkItem.ZusatzkostenSplit.Count == 0)
                                    AddZusatzkostenSplitItems(man, beleg, zkItem, rahmenvertragIdList);

                                // Recalculates; contract items take values from their contracts
                                // again.
                                RefreshEinzelpreis(man, beleg, belegCalculator, zkItem, false);
                                // Records the fallback item.
                                retColl.Add(zkItem);
                            }
                        }
                        // Leaves the price-finding switch.
                        break;

                    // Items per price list, or one default item.
                    case ZkEnum.ZusatzkostenPreisfindung.NachVersandartLieferbedingung:
                        // Keine Zonen des Kreditors vorhanden => keine Zusatzkosten
                        if (belegCalculator.ZkKreditorAlleZonenList.Count == 0)
                            break;

                        // Set once any price list produced an item.
                        bool zkArtAdded = false;
                        // Price lists for this cost type in the document.
                        IDictionary<int, ZusatzkostenKreditorZonenPreislistenItem> zkKreditorZonenPreislisten = belegCalculator.GetBelegPreislisten(zkArt.Kostenart);                        
                        // Each list may produce one item.
                        foreach (ZusatzkostenKreditorZonenPreislistenItem zkZonenPreisliste in zkKreditorZonenPreislisten.Values)
                        {
                            // Tiers of this list and cost type.
                            IDictionary<int, ZusatzkostenKreditorZonenPreislistenPosItem> zkKreditorZonenPreislistenPos = belegCalculator.ZkKreditorZonenPreislistenPosList.Where(x => x.Value.Kostenart == zkArt.Kostenart && x.Value.PreislistenId == zkZonenPreisliste.Id).ToDictionary(p => p.Value.Id, p => p.Value);

                            // Lists without tiers create no item.
                            if (zkKreditorZonenPreislistenPos.Count == 0)
                                continue;

                            // The item is added to zk and split by its allocation method.
                            zkItem = AddBelegZusatzkostenItem(man, zkArt, beleg, rahmenvertragIdList, zk);

                            // Copies the area id onto the item's type.
                            zkItem.ZusatzkostenArt.ZusatzkostenBereichId = zkArt.ZusatzkostenBereichId;
                            // No account applies.
                            zkItem.ZusatzkostenKontoId = 0;
                            // No account article either.
                            zkItem.ZusatzkostenKontoArtikelId = 0;                            
                            // Starts with the calculator's Versender.
                            zkItem.Kreditor = belegCalculator.Versender;

                            // ZusatzkostenZone ergänzen
                            ZusatzkostenKreditorZonenItem zusatzkostenKreditorZonenItem = ZusatzkostenKreditorZonenItemData.Get(man, zkZonenPreisliste.ZonenId);
                            // A zone not found in master data leaves the vendor as it is.
                            if (zusatzkostenKreditorZonenItem != null)
                            {                                
                                // Zone vendors that are empty or "*" are ignored.
                                if (!string.IsNullOrEmpty(zusatzkostenKreditorZonenItem.Kreditor) && zusatzkostenKreditorZonenItem.Kreditor != "*")
                                {
                                    // The zone's spelling replaces the vendor only when both are
                                    // equal ignoring case; a different zone vendor leaves
                                    // Versender in place.
                                    if (string.Equals(zkItem.Kreditor, zusatzkostenKreditorZonenItem.Kreditor, StringComparison.InvariantCultureIgnoreCase))
                                        zkItem.Kreditor = zusatzkostenKreditorZonenItem.Kreditor;
                                }
                            }

                            // Positions are attached only when the allocation method gave none.
                            if (zkItem.ZusatzkostenSplit.Count == 0)
                                AddZusatzkostenSplitItems(man, beleg, zkItem, rahmenvertragIdList);

                            // Applies the tiered price and recalculates.
                            RefreshEinzelpreis(man, beleg, belegCalculator, zkItem, false);
                            // Records the item of this list.
                            retColl.Add(zkItem);
                            // Prevents the default item below.
                            zkArtAdded = true;
                        }

                        // Keine Preislisten vorhanden, aber Zone enthalten => Standardpreisfindung
                        if (!zkArtAdded)
                        {
                            // Also reached when lists exist but none holds tiers for the type; the
                            // default item is priced by RefreshEinzelpreis alone.
                            zkItem = AddBelegZusatzkostenItem(man, zkArt, beleg, rahmenvertragIdList, zk);

                            // Copies the area id onto the item's type.
                            zkItem.ZusatzkostenArt.ZusatzkostenBereichId = zkArt.ZusatzkostenBereichId;
                            // No account applies.
                            zkItem.ZusatzkostenKontoId = 0;
                            // No account article either.
                            zkItem.ZusatzkostenKontoArtikelId = 0;
                            // The vendor is the calculator's Versender.
                            zkItem.Kreditor = belegCalculator.Versender;                            

                            // Positions are attached only when the allocation method gave none.
                            if (zkItem.ZusatzkostenSplit.Count == 0)
                                AddZusatzkostenSplitItems(man, beleg, zkItem, rahmenvertragIdList);

                            // Applies shipping-based pricing and recalculates.
                            RefreshEinzelpreis(man, beleg, belegCalculator, zkItem, false);
                            // Records the default item.
                            retColl.Add(zkItem);
                        }
                        // Leaves the price-finding switch.
                        break;

                    // Unknown price-finding values are not handled.
                    default:
                        // Reports the unhandled price-finding value.
                        throw new NotSupportedException(string.Format(Resources.errPreisfindungX0nichtUnterstuetzt, zkArt.Preisfindung));
                }

                // Possibly empty, for example for a shipping-based type without vendor zones.
                return retColl;

            }
            catch (Exception ex)
            {
                // Logged before rethrowing.
                TraceLog.LogException(ex);
                // Rethrows the original exception.
                throw;
            }
            // Ende AddBelegZusatzkostenArt
        }

        /// <summary>
        /// Fehlende Belegpositionen in der Split-Tabelle der Zusatzkosten anfügen
        /// </summary>
        /// <param name="man"></param>
        /// <param name="beleg"></param>
        /// <param name="zkItem"></param>
        /// <param name="rahmenvertragIdList"></param>
        private static void AddZusatzkostenSplitItems(Renlarex.OfficeLine.Engine.Mandant man, Beleg beleg, ZusatzkostenItem zkItem, IList<int> rahmenvertragIdList)
        {
            // Only positions of the given contract scope are considered, and of those only article
            // positions get a split; every caller here calls this only when the item has no split
            // yet.
            IList<BelegPosition> belegPositionen = BasicFunctions.GetBelegPositionenByRahmenvertragId(beleg, rahmenvertragIdList);
            // Keeps only article positions.
            IList<BelegPosition> belegPosArtikelList = belegPositionen.Where(x => x.Positionstyp == Positionstyp.Artikel).ToList();

            // One split per article position in scope.
            foreach (BelegPosition belegPos in belegPosArtikelList)
            {
                // Creates the split for the position.
                ZusatzkostenSplitItem split = zkItem.ZusatzkostenSplit.AddSplitItem(man, belegPos);

                // New splits never keep a manual amount, so the later Calculate distributes the
                // total.
                if (split.IstBetragManuell)
                    split.IstBetragManuell = false;
            }
        }

        /// <summary>
        /// Resolves the contract by id, first from the calculator's cache and otherwise from master
        /// data, caching a loaded contract under its own id; returns false when no contract is
        /// found and otherwise the result of the contract-based overload.
        /// </summary>
        private static bool CopyZusatzkostenFromRahmenvertrag(Renlarex.OfficeLine.Engine.Mandant man, BelegCalculator belegCalculator, int rahmenvertragId, ZusatzkostenItem zkItem, bool refreshEinzelpreisManuell)
        {
            // The item must be supplied.
            if (zkItem == null)
                throw new ArgumentNullException("zkItem");

            // Remains null when the contract is neither cached nor in master data.
            RahmenvertragItem rav = null;

            // Rahmenvertrag neu laden?
            if (!belegCalculator.RahmenvertraegeList.ContainsKey(rahmenvertragId))
            {
                // Loaded from master data only when not cached.
                rav = RahmenvertragData.Get(man, rahmenvertragId);
                // The loaded contract is added to the calculator's cache, keyed by its own id.
                if (rav != null && !belegCalculator.RahmenvertraegeList.ContainsKey(rav.Id))
                    belegCalculator.RahmenvertraegeList.Add(rav.Id, rav);
            }

            // Gecachter Rahmenvertrag
            if (rav == null && belegCalculator.RahmenvertraegeList.ContainsKey(rahmenvertragId))
                rav = belegCalculator.RahmenvertraegeList[rahmenvertragId];

            // Unknown contract: nothing copied.
            if (rav == null)
                return false;

            // Delegates to the overload that works on the contract object.
            return CopyZusatzkostenFromRahmenvertrag(man, rav, zkItem, refreshEinzelpreisManuell);
        }

        /// <summary>
        /// Looks for the contract's cost entry of the item's Kostenart, compared ignoring case, and
        /// returns false when there is none. Unless a manual unit price is kept, it copies amount
        /// and percentage and clears the manual unit price, manual item and manual total flags. It
        /// returns true whenever the entry exists, even when a manual price was kept. The price
        /// unit is not touched.
        /// </summary>
        private static bool CopyZusatzkostenFromRahmenvertrag(Renlarex.OfficeLine.Engine.Mandant man, RahmenvertragItem rav, ZusatzkostenItem zkItem, bool refreshEinzelpreisManuell)
        {
            // The contract must be supplied.
            if (rav == null)
                throw new ArgumentNullException("rav");

            // Cost entries stored on this contract.
            RahmenvertragZusatzkostenItems itmZk = BasicFunctions.GetRahmenvertragZusatzkostenItems(man, rav);

            // Zusatzkosten aus Rahmenvertrag..
            RahmenvertragZusatzkostenItem zkRav = itmZk.Values.FirstOrDefault(p => p.Kostenart.Equals(zkItem.Kostenart, StringComparison.InvariantCultureIgnoreCase));
            // No entry for this cost type: nothing copied.
            if (zkRav == null)
                return false;

            // A manual unit price is only replaced when the refresh is forced.
            if (!zkItem.IstEinzelpreisManuell || zkItem.IstEinzelpreisManuell & refreshEinzelpreisManuell)
            {                
                // Preise aus dem Rahmenvertrag übernehmen
                if (!zkItem.Betrag.Equals(zkRav.Betrag)) zkItem.Betrag = zkRav.Betrag;
                // Each value is only assigned when it differs.
                if (!zkItem.Prozentsatz.Equals(zkRav.Prozentsatz)) zkItem.Prozentsatz = zkRav.Prozentsatz;

                // The manual unit price flag is cleared.
                if (zkItem.IstEinzelpreisManuell)
                    zkItem.IstEinzelpreisManuell = false;

                // The manual item flag is cleared too.
                if (zkItem.IstManuell)
                    zkItem.IstManuell = false;

                // A manual total is reset as well, so the next calculation derives the total
                // again.
                if (zkItem.IstGesamtBetragManuell)
                {
                    if (zkItem.IstGesamtBetragManuell)
                        zkItem.IstGesamtBetragManuell = false;
                }
            }

            // True signals that the contract supplied data, which makes RefreshEinzelpreis skip
            // its own price finding.
            return true;
        }

        #endregion

        #region Dispose.

        /// <summary>
        /// Clears and releases the calculator, error info and parameter bag exactly once; the lazy
        /// getters would create new error info and a new bag if read afterwards.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            // A second call returns at once.
            if (_disposed)
                return;

            // Managed members are cleared only for an explicit Dispose.
            if (disposing)
            {
                // Clears the cached calculator and drops the reference.
                if (_belegCalculator != null)
                { 
                    _belegCalculator.Clear();
                    _belegCalculator = null;
                }

                // Clears the error info and drops the reference.
                if (_errors != null)
                {
                    _errors.Clear();
                    _errors = null;
                }

                // Clears the parameter bag and drops the reference.
                if (_properties != null)
                {
                    _properties.Clear();
                    _properties = null;
                }
            }

            // Set even when disposing is false, so the cleanup cannot run later.
            _disposed = true;
        }

        /// <summary>
        /// Runs the managed cleanup and suppresses finalization for this object.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion
    }
}
