using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;
using belnetor.Sage100.Integration.Logging;
using belnetor.OfficeLine.Integration;
using belnetor.Sage100.Wawi.Zusatzkosten.DataAccess;
using belnetor.Sage100.Wawi.Zusatzkosten.Entities;
using belnetor.Sage100.Wawi.Zusatzkosten.Properties;
using belnetor.Sage100.Wawi.Zusatzkosten.Helper;

namespace belnetor.Sage100.Wawi.Zusatzkosten.Helper
{
    #region BuchungsManager

    /// <summary>
    /// BuchungsManager
    /// </summary>
    public class BuchungsManager : IDisposable
    {
        #region Privates

        /// <summary>
        /// Mandant passed to Initialize; every data-access call and every connection or transaction
        /// check goes through it, and Dispose sets it to null.
        /// </summary>
        private Renlarex.OfficeLine.Engine.Mandant _man;
        /// <summary>
        /// Fibu posting being edited; it may be null when the manager works from a
        /// ZusatzkostenBuchungsErfassung alone, and the memo, account and ID lookups branch on that
        /// null.
        /// </summary>
        private Buchung _buchung;

        /// <summary>
        /// Backing field for Errors; Initialize replaces it with a new instance and the getter
        /// recreates it when null.
        /// </summary>
        private ApplicationStateInfo _errors;

        /// <summary>
        /// Provision OPs of the creditor; items can be plain ZusatzkostenRueckstellungenItem or
        /// TZusatzkostenRueckstellungenItem rows that point back to the original OP through
        /// RueckstellungsId.
        /// </summary>
        private IList<ZusatzkostenRueckstellungenItem> _zkRueckstellungenOp;
        /// <summary>
        /// Provision and dissolution postings of all loaded OPs, told apart by IstRueckstellung and
        /// IstAufloesung, plus the dissolutions added by CreateAufloesungsBuchung with Id 0 until
        /// saved.
        /// </summary>
        private IList<ZusatzkostenRueckstellungsBuchungenItem> _zkRueckstellungen;

        // item list for reverse
        private IList<ZusatzkostenRueckstellungenItem> _zkRueckstellungenOpStorniert = new List<ZusatzkostenRueckstellungenItem>();
        /// <summary>
        /// Copies of postings whose FibuTan equals the reversed TAN, flagged IstStorniert with
        /// their amount unchanged; filled by RueckstellungsOpReverse.
        /// </summary>
        private IList<ZusatzkostenRueckstellungsBuchungenItem> _zkRueckstellungenStorniert = new List<ZusatzkostenRueckstellungsBuchungenItem>();
        /// <summary>
        /// New OP copies for a reverse, carrying the new TAN and the new Erfassungs-ID; saved after
        /// the cancelled OPs by RueckstellungenReverseSave.
        /// </summary>
        private IList<ZusatzkostenRueckstellungenItem> _zkRueckstellungenOpReverse = new List<ZusatzkostenRueckstellungenItem>();
        /// <summary>
        /// Negated copies of the reversed postings with FibuTan and BuchungserfassungTan set to the
        /// new TAN, to be saved as new records.
        /// </summary>
        private IList<ZusatzkostenRueckstellungsBuchungenItem> _zkRueckstellungenReverse = new List<ZusatzkostenRueckstellungsBuchungenItem>();
        // postings of each cancelled/reverse OP
        private IDictionary<ZusatzkostenRueckstellungenItem, IList<ZusatzkostenRueckstellungsBuchungenItem>> _zkRueckstellungenJeOpReverse = new Dictionary<ZusatzkostenRueckstellungenItem, IList<ZusatzkostenRueckstellungsBuchungenItem>>();

        // transactions for fibu
        private IList<Transaktion> _fibuAusbuchungenTransactions = new List<Transaktion>();

        private Buchungen _rueckstellungen;
        private Buchungen _aufloesungen;

        /// <summary>
        /// Set by CreateAufloesungsBuchungen when a write-off of the OP was requested; only Clear
        /// resets it.
        /// </summary>
        private bool _zkRueckstellungenOpAusbuchen;

        private string _sessionName;

        /// <summary>
        /// Cached Erfassungs-ID from CreateBuchungsErfassungsId; GetBuchungsErfassungsId uses it
        /// only while _buchung is null, and Clear resets it to 0.
        /// </summary>
        private int _buchungsErfassungsId;

        /// <summary>
        /// Posting capture used instead of _buchung for memo and accounts when no Buchung was
        /// given.
        /// </summary>
        private ZusatzkostenBuchungsErfassung _zkBuchungsErfassung;

        #endregion

        #region Constructor

        /// <summary>
        /// Default Constructor
        /// </summary>
        public BuchungsManager()
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="buchung">Buchung</param>
        public BuchungsManager(Mandant man, Buchung buchung)
        {
            // Both are required here, unlike the three-argument constructor, which accepts a null
            // Buchung when a capture is given.
            if (man == null) throw new ArgumentNullException("man");
            if (buchung == null) throw new ArgumentNullException("buchung");

            Initialize(man, buchung);
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="buchung">Buchung</param>
        /// <param name="zkBuchungsErfassung">Zusatzkosten-Buchungserfassung</param>
        public BuchungsManager(Mandant man, Buchung buchung, ZusatzkostenBuchungsErfassung zkBuchungsErfassung)
        {
            if (man == null) throw new ArgumentNullException("man");
            // At least one source of memo and accounts must exist; the Mandant is required in all
            // cases.
            if (buchung == null && zkBuchungsErfassung == null) throw new ArgumentNullException("zkBuchungsErfassung");

            Initialize(man, buchung, zkBuchungsErfassung);
        }

        #endregion

        #region Properties

        /// <summary>
        /// Mandant
        /// </summary>
        public Mandant Mandant
        {
            get { return _man; }
        }

        /// <summary>
        /// Buchung
        /// </summary>
        public Buchung Buchung
        {
            get { return _buchung; }
        }

        /// <summary>
        /// ZkBuchungsErfassung
        /// </summary>
        public ZusatzkostenBuchungsErfassung ZkBuchungsErfassung
        {
            get { return _zkBuchungsErfassung; }
        }

        /// <summary>
        /// Errors
        /// </summary>
        public ApplicationStateInfo Errors
        {
            // Lazy creation means callers never get null, even after Errors was set to null or the
            // object was disposed.
            get { return _errors ?? (_errors = new ApplicationStateInfo()); }
            set { _errors = value; }
        }

        /// <summary>
        /// Rueckstellungen
        /// </summary>
        public Buchungen Rueckstellungen
        {
            // Created on first access; no method shown here fills it, and Clear and Dispose empty
            // it.
            get { return _rueckstellungen ?? (_rueckstellungen = new Buchungen()); }
        }

        /// <summary>
        /// Aufloesungen
        /// </summary>
        public Buchungen Aufloesungen
        {
            get { return _aufloesungen ?? (_aufloesungen = new Buchungen()); }
        }

        /// <summary>
        /// fibu-transaktionen
        /// </summary>
        public IList<Transaktion> FibuAusbuchungenTransactions
        {
            // Queue of reversal transactions built by CreateFibuRueckstellungReverse;
            // ExecuteBuchungBeforeSave writes them, and the getter recreates the list after
            // Dispose set it to null.
            get { return _fibuAusbuchungenTransactions ?? (_fibuAusbuchungenTransactions = new List<Transaktion>()); }
        }

        /// <summary>
        /// ZkRueckstellungenOpAusbuchen
        /// </summary>
        public bool ZkRueckstellungenOpAusbuchen
        {
            // Read by callers after CreateAufloesungsBuchungen to learn whether a write-off was
            // requested.
            get { return _zkRueckstellungenOpAusbuchen; }
            set { _zkRueckstellungenOpAusbuchen = value; }
        }

        /// <summary>
        /// ZkRueckstellungenOp
        /// </summary>
        public IList<ZusatzkostenRueckstellungenItem> ZkRueckstellungenOp
        {
            // Filled in place by BuchungsManagerData.ReadKreditorRueckstellungenOpMitBuchungen, so
            // the same list instance is kept across reads and Clear.
            get { return _zkRueckstellungenOp ?? (_zkRueckstellungenOp = new List<ZusatzkostenRueckstellungenItem>()); }
        }

        /// <summary>
        /// ZkRueckstellungen
        /// </summary>
        public IList<ZusatzkostenRueckstellungsBuchungenItem> ZkRueckstellungen
        {
            // Filled together with ZkRueckstellungenOp by the same read; CreateAufloesungsBuchung
            // appends new dissolutions to it.
            get { return _zkRueckstellungen ?? (_zkRueckstellungen = new List<ZusatzkostenRueckstellungsBuchungenItem>()); }
        }

        /// <summary>
        /// ZkRueckstellungenOpStorniert
        /// </summary>
        public IList<ZusatzkostenRueckstellungenItem> ZkRueckstellungenOpStorniert
        {
            // The four reverse lists are rebuilt on each ExecuteTransaktionReverse and read back
            // by RuckstellungenReverseSaveItems to decide which postings belong to which OP.
            get { return _zkRueckstellungenOpStorniert ?? (_zkRueckstellungenOpStorniert = new List<ZusatzkostenRueckstellungenItem>()); }
        }

        /// <summary>
        /// ZkRueckstellungenStorniert
        /// </summary>
        public IList<ZusatzkostenRueckstellungsBuchungenItem> ZkRueckstellungenStorniert
        {
            get { return _zkRueckstellungenStorniert ?? (_zkRueckstellungenStorniert = new List<ZusatzkostenRueckstellungsBuchungenItem>()); }
        }

        /// <summary>
        /// ZkRueckstellungenOpReverse
        /// </summary>
        public IList<ZusatzkostenRueckstellungenItem> ZkRueckstellungenOpReverse
        {
            get { return _zkRueckstellungenOpReverse ?? (_zkRueckstellungenOpReverse = new List<ZusatzkostenRueckstellungenItem>()); }
        }

        /// <summary>
        /// ZkRueckstellungenReverse
        /// </summary>
        public IList<ZusatzkostenRueckstellungsBuchungenItem> ZkRueckstellungenReverse
        {
            get { return _zkRueckstellungenReverse ?? (_zkRueckstellungenReverse = new List<ZusatzkostenRueckstellungsBuchungenItem>()); }
        }
        #endregion

        #region Methods

        /// <summary>
        /// Initialize
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="buchg">Buchung</param>
        public void Initialize(Mandant man, Buchung buchg)
        {
            // Delegates with a null capture, so here a Buchung is always required.
            if (man == null) throw new ArgumentNullException("man");
            if (buchg == null) throw new ArgumentNullException("buchg");

            Initialize(man, buchg, null);
        }

        /// <summary>
        /// Initialize
        /// </summary>
        /// <param name="man">Mandant</param>
        /// <param name="buchg">Buchung</param>
        /// <param name="zkBuchungsErfassg">Buchungserfassung</param>
        public void Initialize(Mandant man, Buchung buchg, ZusatzkostenBuchungsErfassung zkBuchungsErfassg)
        {
            if (man == null) throw new ArgumentNullException("man");
            if (buchg == null && zkBuchungsErfassg == null) throw new ArgumentNullException("zkBuchungsErfassg");

            // Only the references are stored; the loaded lists and the cached Erfassungs-ID stay
            // as they were, so a manager reused for another posting needs Clear first.
            _man = man;
            _buchung = buchg;
            _zkBuchungsErfassung = zkBuchungsErfassg;

            // A new instance rather than Clear, so an ApplicationStateInfo a caller obtained
            // earlier through Errors keeps its messages.
            _errors = new ApplicationStateInfo();
        }

        /// <summary>
        /// Clear
        /// </summary>
        public void Clear()
        {
            // Lists are emptied in place and keep their instances; the reverse dictionary is not
            // touched here, ExecuteTransaktionReverse clears it itself.
            _zkRueckstellungenOpAusbuchen = false;

            if (_errors != null) _errors.Clear();
            if (_zkRueckstellungenOp != null) _zkRueckstellungenOp.Clear();
            if (_zkRueckstellungen != null) _zkRueckstellungen.Clear();
            if (_zkRueckstellungenOpStorniert != null) _zkRueckstellungenOpStorniert.Clear();
            if (_zkRueckstellungenStorniert != null) _zkRueckstellungenStorniert.Clear();
            if (_zkRueckstellungenOpReverse != null) _zkRueckstellungenOpReverse.Clear();
            if (_zkRueckstellungenReverse != null) _zkRueckstellungenReverse.Clear();
            if (_rueckstellungen != null) _rueckstellungen.Clear();
            if (_aufloesungen != null) _aufloesungen.Clear();
            if (_fibuAusbuchungenTransactions != null) _fibuAusbuchungenTransactions.Clear();

            // With the cache at 0, GetBuchungsErfassungsId falls back to the user property or the
            // memo.
            _buchungsErfassungsId = 0;
        }

        #region Executes

        /// <summary>
        /// ExecuteBuchungClear.
        /// </summary>
        /// <param name="fibuBuchung">FibuBuchung</param>
        public void ExecuteBuchungClear(Buchung fibuBuchung)
        {
            // The posting argument is ignored; the whole in-memory state is reset.
            Clear();
        }

        /// <summary>
        /// ExecuteBuchungConfirm
        /// </summary>
        /// <param name="fibuBuchung">FibuBuchung</param>
        /// <param name="buchungErrors">BuchungsErrors</param>
        public void ExecuteBuchungConfirm(Buchung fibuBuchung, ApplicationStateInfo buchungErrors)
        {
            try
            {
                if (BasicFunctions.IsDebugMode()) Debug.Assert(false, "TODO: BuchungsManager.ExecuteBuchungConfirm");
            }
            catch (Exception ex)
            {
                // Every method here logs through TraceLog and rethrows with a bare throw, so the
                // host still sees the failure with its original stack trace.
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ExecuteBuchungLoad
        /// </summary>
        /// <param name="fibuBuchung">FibuBuchung</param>
        /// <param name="tan">TAN</param>
        public void ExecuteBuchungLoad(Buchung fibuBuchung, int tan)
        {
            try
            {
                // A TAN of zero or less means no stored posting, so nothing is loaded.
                if (tan <= 0) return;

                // Without an Erfassungs-ID in the user property or memo, the posting has no
                // provision data attached.
                if (GetBuchungsErfassungsId() <= 0) return;

                // evtl. Rückstellglied-Items löschen
                if (ZkRueckstellungenOp.Count > 0) ZkRueckstellungenOp.Clear();
                // The lists are emptied first so they hold only what the following read returns
                // for this Erfassungs-ID.
                if (ZkRueckstellungen.Count > 0) ZkRueckstellungen.Clear();

                // fibu-transaktionen
                if (FibuAusbuchungenTransactions.Count > 0) FibuAusbuchungenTransactions.Clear();

                // --- erfasste Aufloesungsbuchungen aus Buchungserfassung lesen
                ReadAufloesungsbuchungenFromBuchungserfassung(0, GetBuchungsErfassungsId());
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ExecuteBuchungBeforeSave
        /// </summary>
        /// <param name="fibuBuchung">FibuBuchung</param>
        /// <param name="tan">TAN</param>
        public void ExecuteBuchungBeforeSave(Buchung fibuBuchung, int tan)
        {
            // Runs inside the host's save: reload the capture rows, write their dissolutions to
            // the original records (which queues Fibu reversals), then write the queued
            // transactions; the last step must come after the write-back because that fills the
            // queue.
            try
            {
                // ohne Buchungserfassungs-ID = ist alles unbedeutend
                if (GetBuchungsErfassungsId() <= 0) return;

                // Security App prüfen
                ApplicationStateInfo asi = new ApplicationStateInfo();
                // On a failed license check the messages go to Errors and the method returns
                // without throwing, so only a caller that reads Errors learns of it.
                if (!LicenseProvider.LicValid(_man, ZkEnum.SecurityApps.SecurityAppZusatzkostenPreiskalkulation, true, ref asi))
                {
                    TraceLog.LogError(asi.GetDescriptionSummary());
                    asi.CopyTo(Errors);
                    return;
                }

                // Nothing is written while an open transaction is already flagged PendingRollback.
                if (_man.MainDevice.GenericConnection.TransactionLevel > 0)
                {
                    if (_man.MainDevice.GenericConnection.PendingRollback)
                        return;
                }

                // evtl. Rückstellglied-Items löschen
                if (ZkRueckstellungenOp.Count > 0) ZkRueckstellungenOp.Clear();
                if (ZkRueckstellungen.Count > 0) ZkRueckstellungen.Clear();

                // fibu-transaktionen
                if (FibuAusbuchungenTransactions.Count > 0) FibuAusbuchungenTransactions.Clear();

                // --- erfasste Aufloesungsbuchungen aus Buchungserfassung lesen
                ReadAufloesungsbuchungenFromBuchungserfassung(0, GetBuchungsErfassungsId());

                // --- erfasste Aufloesungsbuchungen in Rückstellungsbuchungen speichern
                SaveAufloesungsbuchungenFromBuchungserfassungToRueckstellungsBuchungen();

                // fibu rueckstellung reverse
                if (FibuAusbuchungenTransactions.Count > 0)
                {
                    foreach (Transaktion item in FibuAusbuchungenTransactions)
                    {
                        // Null entries and transactions without a Buchung are skipped rather than
                        // failing the save.
                        if (item == null) continue;

                        if (item.Buchung == null) continue;

                        // Update returns the new transaction ID; 0 is treated as failure, the
                        // Mandant's messages are moved into Errors and cleared there, and the
                        // throw stops the remaining queued transactions.
                        int transactionId = item.Update(true);
                        if (transactionId == 0)
                        {
                            _man.ApplicationStateInfo.CopyTo(Errors);
                            _man.ApplicationStateInfo.Clear();
                            throw new OfficeLineException(Resources.errBuchungSpeichernFehlgeschlagen);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ExecuteBuchungAfterSave
        /// </summary>
        /// <param name="fibuBuchung">FibuBuchung</param>
        /// <param name="tan">TAN</param>
        public void ExecuteBuchungAfterSave(Buchung fibuBuchung, int tan)
        {
            // After the host saved the posting, the TAN is known and is stamped onto the capture
            // rows and the original records of every OP that has dissolutions.
            try
            {
                // ohne Buchungserfassungs-ID = ist alles unbedeutend
                if (GetBuchungsErfassungsId() <= 0) return;

                // PendingRollback
                if (_man.MainDevice.GenericConnection.TransactionLevel > 0)
                {
                    if (_man.MainDevice.GenericConnection.PendingRollback)
                        return;
                }

                // erfasste Aufloesungsbuchungen/Rueckstellbuchungen OP aktualisieren

                foreach (ZusatzkostenRueckstellungenItem zkRueckstellungenOpItem in ZkRueckstellungenOp)
                {
                    // Only dissolution postings count; an OP without any is not touched.
                    IList<ZusatzkostenRueckstellungsBuchungenItem> zkRueckstellungenItems =
                        ZkRueckstellungen.Where(p => p.RueckstellungsOpId == zkRueckstellungenOpItem.Id && p.IstAufloesung).ToList();
                    if (zkRueckstellungenItems.Count > 0)
                    {
                        // A T item is a capture row; its original OP is rebuilt as a plain item
                        // whose Id is the T item's RueckstellungsId. A plain item is already the
                        // original and is used as is.
                        TZusatzkostenRueckstellungenItem zkRueckstellungenOpItemAdd = zkRueckstellungenOpItem as TZusatzkostenRueckstellungenItem;
                        ZusatzkostenRueckstellungenItem zkRueckstellungenOpItemCopy;
                        if (zkRueckstellungenOpItemAdd == null)
                            zkRueckstellungenOpItemCopy = zkRueckstellungenOpItem;
                        else
                        {
                            zkRueckstellungenOpItemCopy = new ZusatzkostenRueckstellungenItem(zkRueckstellungenOpItemAdd);
                            zkRueckstellungenOpItemCopy.SetId(zkRueckstellungenOpItemAdd.RueckstellungsId);
                        }
                        if (zkRueckstellungenOpItemCopy.Id == 0)
                            Debug.Assert(false, " TODO OP-ID sollte nie leer sein, da vom Kreditor gelesen: BuchungsManager.ExecuteBuchungAfterSave ");

                        if (zkRueckstellungenOpItemAdd != null)
                        {
                            // die id fehlt, saven und in der zeile id ergänzen

                            bool zkRueckstellungenOpSave = false;
                            // Id 0 on the T item means the capture row was never saved.
                            if (zkRueckstellungenOpItemAdd.Id == 0)
                                zkRueckstellungenOpSave = true;

                            // wenn BuchungTan nicht zugewiesen
                            if (tan > 0 && zkRueckstellungenOpItemAdd.BuchungserfassungTan == 0)
                                zkRueckstellungenOpItemAdd.BuchungserfassungTan = tan;

                            if (zkRueckstellungenOpSave)
                            {
                                // The original is saved first so it has an Id, that Id is stored
                                // as the link on the T item, then the T item is saved, so the link
                                // always points to a stored record.
                                ZusatzkostenRueckstellungenData.Save(Mandant, zkRueckstellungenOpItemCopy, false);
                                zkRueckstellungenOpItemAdd.RueckstellungsId = zkRueckstellungenOpItemCopy.Id;
                                ZusatzkostenRueckstellungenData.Save(Mandant, zkRueckstellungenOpItemAdd, true);
                            }
                            else
                            {
                                // An already saved capture row only gets its TAN updated.
                                ZusatzkostenRueckstellungenData.UpdateRueckstellungFibuTan(_man, zkRueckstellungenOpItemAdd.Id, zkRueckstellungenOpItemAdd.BuchungserfassungTan, true);
                            }
                        }

                        foreach (ZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItem in zkRueckstellungenItems)
                        {
                            TZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItemAdd = zkRueckstellungsBuchungenItem as TZusatzkostenRueckstellungsBuchungenItem;
                            ZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItemCopy;
                            if (zkRueckstellungsBuchungenItemAdd == null)
                                zkRueckstellungsBuchungenItemCopy = zkRueckstellungsBuchungenItem;
                            else
                            {
                                // The plain copy takes the original posting's Id from
                                // RueckstellungsBuchungsId and its OP Id from the original OP
                                // copy.
                                zkRueckstellungsBuchungenItemCopy = new ZusatzkostenRueckstellungsBuchungenItem(zkRueckstellungsBuchungenItemAdd);
                                zkRueckstellungsBuchungenItemCopy.SetId(zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId, zkRueckstellungenOpItemCopy.Id);
                            }

                            // nur aktualisieren, wenn die Tans noch nicht vollständig zugewiesen sind
                            if (!(zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId != 0 && zkRueckstellungsBuchungenItemAdd.BuchungserfassungTan == tan) || zkRueckstellungsBuchungenItemAdd.FibuTan != tan)
                            {
                                // wenn BuchungTan nicht zugewiesen
                                if (tan > 0 && zkRueckstellungsBuchungenItemAdd.BuchungserfassungTan == 0)
                                    zkRueckstellungsBuchungenItemAdd.BuchungserfassungTan = tan;

                                // wenn FibuTan nicht zugewiesen
                                if (tan > 0 && zkRueckstellungsBuchungenItemAdd.FibuTan == 0)
                                {
                                    // FibuTan is set on both the capture row and the original so
                                    // both refer to the same Fibu transaction.
                                    zkRueckstellungsBuchungenItemAdd.FibuTan = tan;
                                    zkRueckstellungsBuchungenItemCopy.FibuTan = tan;
                                }

                                // The capture row is updated with both TANs; the original with its
                                // FibuTan and 0 as the second TAN, with the last flag false
                                // instead of true.
                                RueckstellHelperData.UpdateRueckstellungsBuchungFibuTan(_man, zkRueckstellungsBuchungenItemAdd.Id, zkRueckstellungsBuchungenItemAdd.FibuTan, zkRueckstellungsBuchungenItemAdd.BuchungserfassungTan, true);
                                RueckstellHelperData.UpdateRueckstellungsBuchungFibuTan(_man, zkRueckstellungsBuchungenItemCopy.Id, zkRueckstellungsBuchungenItemCopy.FibuTan, 0, false);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors, for MandantEvents
                Errors.AppendError(25020, String.Format(Resources.errBuchung_speichern_fehlgeschlagen_X0, ex.Message));
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ExecuteTransaktionDelete
        /// </summary>
        /// <param name="transaktion">Transaktion</param>
        /// <param name="tan">TAN der ZusatzkostenId</param>
        public void ExecuteTransaktionDelete(Transaktion transaktion, int tan)
        {
            try
            {
                // A zero TAN or a missing transaction means there is nothing of this module to
                // check.
                if (tan == 0) return;

                if (transaktion == null) return;

                if (BasicFunctions.IsDebugMode()) Debug.Assert(false, "TODO: BuchungsManager.ExecuteTransaktionDelete");

                if (GetBuchungsErfassungsId() <= 0) return;

                // Any loaded posting blocks the delete, provision or dissolution, so the result
                // depends on what the last read left in ZkRueckstellungen.
                if (ZkRueckstellungen.Count > 0)
                    throw new OfficeLineException(25020, String.Format(Resources.errBuchungLoeschenAufloesungsBuchungenErfasst, ""));
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ExecuteTransaktionPost
        /// </summary>
        /// <param name="transaktion">Transaktion</param>
        /// <param name="tan">TAN der ZusatzkostenId</param>
        /// <param name="post">post</param>
        public void ExecuteTransaktionPost(Transaktion transaktion, int tan, bool post)
        {
            try
            {
                // Same guards as the other transaction hooks.
                if (tan == 0) return;

                if (transaktion == null) return;

                if (BasicFunctions.IsDebugMode()) Debug.Assert(false, "TODO: BuchungsManager.ExecuteTransaktionPost");

                if (GetBuchungsErfassungsId() <= 0) return;

                // evtl. Rückstellglied-Items löschen
                if (ZkRueckstellungenOp.Count > 0) ZkRueckstellungenOp.Clear();
                // After posting, the loaded rows and queued transactions are dropped; the next
                // load reads them again.
                if (ZkRueckstellungen.Count > 0) ZkRueckstellungen.Clear();

                // fibu-transaktionen
                if (FibuAusbuchungenTransactions.Count > 0) FibuAusbuchungenTransactions.Clear();
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ExecuteTransaktionReverse
        /// </summary>
        /// <param name="tan">TAN</param>
        /// <param name="tan2">TAN2</param>
        public void ExecuteTransaktionReverse(int tan, int tan2)
        {
            // tan is the capture TAN being reversed, tan2 the TAN of the new capture created by
            // the reverse.
            try
            {
                // tan : Buchungserfassungstan die reversed wird
                if (tan == 0) return;
                // tan2: die neue Buchungserfassungstan durch reverse
                if (tan2 == 0) return;

                if (BasicFunctions.IsDebugMode()) Debug.Assert(false, "TODO: BuchungsManager.ExecuteTransaktionReverse");

                if (GetBuchungsErfassungsId() <= 0) return;

                // neue ZusatzkostenBuchungserfassungID für reverse
                int buchungsErfassungsIdReverse = CreateBuchungsErfassungsIdTan();

                // The reverse lists and the OP-to-postings map are reset so each reverse saves
                // only its own copies.
                if (ZkRueckstellungenOpStorniert.Count > 0) ZkRueckstellungenOpStorniert.Clear();
                if (ZkRueckstellungenStorniert.Count > 0) ZkRueckstellungenStorniert.Clear();
                if (ZkRueckstellungenOpReverse.Count > 0) ZkRueckstellungenOpReverse.Clear();
                if (ZkRueckstellungenReverse.Count > 0) ZkRueckstellungenReverse.Clear();
                _zkRueckstellungenJeOpReverse.Clear();
                // Works on the OPs already in memory; only rows whose BuchungserfassungTan equals
                // tan are reversed, so the OPs must have been loaded before, for example by
                // ExecuteBuchungLoad. The collected copies are then saved in one transaction.
                foreach (ZusatzkostenRueckstellungenItem zkRueckstellungenOpItem in ZkRueckstellungenOp)
                {
                    TZusatzkostenRueckstellungenItem item = zkRueckstellungenOpItem as TZusatzkostenRueckstellungenItem;
                    if (item.BuchungserfassungTan == tan)
                        RueckstellungsOpReverse(item, tan, tan2, buchungsErfassungsIdReverse);
                    else
                        continue;
                }

                // SAVE reverse items
                RueckstellungenReverseSave(tan2, buchungsErfassungsIdReverse);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ExecuteTransaktionUpdate
        /// </summary>
        /// <param name="transaktion">Transaktion</param>
        /// <param name="tan">TAN</param>
        public void ExecuteTransaktionUpdate(Transaktion transaktion, int tan)
        {
            try
            {
                if (tan == 0) return;

                if (transaktion == null) return;

                if (BasicFunctions.IsDebugMode()) Debug.Assert(false, "TODO: BuchungsManager.ExecuteTransaktionUpdate");

                if (GetBuchungsErfassungsId() <= 0) return;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion

        /// <summary>
        /// ReadKreditorRueckstellungen
        /// </summary>
        /// <param name="auchAusgebuchte">auch ausgebuchte</param>
        public void ReadKreditorRueckstellungen(bool auchAusgebuchte)
        {
            // The creditor is taken from the Buchung's Haben account, so this overload needs a
            // Buchung.
            ReadKreditorRueckstellungen(auchAusgebuchte, Buchung.KontoHaben.Kontonummer);
        }
        /// <summary>
        /// ReadKreditorRueckstellungen
        /// </summary>
        /// <param name="auchAusgebuchte">auch ausgebuchte</param>
        /// <param name="kreditor">Kreditor-Nr.</param>
        public void ReadKreditorRueckstellungen(bool auchAusgebuchte, string kreditor)
        {
            try
            {
                // lade Liste der OP für den Kreditoren
                ZkRueckstellungenOp.Clear();
                ZkRueckstellungen.Clear();
                FibuAusbuchungenTransactions.Clear();
                // Lists are emptied and refilled in place; the two false/0 arguments ask for
                // creditor rows rather than rows of a capture.
                BuchungsManagerData.ReadKreditorRueckstellungenOpMitBuchungen(_man, kreditor, ZkRueckstellungenOp, ZkRueckstellungen, auchAusgebuchte, false, 0, 0);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// CreateBuchungsErfassungsId
        /// </summary>
        public void CreateBuchungsErfassungsId()
        {
            try
            {
                // A new ID is drawn, cached, written into the user property when a Buchung exists
                // and always into the memo, so GetBuchungsErfassungsId can find it again from
                // either place.
                int id = CreateBuchungsErfassungsIdTan();
                _buchungsErfassungsId = id;

                if (_buchung != null)
                    Buchung.UserProperties["USER_ZusatzkostenErfassungID"].Value = id;

                // Buchungsmemo
                SetZusatzkostenErfassungIdToBuchungsmemo(id);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// CreateBuchungsErfassungsIdTan
        /// </summary>
        /// <returns>CreateBuchungsErfassungsIdTan</returns>
        private int CreateBuchungsErfassungsIdTan()
        {
            try
            {
                // Draws the next number from the numbering helper under the key
                // "abaZusatzkostenErfassungID"; the public CreateBuchungsErfassungsId and
                // ExecuteTransaktionReverse both use it.
                return belnetor.OfficeLine.Integration.BasicFunctions.GetBelnetorTan(_man, "abaZusatzkostenErfassungID", 1);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// GetBuchungsErfassungsId
        /// </summary>
        /// <returns>GetBuchungsErfassungsId</returns>
        public int GetBuchungsErfassungsId()
        {
            // Without a Buchung the cache is used first, then the capture memo. Example: cache 0
            // and a memo holding ID 42 give 42.
            if (_buchung == null)
            {
                if (_buchungsErfassungsId > 0) return _buchungsErfassungsId;

                int value = GetZusatzkostenErfassungIdFromBuchungsmemo();
                return value;
            }

            // With a Buchung the cache is not consulted; a nonzero user property wins, otherwise
            // the Buchung memo is parsed, and 0 means no ID.
            int ergebnis = ConversionHelper.ToInt32(Buchung.UserProperties["USER_ZusatzkostenErfassungID"].Value);
            if (ergebnis != 0) return ergebnis;

            ergebnis = GetZusatzkostenErfassungIdFromBuchungsmemo();
            return ergebnis;
        }

        /// <summary>
        /// CreateAufloesungsBuchungen
        /// </summary>
        /// <param name="rueckstellungsOpId">RückstellungsBuchungs-ID</param>
        /// <param name="betragEw">Auflösungsbetrag</param>
        /// <param name="buchungsdatum">Buchungsdatum</param>
        /// <param name="opAusbuchen">OP-Ausbuchung</param>
        /// <returns>AufloesungsBuchungen</returns>
        public IList<ZusatzkostenRueckstellungsBuchungenItem> CreateAufloesungsBuchungen(int rueckstellungsOpId, decimal betragEw, DateTime buchungsdatum, bool opAusbuchen)
        {
            try
            {
                // The OP must be in the loaded list; an Id from another creditor is rejected.
                if (!ZkRueckstellungenOp.Any(p => p.Id == rueckstellungsOpId)) throw new OfficeLineException(25020, "Rückstellungs-OP ungültig");

                // The OP needs at least one non-cancelled posting that reached Fibu (FibuTan > 0).
                if (!ZkRueckstellungen.Any(p => p.RueckstellungsOpId == rueckstellungsOpId && !p.IstStorniert && p.FibuTan > 0))
                    throw new OfficeLineException(25020, "keine offenen fibu-wirksamen Rückstellungen vorhanden");

                // Rückstellungsbuchung lesen
                ZusatzkostenRueckstellungenItem rueckstellungOp = null;
                // An OP that was already written off at load time and still is gets filtered out
                // here.
                IList<ZusatzkostenRueckstellungenItem> itemOp = ZkRueckstellungenOp.Where(p => p.Id == rueckstellungsOpId && !(p.IstAusgebuchtLoad && p.IstAusgebucht)).ToList();
                if (itemOp.Count > 0) rueckstellungOp = itemOp[0];

                if (rueckstellungOp == null) throw new OfficeLineException(25020, "Rückstellungs-OP ist ungültig");

                if (rueckstellungOp.IstAusgebucht && rueckstellungOp.IstAusgebuchtLoad)
                    throw new OfficeLineException(25020, Resources.errAusgebuchteRueckstellungenNichtUnterstuetzt1);

                // liste der erstellten Buchungen
                List<ZusatzkostenRueckstellungsBuchungenItem> aufloesungsBuchungen = new List<ZusatzkostenRueckstellungsBuchungenItem>();

                // Open rest is the provided total minus the dissolved total, for example
                // SRueckstellungsbetrag 900 minus SAufloesungsbetrag 100 gives 800.
                decimal rueckstellungenRest = rueckstellungOp.SRueckstellungsbetrag - rueckstellungOp.SAufloesungsbetrag;

                decimal betragErstellt = decimal.Zero;

                // Nothing open returns an empty list and leaves the write-off flag unchanged.
                if (rueckstellungenRest <= decimal.Zero)
                    return aufloesungsBuchungen;

                // von den Rückstellungsbuchungen
                IList<ZusatzkostenRueckstellungsBuchungenItem> itemRueckstellung = ZkRueckstellungen.Where(p => p.RueckstellungsOpId == rueckstellungOp.Id && p.IstRueckstellung && p.Id > 0 && !p.IstStorniert && p.FibuTan > 0).ToList();
                // Candidates are saved, non-cancelled, Fibu-effective provisions of the OP,
                // consumed in list order until the rest or the requested amount is used up.
                foreach (ZusatzkostenRueckstellungsBuchungenItem rueckstellung in itemRueckstellung)
                {
                    // Restbetrag?
                    if (rueckstellungenRest <= decimal.Zero || betragErstellt >= betragEw)
                        break;

                    // vorhandene Aufloesungen
                    decimal aufloesungVorhanden = ZkRueckstellungen.Where(p => p.RueckstellungsOpId == rueckstellungOp.Id && p.IstAufloesung && p.ReferenzId == rueckstellung.Id && !p.IstStorniert).Where(entry => entry.Buchungsbetrag != decimal.Zero).Sum(p => p.Buchungsbetrag);
                    // Existing non-cancelled dissolutions that reference this provision through
                    // ReferenzId are summed; a fully dissolved provision is skipped.
                    if (aufloesungVorhanden >= rueckstellung.Buchungsbetrag)
                        // die ist schon ganz aufgeloesst
                        continue;

                    // zu Aufloesender Betrag
                    decimal betrag = rueckstellung.Buchungsbetrag - aufloesungVorhanden;
                    // cap
                    if (betrag > betragEw - betragErstellt) betrag = betragEw - betragErstellt;
                    // After capping to what is still requested, a zero or negative amount creates
                    // nothing for this provision.
                    if (betrag <= decimal.Zero)
                        continue;

                    // CreateAufloesungsBuchung also appends the posting to ZkRueckstellungen, so
                    // later calls see it in their sums.
                    ZusatzkostenRueckstellungsBuchungenItem aufloesung = CreateAufloesungsBuchung(rueckstellung.Id, betrag, buchungsdatum);
                    if (opAusbuchen)
                    {
                        // Example with rest 800, requested 500, provision A 400 with 100
                        // dissolved, B 500: A gives 300 (rest 500), B is capped to 200 (rest 300);
                        // neither reaches the rest, so the write-off flag is set afterwards on the
                        // last item.
                        if ((betragErstellt + betrag) >= rueckstellungenRest)
                            aufloesung.IstOpAusbuchung = true;
                    }
                    aufloesungsBuchungen.Add(aufloesung);
                    betragErstellt = betragErstellt + betrag;
                    rueckstellungenRest = rueckstellungenRest - betrag;
                }

                // If the provisions cannot cover the requested amount, the remainder is booked
                // against the first candidate. Example: requested 1000, created 800, so one extra
                // posting of 200.
                if (betragErstellt < betragEw)
                {
                    // ist noch ein Rest vorhanden, irgendeine RueckstellungsID nehmen, ist Fibu-ReferenzID=0
                    if (itemRueckstellung.Count > 0)
                    {
                        decimal betrag = betragEw - betragErstellt;
                        ZusatzkostenRueckstellungsBuchungenItem rueckstellung = itemRueckstellung[0];

                        ZusatzkostenRueckstellungsBuchungenItem aufloesung = CreateAufloesungsBuchung(rueckstellung.Id, betrag, buchungsdatum);
                        // ReferenzId 0 keeps this extra amount out of the per-provision sums above
                        // and out of the Fibu reversal in
                        // SaveAufloesungsbuchungenFromBuchungserfassungToRueckstellungsBuchungen,
                        // which needs ReferenzId > 0.
                        aufloesung.ReferenzId = 0;
                        if (opAusbuchen)
                            aufloesung.IstOpAusbuchung = true;
                        aufloesungsBuchungen.Add(aufloesung);
                        betragErstellt = betragErstellt + betrag;
                        rueckstellungenRest = rueckstellungenRest - betrag;
                    }
                }
                else
                {
                    // When the requested amount was fully met, a requested write-off is placed on
                    // the last created posting if no earlier one got it.
                    if (opAusbuchen && aufloesungsBuchungen.Count > 0)
                    {
                        // die letzte Position ausbuchen wenn es nicht schon durch das einzellbuchen erfolgt ist
                        ZusatzkostenRueckstellungsBuchungenItem lastItem = aufloesungsBuchungen[aufloesungsBuchungen.Count - 1];
                        if (!lastItem.IstOpAusbuchung)
                            lastItem.IstOpAusbuchung = true;
                    }
                }

                // The flag stays true for the manager until Clear.
                if (opAusbuchen && !_zkRueckstellungenOpAusbuchen)
                    ZkRueckstellungenOpAusbuchen = true;

                return aufloesungsBuchungen;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// CreateAufloesungsBuchung
        /// </summary>
        /// <param name="rueckstellungId">RückstellungsID/ Rückstellungsbuchung-ID</param>
        /// <param name="betragEw">Auflösungsbetrag</param>
        /// <param name="buchungsdatum">Buchungsdatum</param>
        /// <returns>AufloesungsBuchung</returns>
        public ZusatzkostenRueckstellungsBuchungenItem CreateAufloesungsBuchung(int rueckstellungId, decimal betragEw, DateTime buchungsdatum)
        {
            try
            {
                // The posting must be loaded and not cancelled.
                if (!ZkRueckstellungen.Any(p => p.Id == rueckstellungId && !p.IstStorniert)) throw new OfficeLineException(25020, "Rückstellung ist ungültig.");

                if (!ZkRueckstellungen.Any(p => p.Id == rueckstellungId && !p.IstStorniert)) throw new OfficeLineException(25020, Resources.errStornierteRueckstellungenNichtUnterstuetzt);

                // Rückstellung lesen
                ZusatzkostenRueckstellungsBuchungenItem item = null;
                // Beyond that, it must have reached Fibu (FibuTan > 0).
                IList<ZusatzkostenRueckstellungsBuchungenItem> itemList = ZkRueckstellungen.Where(p => p.Id == rueckstellungId && !p.IstStorniert && p.FibuTan > 0).ToList();
                if (itemList.Count > 0) item = itemList[0];

                if (item == null) throw new OfficeLineException(25020, "Rückstellung ist keine fibu-wirksame Rückstellung");

                // Reverse RückstellungBuchung erstellen, der BuchungsBetrag ist auf Rest umgestellt
                ZusatzkostenRueckstellungsBuchungenItem itemReverse = RueckstellungsBuchungAufloesen(item);

                // RueckstellungsBuchungAufloesen throws for unsupported postings, so this only
                // guards a null return.
                if (itemReverse == null)
                    throw new OfficeLineException(25020, "Auflösungsbuchung erstellen fehlgeschlagen.");

                // The template copies the provision's date and amount; both are replaced by the
                // caller's values.
                itemReverse.Buchungsdatum = buchungsdatum;
                itemReverse.Buchungsbetrag = betragEw;

                // The new posting keeps Id 0 until saved, which
                // ValidateAufloesungsbuchungenToBuchungserfassung counts as a new posting.
                ZkRueckstellungen.Add(itemReverse);
                return itemReverse;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ValidateAufloesungsbuchungenToBuchungserfassung
        /// </summary>
        /// <returns>true, wenn die Auflösungen dem Betrag der Buchungserfassung entsprechen</returns>
        public bool ValidateAufloesungsbuchungenToBuchungserfassung()
        {
            try
            {
                // Validation compares against the capture amount, so the capture is required.
                if (_zkBuchungsErfassung == null) throw new OfficeLineException(25020, "Buchungserfassung ist nicht initialisiert.");

                decimal betragGesamt = decimal.Zero;

                // Errors is emptied first so that on false it holds only this validation's
                // message.
                Errors.Clear();

                // OPs written off at load and still written off are left out of the sum.
                IList<ZusatzkostenRueckstellungenItem> itemListOp = ZkRueckstellungenOp.Where(p => !(p.IstAusgebuchtLoad && p.IstAusgebucht)).ToList();
                foreach (ZusatzkostenRueckstellungenItem rueckstellungOp in itemListOp)
                {
                    // Only non-cancelled dissolutions are summed; provisions do not count.
                    IList<ZusatzkostenRueckstellungsBuchungenItem> item = ZkRueckstellungen.Where(p => p.RueckstellungsOpId == rueckstellungOp.Id && !p.IstStorniert && p.IstAufloesung).ToList();

                    foreach (ZusatzkostenRueckstellungsBuchungenItem aufloesung in item)
                    {
                        // New postings always count; saved ones only if booked with this capture's
                        // TAN or changed since load. Example: a new 200 plus a loaded, unchanged
                        // 300 with another FibuTan gives 200.
                        if (aufloesung.Id == 0)
                            // neue Buchung
                            betragGesamt = betragGesamt + aufloesung.Buchungsbetrag;
                        else
                        {
                            if (_zkBuchungsErfassung != null && aufloesung.FibuTan == _zkBuchungsErfassung.Tan)
                                // Ausbuchungsbuchung wurde aktualisiert
                                betragGesamt = betragGesamt + aufloesung.Buchungsbetrag;
                            else if (!decimal.Equals(aufloesung.Buchungsbetrag, aufloesung.BuchungsbetragLoad))
                                // für die Postion wurde der Betrag geändert
                                betragGesamt = betragGesamt + aufloesung.Buchungsbetrag;
                        }

                    }
                }

                // Exact decimal comparison; for a capture of 500 and a sum of 450 the message
                // shows a difference of 50 and the result is false.
                decimal betragEw = _zkBuchungsErfassung.BuchungsbetragEw;
                if (!decimal.Equals(betragGesamt, betragEw))
                {
                    decimal betragDifferenz = betragEw - betragGesamt;
                    Errors.AppendError(25020, String.Format(Resources.errAufteilungsdifferenzBeiBuchungserfassungX0GesamtBetragX1AnteiligX2DifferenzX3, System.Environment.NewLine, betragEw.ToString(), betragGesamt.ToString(), betragDifferenz.ToString()));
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
        /// <summary>
        /// SaveAufloesungsbuchungenToBuchungserfassung
        /// </summary>
        /// <param name="erfassungTan">BuchungserfassungTan</param>
        public void SaveAufloesungsbuchungenToBuchungserfassung(int erfassungTan)
        {
            try
            {
                // The ID is needed because every written row is tagged with it.
                if (GetBuchungsErfassungsId() <= 0) throw new OfficeLineException(25020, "BuchungsErfassungsID wurde nicht festgelegt.");

                // Buchungserfassungs-ID Auflösungsbuchungen löschen
                ZusatzkostenRueckstellungenData.DeleteBuchungserfassungRueckstellungen(_man, GetBuchungsErfassungsId(), 0);

                // Buchungserfassung pro OP und auch OP-Buchung kopieren
                IList<ZusatzkostenRueckstellungenItem> itemListOp = ZkRueckstellungenOp.ToList();
                // Previous rows of this Erfassungs-ID were deleted just above, and each OP with at
                // least one non-cancelled posting is written again, so the store matches the
                // lists; ToList iterates a snapshot.
                foreach (ZusatzkostenRueckstellungenItem zkRueckstellungenOpItem in itemListOp)
                {
                    IList<ZusatzkostenRueckstellungsBuchungenItem> itemsRueckstellungen = ZkRueckstellungen.Where(p => p.RueckstellungsOpId == zkRueckstellungenOpItem.Id && !p.IstStorniert).ToList();
                    if (itemsRueckstellungen.Count > 0)
                    {
                        bool opAusbuchen = false;

                        TZusatzkostenRueckstellungenItem zkRueckstellungenOpItemAdd = zkRueckstellungenOpItem as TZusatzkostenRueckstellungenItem;

                        if (zkRueckstellungenOpItemAdd == null)
                        {
                            // A plain OP is wrapped into a new T row linked to the original,
                            // tagged with connection, Erfassungs-ID and TAN; the list keeps the
                            // plain item, so every call wraps it again.
                            zkRueckstellungenOpItemAdd = new TZusatzkostenRueckstellungenItem(zkRueckstellungenOpItem);

                            zkRueckstellungenOpItemAdd.RueckstellungsId = zkRueckstellungenOpItem.Id;
                            zkRueckstellungenOpItemAdd.ConnId = Mandant.MultiUserServiceMain.ConnectionId;
                            zkRueckstellungenOpItemAdd.ZusatzkostenErfassungId = GetBuchungsErfassungsId();
                            zkRueckstellungenOpItemAdd.BuchungserfassungTan = erfassungTan;
                        }
                        else
                        {
                            // wenn BuchungTan nicht zugewiesen
                            if (erfassungTan > 0 && zkRueckstellungenOpItemAdd.BuchungserfassungTan == 0)
                                zkRueckstellungenOpItemAdd.BuchungserfassungTan = erfassungTan;
                        }
                        // After this save the T row's Id is used as RueckstellungsOpId of its
                        // postings.
                        ZusatzkostenRueckstellungenData.Save(Mandant, zkRueckstellungenOpItemAdd, true);

                        // die Auflösungen in eine ZkRueckstellungenBuchungszeile auch kopieren
                        foreach (ZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItem in itemsRueckstellungen)
                        {
                            TZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItemAdd = zkRueckstellungsBuchungenItem as TZusatzkostenRueckstellungsBuchungenItem;
                            if (zkRueckstellungsBuchungenItemAdd == null)
                            {
                                // Provisions and dissolutions are both copied into capture rows
                                // linked to their original posting by RueckstellungsBuchungsId.
                                zkRueckstellungsBuchungenItemAdd = new TZusatzkostenRueckstellungsBuchungenItem(zkRueckstellungsBuchungenItem) { RueckstellungsOpId = zkRueckstellungenOpItemAdd.Id, RueckstellungsBuchungsId = zkRueckstellungsBuchungenItem.Id, ConnId = Mandant.MultiUserServiceMain.ConnectionId, ZusatzkostenErfassungId = GetBuchungsErfassungsId(), BuchungserfassungTan = erfassungTan };
                            }
                            else
                            {
                                // wenn BuchungTan nicht zugewiesen
                                if (erfassungTan > 0 && zkRueckstellungsBuchungenItemAdd.BuchungserfassungTan == 0)
                                    zkRueckstellungsBuchungenItemAdd.BuchungserfassungTan = erfassungTan;
                            }

                            zkRueckstellungsBuchungenItemAdd.RueckstellungsOpId = zkRueckstellungenOpItemAdd.Id;
                            // One posting flagged IstOpAusbuchung is enough to mark the whole OP
                            // as written off.
                            if (!opAusbuchen && zkRueckstellungsBuchungenItemAdd.IstOpAusbuchung) opAusbuchen = true;

                            ZusatzkostenRueckstellungsBuchungenData.Save(Mandant, zkRueckstellungsBuchungenItemAdd, true);
                        }

                        // Summen der Rückstellung aktualisieren
                        RueckstellHelperData.UpdateZusatzkostenRueckstellungOpSumme(Mandant, zkRueckstellungenOpItemAdd.Id, true);

                        // The OP sums were refreshed just above; the written-off state is then set
                        // with the four-argument call or refreshed with the three-argument one.
                        if (opAusbuchen)
                        {
                            // Ausbuchen setzen
                            if (!zkRueckstellungenOpItemAdd.IstAusgebucht)
                                zkRueckstellungenOpItemAdd.IstAusgebucht = true;

                            // ausbuchen
                            RueckstellHelperData.UpdateZusatzkostenRueckstellungOpIstAusgebucht(Mandant, zkRueckstellungenOpItemAdd.Id, true, true);
                        }
                        else
                        {
                            RueckstellHelperData.UpdateZusatzkostenRueckstellungOpIstAusgebucht(Mandant, zkRueckstellungenOpItemAdd.Id, true);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ReadAufloesungsbuchungenFromBuchungserfassung
        /// </summary>
        /// <param name="buchungserfassungTan">BuchungserfassungTan</param>
        /// <param name="zusatzkostenErfassungId">Zusatzkosten-ID</param>
        public void ReadAufloesungsbuchungenFromBuchungserfassung(int buchungserfassungTan, int zusatzkostenErfassungId)
        {
            try
            {
                // Reads the capture rows of the creditor on the Buchung's Haben account, so a
                // Buchung is required; both flags are true, unlike ReadKreditorRueckstellungen.
                BuchungsManagerData.ReadKreditorRueckstellungenOpMitBuchungen(_man, Buchung.KontoHaben.Kontonummer, ZkRueckstellungenOp, ZkRueckstellungen, true, true, buchungserfassungTan, zusatzkostenErfassungId);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// SaveAufloesungsbuchungenFromBuchungserfassungToRueckstellungsBuchungen
        /// </summary>
        private void SaveAufloesungsbuchungenFromBuchungserfassungToRueckstellungsBuchungen()
        {
            try
            {
                // Same PendingRollback guard as the hooks, since this also runs from inside a
                // save.
                if (_man.MainDevice.GenericConnection.TransactionLevel > 0)
                {
                    if (_man.MainDevice.GenericConnection.PendingRollback)
                        return;
                }

                // For each OP with dissolutions, the original-side record is written from its
                // capture row, and new Ids are written back as links.
                foreach (ZusatzkostenRueckstellungenItem zkRueckstellungenOpItem in ZkRueckstellungenOp)
                {
                    IList<ZusatzkostenRueckstellungsBuchungenItem> zkRueckstellungenItems =
                        ZkRueckstellungen.Where(p => p.RueckstellungsOpId == zkRueckstellungenOpItem.Id && p.IstAufloesung).ToList();
                    if (zkRueckstellungenItems.Count > 0)
                    {
                        TZusatzkostenRueckstellungenItem zkRueckstellungenOpItemAdd = zkRueckstellungenOpItem as TZusatzkostenRueckstellungenItem;
                        ZusatzkostenRueckstellungenItem zkRueckstellungenOpItemCopy;
                        if (zkRueckstellungenOpItemAdd == null)
                            zkRueckstellungenOpItemCopy = zkRueckstellungenOpItem;
                        else
                        {
                            zkRueckstellungenOpItemCopy = new ZusatzkostenRueckstellungenItem(zkRueckstellungenOpItemAdd);
                            zkRueckstellungenOpItemCopy.SetId(zkRueckstellungenOpItemAdd.RueckstellungsId);
                        }

                        // A capture row without a link gives a copy with Id 0, which the save
                        // turns into a new original; the check below stores the new Id as the
                        // link.
                        ZusatzkostenRueckstellungenData.Save(Mandant, zkRueckstellungenOpItemCopy, false);

                        // id wurde nachgetragen
                        if (zkRueckstellungenOpItemAdd.RueckstellungsId != zkRueckstellungenOpItemCopy.Id)
                        {
                            zkRueckstellungenOpItemAdd.RueckstellungsId = zkRueckstellungenOpItemCopy.Id;
                            ZusatzkostenRueckstellungenData.Save(Mandant, zkRueckstellungenOpItemAdd, true);
                        }

                        foreach (ZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItem in zkRueckstellungenItems)
                        {
                            TZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItemAdd = zkRueckstellungsBuchungenItem as TZusatzkostenRueckstellungsBuchungenItem;
                            ZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItemCopy;
                            if (zkRueckstellungsBuchungenItemAdd == null)
                                zkRueckstellungsBuchungenItemCopy = zkRueckstellungsBuchungenItem;
                            else
                            {
                                zkRueckstellungsBuchungenItemCopy = new ZusatzkostenRueckstellungsBuchungenItem(zkRueckstellungsBuchungenItemAdd);
                                zkRueckstellungsBuchungenItemCopy.SetId(zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId, zkRueckstellungenOpItemCopy.Id);
                            }

                            // RueckstellungsItemCopy auch saven, falls die id noch nicht vorhanden
                            ZusatzkostenRueckstellungsBuchungenData.Save(Mandant, zkRueckstellungsBuchungenItemCopy, false);

                            // RueckstellungsId nachgetragen, dann speichern
                            if (zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId != zkRueckstellungsBuchungenItemCopy.Id)
                            {
                                // Only a changed link causes a second save of the capture row.
                                zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId = zkRueckstellungsBuchungenItemCopy.Id;
                                ZusatzkostenRueckstellungsBuchungenData.Save(Mandant, zkRueckstellungsBuchungenItemAdd, true);
                            }

                            // A Fibu reversal is only considered for a write-off dissolution that
                            // is not cancelled and has no FibuTan yet.
                            if (zkRueckstellungsBuchungenItemCopy.IstOpAusbuchung && zkRueckstellungsBuchungenItemCopy.IstAufloesung && zkRueckstellungsBuchungenItemCopy.FibuTan == 0 && !zkRueckstellungsBuchungenItemCopy.IstStorniert)
                            {
                                // am Referenzbuchung die FibuTan auswerten
                                if (zkRueckstellungsBuchungenItemCopy.ReferenzId > 0)
                                {
                                    // The referenced provision is read from the store rather than
                                    // from ZkRueckstellungen.
                                    ZusatzkostenRueckstellungsBuchungenItem referenzItem = ZusatzkostenRueckstellungsBuchungenData.Get<ZusatzkostenRueckstellungsBuchungenItem>(Mandant, zkRueckstellungsBuchungenItemCopy.ReferenzId, false);
                                    if (referenzItem != null)
                                    {
                                        // Only a non-cancelled provision with a FibuTan whose Fibu
                                        // posting still exists gets a reversal queued.
                                        if (referenzItem.IstRueckstellung && !referenzItem.IstStorniert && referenzItem.FibuTan > 0)
                                        {
                                            // wenn fibubuchung exists, dann wird die ausbuchung reverse ermittelt
                                            if (RueckstellHelper.FibuBuchungExists(_man, referenzItem.FibuTan))
                                                CreateFibuRueckstellungReverse(referenzItem.FibuTan, zkRueckstellungsBuchungenItemCopy.Buchungsbetrag);
                                        }
                                    }
                                }
                            }
                        }

                        // update rueckstellungsbuchungen summarys
                        RueckstellHelperData.UpdateZusatzkostenRueckstellungOpSumme(Mandant, zkRueckstellungenOpItemCopy.Id, false);
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors, for MandantEvents
                Errors.AppendError(25020, String.Format(Resources.errBuchung_speichern_fehlgeschlagen_X0, ex.Message));
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ToZusatzkostenRueckstellungenCollection
        /// </summary>
        /// <returns>ZusatzkostenRueckstellungenCollection</returns>
        public ZusatzkostenRueckstellungenCollection ToZusatzkostenRueckstellungenCollection()
        {
            // Builds a new collection from the current OP list; the list itself is left as it is.
            ZusatzkostenRueckstellungenCollection zkCol = new ZusatzkostenRueckstellungenCollection();

            foreach (ZusatzkostenRueckstellungenItem item in ZkRueckstellungenOp)
                zkCol.Add(item);

            return zkCol;
        }

        /// <summary>
        /// ToZusatzkostenRueckstellungsBuchungenCollection
        /// </summary>
        /// <returns>ZusatzkostenRueckstellungsBuchungenCollection</returns>
        public ZusatzkostenRueckstellungsBuchungenCollection ToZusatzkostenRueckstellungsBuchungenCollection()
        {
            // Same for the postings list.
            ZusatzkostenRueckstellungsBuchungenCollection zkCol = new ZusatzkostenRueckstellungsBuchungenCollection();

            foreach (ZusatzkostenRueckstellungsBuchungenItem item in ZkRueckstellungen)
                zkCol.Add(item);

            return zkCol;
        }

        /// <summary>
        /// RemoveRueckstellungsOpItem
        /// </summary>
        /// <param name="item">RueckstellungsOpItem</param>
        public void RemoveRueckstellungsOpItem(ZusatzkostenRueckstellungenItem item)
        {
            // Only the OP is removed; its postings stay in ZkRueckstellungen unless removed
            // separately.
            ZkRueckstellungenOp.Remove(item);
        }

        /// <summary>
        /// RemoveRueckstellungsBuchungsItem
        /// </summary>
        /// <param name="item">RueckstellungsBuchungsItem</param>
        public void RemoveRueckstellungsBuchungsItem(ZusatzkostenRueckstellungsBuchungenItem item)
        {
            ZkRueckstellungen.Remove(item);
        }
        #endregion

        #region Privates: reverse

        /// <summary>
        /// RueckstellungsBuchungAufloesen
        /// </summary>
        /// <param name="rueckstellung">ZusatzkostenRueckstellungsBuchungen</param>
        /// <returns>ZusatzkostenRueckstellungsBuchungenItem</returns>
        private ZusatzkostenRueckstellungsBuchungenItem RueckstellungsBuchungAufloesen(ZusatzkostenRueckstellungsBuchungenItem rueckstellung)
        {
            // Builds the unsaved dissolution template for one provision: no Id, FibuTan 0,
            // ReferenzId pointing at the provision.
            if (rueckstellung == null) throw new ArgumentNullException("rueckstellung");

            try
            {
                if (rueckstellung.IstStorniert)
                    throw new OfficeLineException(25020, Resources.errStornierteRueckstellungenNichtUnterstuetzt);

                // neu kopieren, RueckstellungsEigenschaften
                ZusatzkostenRueckstellungsBuchungenItem zkItem = new ZusatzkostenRueckstellungsBuchungenItem
                {
                    Mandant = rueckstellung.Mandant,
                    RueckstellungsOpId = rueckstellung.RueckstellungsOpId,
                    FibuTan = 0,
                    ReferenzId = rueckstellung.Id
                };

                // Only a pure provision (IstRueckstellung without IstAufloesung) can be dissolved;
                // any other type throws.
                if (rueckstellung.IstRueckstellung && !rueckstellung.IstAufloesung)
                {
                    zkItem.Kreditor = rueckstellung.Kreditor;
                    // Accounts come from the capture when no Buchung exists, else from the
                    // Buchung: Konto is the Soll account, Gegenkonto the Haben account.
                    if (_buchung == null)
                    {
                        zkItem.Konto = _zkBuchungsErfassung.KontoSoll.Kontonummer;
                        zkItem.Gegenkonto = _zkBuchungsErfassung.KontoHaben.Kontonummer;
                    }
                    else
                    {
                        zkItem.Konto = Buchung.KontoSoll.Kontonummer;
                        zkItem.Gegenkonto = Buchung.KontoHaben.Kontonummer;
                    }

                    // reverse
                    zkItem.IstRueckstellung = false;
                    zkItem.IstAufloesung = true;
                    zkItem.Buchungstext = "Auflösungsbuchung zu Rückstellung";
                }
                else
                    throw new OfficeLineException(25020, "Rückstellungstyp nicht unterstützt");

                // The template is never cancelled or a write-off; CreateAufloesungsBuchungen sets
                // IstOpAusbuchung later where needed.
                zkItem.IstStorniert = false;
                zkItem.IstOpAusbuchung = false;

                zkItem.Buchungsbetrag = rueckstellung.Buchungsbetrag; // Betrag wird vom Aufrufer ersetzt
                zkItem.Buchungsdatum = rueckstellung.Buchungsdatum; // Datum wird vom Aufrufer ersetzt
                zkItem.Buchungsmemo = "";
                zkItem.Belegtyp = rueckstellung.Belegtyp;
                zkItem.BelId = rueckstellung.BelId;
                zkItem.Belegnummer = rueckstellung.Belegnummer;
                zkItem.BelegA0Empfaenger = rueckstellung.BelegA0Empfaenger;

                return zkItem;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// RueckstellungenReverse
        /// </summary>
        /// <param name="zkRueckstellungenOpItem">ZusatzkostenRueckstellungenItem</param>
        /// <param name="tan">TAN</param>
        /// <param name="tan2">TAN2</param>
        /// <param name="buchungsErfassungsIdReverse">neue Zusatzkosten-ID reverse</param>
        private void RueckstellungsOpReverse(TZusatzkostenRueckstellungenItem zkRueckstellungenOpItem, int tan, int tan2, int buchungsErfassungsIdReverse)
        {
            // For one OP booked with tan, builds a cancelled copy and a reverse copy of the OP and
            // of each of its postings with FibuTan == tan, and records which postings belong to
            // which OP copy.
            if (zkRueckstellungenOpItem == null) throw new ArgumentNullException("zkRueckstellungenOpItem");

            try
            {
                // die OP sortieren:
                // 1. storniert (orginalbuchungserfassung)
                TZusatzkostenRueckstellungenItem zkRueckstellungenOpStorniert = new TZusatzkostenRueckstellungenItem();
                // The cancelled copy keeps the OP's Id and TAN; only the connection is replaced.
                zkRueckstellungenOpStorniert.CopyFrom(zkRueckstellungenOpItem, true);
                zkRueckstellungenOpStorniert.ConnId = Mandant.MultiUserServiceMain.ConnectionId;

                ZkRueckstellungenOpStorniert.Add(zkRueckstellungenOpStorniert);
                IList<ZusatzkostenRueckstellungsBuchungenItem> buchungenStorniert = new List<ZusatzkostenRueckstellungsBuchungenItem>();
                // The map entry is filled below through buchungenStorniert;
                // RuckstellungenReverseSaveItems reads it back.
                _zkRueckstellungenJeOpReverse[zkRueckstellungenOpStorniert] = buchungenStorniert;

                // 2. neu (reverse)
                TZusatzkostenRueckstellungenItem zkRueckstellungenOpReverse = new TZusatzkostenRueckstellungenItem();

                // die ID wird erst beim Save endgültig
                zkRueckstellungenOpReverse.ConnId = Mandant.MultiUserServiceMain.ConnectionId;

                zkRueckstellungenOpReverse.CopyFrom(zkRueckstellungenOpItem, true);
                zkRueckstellungenOpReverse.ConnId = Mandant.MultiUserServiceMain.ConnectionId;
                // The reverse OP belongs to the new capture: new TAN and the Erfassungs-ID drawn
                // for the reverse.
                zkRueckstellungenOpReverse.BuchungserfassungTan = tan2;
                zkRueckstellungenOpReverse.ZusatzkostenErfassungId = buchungsErfassungsIdReverse;

                ZkRueckstellungenOpReverse.Add(zkRueckstellungenOpReverse);
                IList<ZusatzkostenRueckstellungsBuchungenItem> buchungenReverse = new List<ZusatzkostenRueckstellungsBuchungenItem>();
                _zkRueckstellungenJeOpReverse[zkRueckstellungenOpReverse] = buchungenReverse;

                // Only postings booked in Fibu with the reversed TAN are copied.
                IList<ZusatzkostenRueckstellungsBuchungenItem> itemList = ZkRueckstellungen.Where(p => p.RueckstellungsOpId == zkRueckstellungenOpItem.Id && p.FibuTan == tan).ToList();

                foreach (ZusatzkostenRueckstellungsBuchungenItem rueckstellungsBuchungenItem in itemList)
                {
                    // storniert (orginleintrag)
                    TZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenStoniert = new TZusatzkostenRueckstellungsBuchungenItem();
                    zkRueckstellungsBuchungenStoniert.CopyFrom(rueckstellungsBuchungenItem as TZusatzkostenRueckstellungsBuchungenItem, true);
                    zkRueckstellungsBuchungenStoniert.ConnId = Mandant.MultiUserServiceMain.ConnectionId;

                    zkRueckstellungsBuchungenStoniert.IstStorniert = true;

                    // Cancelling lowers the cancelled OP's sums, for example a 400 provision takes
                    // SRueckstellungsbetrag from 900 to 500.
                    if (zkRueckstellungsBuchungenStoniert.IstRueckstellung)
                        zkRueckstellungenOpStorniert.SRueckstellungsbetrag = zkRueckstellungenOpStorniert.SRueckstellungsbetrag - zkRueckstellungsBuchungenStoniert.Buchungsbetrag;
                    else if (zkRueckstellungsBuchungenStoniert.IstAufloesung)
                        zkRueckstellungenOpStorniert.SAufloesungsbetrag = zkRueckstellungenOpStorniert.SAufloesungsbetrag - zkRueckstellungsBuchungenStoniert.Buchungsbetrag;

                    // reverse (reverse)
                    TZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenReverse = new TZusatzkostenRueckstellungsBuchungenItem();
                    zkRueckstellungsBuchungenReverse.CopyFrom(rueckstellungsBuchungenItem as TZusatzkostenRueckstellungsBuchungenItem, false);
                    zkRueckstellungsBuchungenReverse.ConnId = Mandant.MultiUserServiceMain.ConnectionId;

                    // reverse buchen
                    zkRueckstellungsBuchungenReverse.ZusatzkostenErfassungId = buchungsErfassungsIdReverse;
                    zkRueckstellungsBuchungenReverse.FibuTan = tan2;
                    zkRueckstellungsBuchungenReverse.BuchungserfassungTan = tan2;
                    zkRueckstellungsBuchungenReverse.IstStorniert = true;
                    // The reverse posting carries the negated amount, so 400 becomes -400.
                    zkRueckstellungsBuchungenReverse.Buchungsbetrag = zkRueckstellungsBuchungenReverse.Buchungsbetrag * -1;
                    zkRueckstellungsBuchungenReverse.Buchungstext = "Storno";

                    string memo = String.Empty;
                    // A line break is put before the new memo part only when the existing memo has
                    // text; the part records the original FibuTan.
                    if (!String.IsNullOrWhiteSpace(zkRueckstellungsBuchungenReverse.Buchungsmemo)) memo += Environment.NewLine;
                    memo = Expression.SetParameter(memo, Resources.Str_Memo_FibuTan_Storno, rueckstellungsBuchungenItem.FibuTan.ToString());
                    zkRueckstellungsBuchungenReverse.Buchungsmemo = zkRueckstellungsBuchungenReverse.Buchungsmemo + memo;

                    // RueckstellungsBuchungsId 0 makes the save create a new original posting; the
                    // OP Id is taken from the reverse OP and set again after its save.
                    zkRueckstellungsBuchungenReverse.RueckstellungsBuchungsId = 0;
                    zkRueckstellungsBuchungenReverse.RueckstellungsOpId = zkRueckstellungenOpReverse.Id;

                    // The negated amount is subtracted, which raises the reverse OP's sum: 900 -
                    // (-400) = 1300.
                    if (zkRueckstellungsBuchungenReverse.IstRueckstellung)
                        zkRueckstellungenOpReverse.SRueckstellungsbetrag = zkRueckstellungenOpReverse.SRueckstellungsbetrag - zkRueckstellungsBuchungenReverse.Buchungsbetrag;
                    else if (zkRueckstellungsBuchungenReverse.IstAufloesung)
                        zkRueckstellungenOpReverse.SAufloesungsbetrag = zkRueckstellungenOpReverse.SAufloesungsbetrag - zkRueckstellungsBuchungenReverse.Buchungsbetrag;

                    // liste der stornierte und der reverse
                    ZkRueckstellungenStorniert.Add(zkRueckstellungsBuchungenStoniert);
                    // Each copy goes into the flat list and into its OP's entry in the map.
                    ZkRueckstellungenReverse.Add(zkRueckstellungsBuchungenReverse);
                    buchungenStorniert.Add(zkRueckstellungsBuchungenStoniert);
                    buchungenReverse.Add(zkRueckstellungsBuchungenReverse);
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// ReverseSave
        /// </summary>
        /// <param name="tan2">TAN2</param>
        /// <param name="buchungsErfassungsIdReverse">neue Zusatzkosten-ID reverse</param>
        private void RueckstellungenReverseSave(int tan2, int buchungsErfassungsIdReverse)
        {
            // neededTransaction is true only while a transaction opened here is uncommitted, so
            // finally rolls back exactly that case.
            bool neededTransaction = false;
            try
            {
                // A connection already flagged for rollback stops the reverse before a transaction
                // is opened.
                if (_man.MainDevice.GenericConnection.PendingRollback)
                    throw new OfficeLineException(25020, "Rückstellungsbuchungen (Reverse) speichern abgebrochen wegen PendingRollback.");

                // Transaktion starten
                _man.MainDevice.GenericConnection.BeginTransaction();
                // Cancelled OPs are saved before reverse OPs, then the new Erfassungs-ID is
                // written into the new capture's user field, all in one transaction.
                neededTransaction = true;

                //  OP-Stornierte Items einzeln sichern
                foreach (ZusatzkostenRueckstellungenItem zkRueckstellungenOpItem in ZkRueckstellungenOpStorniert)
                    RuckstellungenReverseSaveItems(zkRueckstellungenOpItem);

                // OP-Reverse Items einzeln sichern
                foreach (ZusatzkostenRueckstellungenItem zkRueckstellungenOpItem in ZkRueckstellungenOpReverse)
                    RuckstellungenReverseSaveItems(zkRueckstellungenOpItem);

                // in der Buchungserfassung die reverse - ZusatzkostenErfassungID nachtragen
                BuchungsManagerData.UpdateBuchungserfassungBenutzerfeldZusatzkostenErfassungId(_man, tan2, buchungsErfassungsIdReverse);

                // After the commit the flag is cleared so finally does not roll back.
                if (neededTransaction == true)
                {
                    _man.MainDevice.GenericConnection.CommitTransaction();
                    neededTransaction = false;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
            finally
            {
                // Any exception after BeginTransaction leaves the flag set, and everything saved
                // for this reverse is rolled back.
                if (neededTransaction == true)
                    _man.MainDevice.GenericConnection.RollbackTransaction();
            }
        }

        /// <summary>
        /// RueckstellungenReverseSaveItems
        /// </summary>
        /// <param name="zkRueckstellungenOpItem">ZusatzkostenRueckstellungenItem</param>
        private void RuckstellungenReverseSaveItems(ZusatzkostenRueckstellungenItem zkRueckstellungenOpItem)
        {
            try
            {
                // The OP item is expected to be a T row; its plain copy is rebuilt with the linked
                // original Id as in the other save paths.
                TZusatzkostenRueckstellungenItem zkRueckstellungenOpItemAdd = zkRueckstellungenOpItem as TZusatzkostenRueckstellungenItem;
                IList<ZusatzkostenRueckstellungsBuchungenItem> opBuchungen;
                // opBuchungen stays null when the OP has no entry in the map.
                _zkRueckstellungenJeOpReverse.TryGetValue(zkRueckstellungenOpItem, out opBuchungen);
                ZusatzkostenRueckstellungenItem zkRueckstellungenOpItemCopy = new ZusatzkostenRueckstellungenItem(zkRueckstellungenOpItemAdd);
                zkRueckstellungenOpItemCopy.SetId(zkRueckstellungenOpItemAdd.RueckstellungsId);

                // erster Save ohne nachgetragene id
                ZusatzkostenRueckstellungenData.Save(Mandant, zkRueckstellungenOpItemCopy, false);

                // id nachtragen, falls die ID vorhanden schon war bleibt sie gleich
                if (zkRueckstellungenOpItemAdd.RueckstellungsId != zkRueckstellungenOpItemCopy.Id)
                    zkRueckstellungenOpItemAdd.RueckstellungsId = zkRueckstellungenOpItemCopy.Id;

                // The T row is saved after the link was brought up to date.
                ZusatzkostenRueckstellungenData.Save(Mandant, zkRueckstellungenOpItemAdd, true);

                IList<ZusatzkostenRueckstellungsBuchungenItem> list = null;
                // The postings to save are those recorded for this OP when it was added to the
                // cancelled list or the reverse list. An OP found in neither saves only itself.
                if (ZkRueckstellungenOpStorniert.Contains(zkRueckstellungenOpItem)) list = opBuchungen;
                else if (ZkRueckstellungenOpReverse.Contains(zkRueckstellungenOpItem)) list = opBuchungen;

                if (list == null) return;

                foreach (ZusatzkostenRueckstellungsBuchungenItem rueckstellung in list)
                {
                    TZusatzkostenRueckstellungsBuchungenItem zkRueckstellungsBuchungenItemAdd = rueckstellung as TZusatzkostenRueckstellungsBuchungenItem;

                    ZusatzkostenRueckstellungsBuchungenItem zkRueckstellungenBuchungenItemCopy = new ZusatzkostenRueckstellungsBuchungenItem(zkRueckstellungsBuchungenItemAdd);
                    // Reverse postings carry RueckstellungsBuchungsId 0 and so become new
                    // originals under the OP copy's Id.
                    zkRueckstellungenBuchungenItemCopy.SetId(zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId, zkRueckstellungenOpItemCopy.Id);

                    // RückstellungsItem speichern
                    ZusatzkostenRueckstellungsBuchungenData.Save(Mandant, zkRueckstellungenBuchungenItemCopy, false);

                    // id nachtragen, falls die ID vorhanden schon war bleibt sie gleich
                    if (zkRueckstellungsBuchungenItemAdd.RueckstellungsOpId != zkRueckstellungenOpItemAdd.Id)
                        zkRueckstellungsBuchungenItemAdd.RueckstellungsOpId = zkRueckstellungenOpItemAdd.Id;
                    if (zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId != zkRueckstellungenBuchungenItemCopy.Id)
                        zkRueckstellungsBuchungenItemAdd.RueckstellungsBuchungsId = zkRueckstellungenBuchungenItemCopy.Id;

                    ZusatzkostenRueckstellungsBuchungenData.Save(Mandant, zkRueckstellungsBuchungenItemAdd, true);
                }

                // update rueckstellungen summarys
                RueckstellHelperData.UpdateZusatzkostenRueckstellungOpSumme(Mandant, zkRueckstellungenOpItemCopy.Id, false);

                // reverse: summarys: original...
                RueckstellHelperData.UpdateZusatzkostenRueckstellungOpSumme(Mandant, zkRueckstellungenOpItemAdd.Id, true);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }
        #endregion

        #region Privates

        /// <summary>
        /// SetZusatzkostenErfassungIdToBuchungsmemo
        /// </summary>
        /// <param name="i">Id</param>
        private void SetZusatzkostenErfassungIdToBuchungsmemo(int i)
        {
            try
            {
                string memo;
                // The memo comes from the capture when no Buchung exists, else from the Buchung.
                if (_buchung == null)
                    memo = _zkBuchungsErfassung.Buchungsmemo;
                else
                    memo = _buchung.BuchungsMemo;
                // An existing ID tag is overwritten; otherwise the tag is appended, on a new line
                // if the memo already has text.
                if (memo.Contains(Resources.Str_Memo_ZusatzkostenErfassungID))
                    memo = Renlarex.Core.Tools.Expression.SetParameter(memo, Resources.Str_Memo_ZusatzkostenErfassungID, i.ToString());
                else
                {
                    if (!string.IsNullOrWhiteSpace(memo))
                        memo += System.Environment.NewLine;
                    memo = Renlarex.Core.Tools.Expression.SetParameter(memo, Resources.Str_Memo_ZusatzkostenErfassungID, i.ToString());
                }

                // The changed memo is written back to the same object it was read from.
                if (_buchung == null)
                    _zkBuchungsErfassung.Buchungsmemo = memo;
                else
                    _buchung.BuchungsMemo = memo;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// GetZusatzkostenErfassungIdFromBuchungsmemo
        /// </summary>
        /// <returns>GetZusatzkostenErfassungIdFromBuchungsmemo</returns>
        private int GetZusatzkostenErfassungIdFromBuchungsmemo()
        {
            try
            {
                int ergebnis = 0;

                string memo;
                if (_buchung == null)
                    memo = _zkBuchungsErfassung.Buchungsmemo;
                else
                    memo = _buchung.BuchungsMemo;
                // A memo without the tag gives 0; the default "-1" is used when the value cannot
                // be read, and any negative result is turned into 0.
                if (!string.IsNullOrEmpty(memo) && memo.Contains(Resources.Str_Memo_ZusatzkostenErfassungID))
                {
                    ergebnis = ConversionHelper.ToInt32(Expression.GetParameter(memo, Resources.Str_Memo_ZusatzkostenErfassungID, "-1"));
                    if (ergebnis < 0)
                        ergebnis = 0;
                }

                return ergebnis;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        /// <summary>
        /// CreateFibuRueckstellungReverse
        /// </summary>
        /// <param name="fibuTan">FibuTan</param>
        /// <param name="aufloesungsBetrag">Auflösungsbetrag</param>
        private void CreateFibuRueckstellungReverse(int fibuTan, decimal aufloesungsBetrag)
        {
            // Requires a positive TAN of the original provision's Fibu posting.
            if (fibuTan <= 0) throw new ArgumentNullException("fibuTan");

            try
            {
                // Vorkehrung, falls eine referenzierte Rückstellung keine Fibu-Buchung besitzt
                if (!RueckstellHelper.FibuBuchungExists(_man, fibuTan))
                    return;

                decimal aufloesungsBetragFibu;
                Transaktion fibuTrx = new Transaktion(_man);
                // The original Fibu transaction is loaded; its amount, accounts, attribute and
                // cost data shape the reversal.
                if (!fibuTrx.Load(fibuTan)) throw new OfficeLineException(String.Format(Resources.Buchung_X0_laden_fehlgeschlagen_X1, fibuTan, _man.ApplicationStateInfo.GetDescriptionSummary()));

                if (String.IsNullOrEmpty(_sessionName)) _sessionName = String.Format(Resources.FibuSessionName);

                string buchungstext = Resources.FibuAusbuchungBuchungstext;
                // The posting text is cut to 255 characters.
                if (buchungstext.Length > 255) buchungstext = buchungstext.Left(255);

                // The Buchung supplies the session handle, document date, period and document
                // number.
                if (_buchung == null)
                    throw new OfficeLineException(25020, "Buchung nicht geladen.");

                // The reversal posts the part of the original not dissolved, for example 400 - 150
                // = 250; when the dissolution covers the whole amount, nothing is queued.
                aufloesungsBetragFibu = fibuTrx.Buchung.BuchungsBetrag - aufloesungsBetrag;

                // >0 ist weniger als die Ausbuchung
                if (aufloesungsBetragFibu <= decimal.Zero)
                    return;

                // Buchungseigenschaft umkehren
                int eigenschaft;
                // The attribute is tested for bit 256 first, then 512; 256 maps to 521, 512 to
                // 265, and neither throws.
                if ((fibuTrx.Buchung.Attribut & 256) == 256)
                    eigenschaft = 521;
                else if ((fibuTrx.Buchung.Attribut & 512) == 512)
                    eigenschaft = 265;
                else
                    throw new OfficeLineException(25020, "BuchungsEigenschaft (Attribut) nicht unterstützt.");

                string kostenstellenNummer = "";
                string kostentraegerNummer = "";
                bool istHabenKostenbuchung = false;
                bool istSollKostenbuchung = false;
                bool istSollAkz = false;
                bool istHabenAkz = false;
                // Cost centre and cost unit come from the first cost posting; when both sides have
                // cost postings, the Haben side's values are used.
                if (fibuTrx.Buchung.KostenBuchungenSoll != null && fibuTrx.Buchung.KostenBuchungenSoll.Any())
                {
                    kostenstellenNummer = fibuTrx.Buchung.KostenBuchungenSoll.FirstOrDefault().KostenstellenNummer;
                    kostentraegerNummer = fibuTrx.Buchung.KostenBuchungenSoll.FirstOrDefault().KostentraegerNummer;
                    istSollKostenbuchung = true;
                }
                if (fibuTrx.Buchung.KostenBuchungenHaben != null && fibuTrx.Buchung.KostenBuchungenHaben.Any())
                {
                    kostenstellenNummer = fibuTrx.Buchung.KostenBuchungenHaben.FirstOrDefault().KostenstellenNummer;
                    kostentraegerNummer = fibuTrx.Buchung.KostenBuchungenHaben.FirstOrDefault().KostentraegerNummer;
                    istHabenKostenbuchung = true;
                }
                if (fibuTrx.Buchung.AkzPositionenSoll != null && fibuTrx.Buchung.AkzPositionenSoll.Any())
                    istSollAkz = true;
                if (fibuTrx.Buchung.AkzPositionenHaben != null && fibuTrx.Buchung.AkzPositionenHaben.Any())
                    istHabenAkz = true;

                // Soll and Haben accounts are passed in the opposite order of the original
                // posting.
                Transaktion trans = RueckstellHelper.CreateFibuTransaction(_man, Buchung.SitzungsHandle,
                                                eigenschaft,
                                                fibuTrx.Buchung.KontoHaben.Kontonummer, fibuTrx.Buchung.KontoSoll.Kontonummer,
                                                aufloesungsBetragFibu, Buchung.BelegDatum,
                                                Buchung.Periode, Buchung.BelegNummer, buchungstext,
                                                istHabenKostenbuchung,
                                                istSollKostenbuchung, kostenstellenNummer,
                                                kostentraegerNummer,
                                                istHabenAkz, istSollAkz);

                // A null transaction is ignored; a created one is only queued here and written by
                // ExecuteBuchungBeforeSave.
                if (trans == null) return;

                FibuAusbuchungenTransactions.Add(trans);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                throw;
            }
        }

        #endregion

        #region Dispose

        #region IDisposable Support

        private bool _disposedValue = false; // Dient zur Erkennung redundanter Aufrufe

        /// <summary>
        /// Dispose
        /// </summary>
        /// <param name="disposing">Disposing</param>
#pragma warning disable S3881 // "IDisposable" should be implemented correctly
        protected virtual void Dispose(bool disposing)
#pragma warning restore S3881 // "IDisposable" should be implemented correctly
        {
            // Lists are emptied before being dropped, so a caller still holding one of them sees
            // it empty.
            if (!_disposedValue)
            {
                if (disposing)
                {
                    _man = null;
                    _buchung = null;
                    if (_errors != null)
                    {
                        _errors.Clear();
                        _errors = null;
                    }
                    if (_zkRueckstellungenOp != null)
                    {
                        _zkRueckstellungenOp.Clear();
                        _zkRueckstellungenOp = null;
                    }
                    if (_zkRueckstellungen != null)
                    {
                        _zkRueckstellungen.Clear();
                        _zkRueckstellungen = null;
                    }
                    if (_zkRueckstellungenOpStorniert != null)
                    {
                        _zkRueckstellungenOpStorniert.Clear();
                        _zkRueckstellungenOpStorniert = null;
                    }
                    if (_zkRueckstellungenStorniert != null)
                    {
                        _zkRueckstellungenStorniert.Clear();
                        _zkRueckstellungenStorniert = null;
                    }
                    if (_zkRueckstellungenOpReverse != null)
                    {
                        _zkRueckstellungenOpReverse.Clear();
                        _zkRueckstellungenOpReverse = null;
                    }
                    if (_zkRueckstellungenReverse != null)
                    {
                        _zkRueckstellungenReverse.Clear();
                        _zkRueckstellungenReverse = null;
                    }
                    if (_rueckstellungen != null)
                    {
                        _rueckstellungen.Clear();
                        _rueckstellungen = null;
                    }
                    if (_aufloesungen != null)
                    {
                        _aufloesungen.Clear();
                        _aufloesungen = null;
                    }
                    if (_fibuAusbuchungenTransactions != null)
                    {
                        _fibuAusbuchungenTransactions.Clear();
                        _fibuAusbuchungenTransactions = null;
                    }
                    _zkBuchungsErfassung = null;
                }
            }
            // Set whether or not disposing was true, so a second call does nothing.
            _disposedValue = true;
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(bool disposing) weiter oben ein.
            Dispose(true);
            // No finalizer is declared, and the call matches the standard dispose pattern.
            GC.SuppressFinalize(this);
        }
        #endregion

        #endregion
    }
}
#endregion
