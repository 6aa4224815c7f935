/*
 * Wraps the batch (Charge) operations of one mandant so that failures come back as values rather
 * than exceptions. Loading, display, navigation, state changes and saving are handed to
 * ChargeHelper, ChargenFreigabeManager, FreigabeManager and the Wareneinsatz helpers, and
 * exceptions are logged through TraceLog and recorded in the shared Errors state. Most methods
 * clear Errors first, so it usually holds only the last call's messages. The unsampled, release,
 * lock and special release methods let the state change write into Errors, then reload the batch
 * through GetCharge with clearErrors false so those messages survive. Callers inspect Errors after
 * each call, because a failure shows up only as null, false or the unchanged input container.
 */
namespace belnetor.Sage100.Wawi.RENROZO.Chargen.RealTimeData.Helper
{
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using belnetor.RENROZO.Chargen;
    using belnetor.Sage100.Integration.Data;
    using belnetor.Sage100.Integration.Logging;
    using belnetor.Sage100.RealTimeData.Helper;
    using belnetor.Sage100.Wawi.RENROZO.Chargen.Entities.Charge;
    using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
    using belnetor.Sage100.Wawi.RENROZO.Freigaben;
    using belnetor.Sage100.Wawi.RENROZO.RealTimeData.Helper;
    using belnetor.Shared.Data;
    using ChargeHelper = belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.ChargeHelper;
    using HelperFunctions = belnetor.Sage100.RealTimeData.Helper.HelperFunctions;

    using Renlarex.OfficeLine.Engine;
    using Renlarex.OfficeLine.Shared;
    using Renlarex.Shared.RealTimeData.Common;

    /// <summary>
    /// Keeps one mandant, one application context and one error state for its lifetime. Every call
    /// on an instance reads or resets the same Errors, so results of one call must be read before
    /// the next one starts.
    /// </summary>
    public class ChargenManager : IDisposable
    {
        /// <summary>
        /// Passed to every helper call as the data context for the batch. Dispose sets it to null.
        /// </summary>
        private Mandant _mandant;

        private ApplicationContext _appContext;

        /// <summary>
        /// Shared sink for errors and warnings. The ChargenFreigabeManager calls and
        /// ChargeHelper.Save receive this object directly and append to it. The reads that follow
        /// then add their own messages to the same object.
        /// </summary>
        private ApplicationStateInfo _errors;

        /// <summary>
        /// No method in this class adds entries to this list. GetInfoMessageSummary only reads it
        /// and hands it to HelperFunctions.
        /// </summary>
        private IList<string> _infoMessageList;

        /// <summary>
        /// Set once by Dispose(bool) so that a second Dispose call does nothing.
        /// </summary>
        private bool _disposedValue;

        #region CTOR

        public ChargenManager(Mandant man, ApplicationContext appContext)
        {
            // Null arguments are rejected here with ArgumentNullException. This is the one failure
            // in the class that is thrown to the caller instead of being recorded in Errors.
            this._mandant = man ?? throw new ArgumentNullException(nameof(man));
            this._appContext = appContext ?? throw new ArgumentNullException(nameof(appContext));
            this._errors = new ApplicationStateInfo();
            this._infoMessageList = new List<string>();
        }

        #endregion CTOR

        #region Properties

        public Mandant Mandant { get => _mandant; }

        public ApplicationContext AppContext { get => _appContext; }

        /// <summary>
        /// Recreates an empty state object when the field is null, as it is after Dispose. Code
        /// that reads Errors therefore never gets null.
        /// </summary>
        public ApplicationStateInfo Errors { get => _errors ?? (_errors = new ApplicationStateInfo()); }

        public IList<string> InfoMessageList { get => _infoMessageList; }

        #endregion Properties

        #region Methods

        /// <summary>
        /// The summary text is built entirely by HelperFunctions from the current info message
        /// list. No try block guards this call.
        /// </summary>
        public string GetInfoMessageSummary()
        {
            return HelperFunctions.GetInfoMessageSummary(this._infoMessageList);
        }

        /// <summary>
        /// Returns null on failure, with the exception recorded in Errors. Pass clearErrors false
        /// to keep messages from earlier steps.
        /// </summary>
        /// <summary>
        /// The goods usage of a batch in and out (WareneinsatzHelper of 086). Job ids of 0 or less are drawn anew and
        /// passed back, so a caller reuses them; null on failure, with the exception in Errors.
        /// </summary>
        public Chargen.Entities.WareneinsatzContainer GetWareneinsatz(String artikelnummer, int auspraegungId, String charge, ref int jobIdIn, ref int jobIdOut, bool clearErrors)
        {
            try
            {
                if (clearErrors)
                    Errors.Clear();
                // Both ids are drawn anew when either one is 0 or less. For example, jobIdIn 5
                // with jobIdOut 0 replaces both, so the 5 is lost and the caller receives two new
                // ids.
                if (jobIdIn <= 0 || jobIdOut <= 0)
                    belnetor.Sage100.Wawi.RENROZO.Chargen.Wareneinsatz.WareneinsatzData.GetWareneinsatzJobIdInOut(out jobIdIn, out jobIdOut);
                // The ids finally used are the ones written back through the ref parameters, so a
                // later call with the same variables skips the draw.
                return Chargen.Wareneinsatz.WareneinsatzHelper.GetWareneinsatzContainer(this._mandant, artikelnummer, auspraegungId, charge, jobIdIn, jobIdOut);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
                return null;
            }
        }

        /// <summary>
        /// Loads the complete batch container through ChargeHelper with its last flag set to true.
        /// On failure it returns null and records the exception. The state-change methods pass
        /// clearErrors false so that messages already written by ChargenFreigabeManager stay in
        /// Errors.
        /// </summary>
        public ChargeMainContainer GetCharge(String artikelnummer, int auspraegungId, String charge, bool clearErrors)
        {
            try
            {
                if (clearErrors)
                    Errors.Clear();

                var cmplt = ChargeHelper.GetChargeMainContainer(this._mandant, artikelnummer, auspraegungId, charge, true);

                return cmplt;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
                return null;
            }
        }

        /// <summary>
        /// Forwards the container to ChargeHelper for display. Errors is not cleared first, so a
        /// failure here is appended to the messages of the previous call.
        /// </summary>
        public void ChargenVersandeinheitenAnzeigen(ChargeMainContainer chargeMainContainer)
        {
            try
            {
                ChargeHelper.ChargenVersandeinheitenAnzeigen(this._mandant, chargeMainContainer);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
            }
        }

        /// <summary>
        /// Works like ChargenVersandeinheitenAnzeigen: it does not clear Errors, and a failure only
        /// appends the exception.
        /// </summary>
        public void ChargenAnalysenmerkmaleAnzeigen(ChargeMainContainer chargeMainContainer)
        {
            try
            {
                ChargeHelper.ChargenAnalysenmerkmaleAnzeigen(this._mandant, chargeMainContainer);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
            }
        }

        /// <summary>
        /// Opens the batch of the first selected goods-usage row, on either the incoming or the
        /// outgoing side. focusUuid is left empty on every path.
        /// </summary>
        public ChargeMainContainer GotoCharge(ChargeMainContainer chargeMain, string aufrufer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                string artikelnummer = null;
                int auspraegungId = 0;
                string charge = null;

                // Matches the caller name against the two member names without regard to case, so
                // "chargewareneinsatzin" selects the incoming side.
                if (string.Equals(aufrufer, nameof(ChargeWareneinsatz.ChargeWareneinsatzIn), StringComparison.CurrentCultureIgnoreCase))
                {
                    // Only the first selected row is used; further selections are ignored. For
                    // incoming rows the article, variant and batch are read from the WE-prefixed
                    // properties.
                    var selItem = ChargeHelper.GetSelectedWareneinsatzItems(chargeMain, true).FirstOrDefault() ?? throw new OfficeLineException("Keine Charge ausgewählt.");
                    artikelnummer = selItem.WEArtikelnummer;
                    auspraegungId = selItem.WEAuspraegungID;
                    charge = selItem.WECharge;
                }
                else if (string.Equals(aufrufer, nameof(ChargeWareneinsatz.ChargeWareneinsatzOut), StringComparison.CurrentCultureIgnoreCase))
                {
                    // Outgoing rows carry the key in the plain Artikelnummer, AuspraegungID and
                    // Charge properties.
                    var selItem = ChargeHelper.GetSelectedWareneinsatzItems(chargeMain, false).FirstOrDefault() ?? throw new OfficeLineException("Keine Charge ausgewählt.");
                    artikelnummer = selItem.Artikelnummer;
                    auspraegungId = selItem.AuspraegungID;
                    charge = selItem.Charge;
                }
                else
                {
                    // Any other caller name ends up in the catch block below as a warning, and the
                    // method returns null.
                    throw new NotImplementedException("Der Aufrufer '" + aufrufer + "' wird nicht untersützt.");
                }

                // A selected row that has an empty article or batch counts as no selection.
                if (String.IsNullOrEmpty(artikelnummer)
                    || String.IsNullOrEmpty(charge))
                    throw new OfficeLineException("Keine Charge ausgewählt.");

                // GetCharge catches its own exceptions. A failed load therefore returns null with
                // the exception recorded in Errors, and it does not reach the catch block below.
                var cmplt = this.GetCharge(artikelnummer, auspraegungId, charge, true);
                return cmplt;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                // Exceptions from this method are recorded as warnings with the fixed code 25020,
                // not through AppendException. Only the message text is kept.
                this.Errors.AppendWarning(25020, ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Sets the batch to unsampled. Unlike the release, lock, reason and special release
        /// methods, it runs no FreigabeManager permission check before the change.
        /// </summary>
        public ChargeMainContainer ChargeUnbeprobt(ChargeMainContainer chargeMain, bool mitPaletten, bool nurPalettenInBestand, bool rekursiv, string benutzer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                var artikelnummer = chargeMain.Artikel;
                var auspraegungen = chargeMain.AuspraegungId;
                var charge = chargeMain.Charge;
                if (String.IsNullOrEmpty(artikelnummer)
                    || String.IsNullOrEmpty(charge))
                    throw new OfficeLineException("Keine Charge ausgewählt.");

                var app = this.AppContext.CurrentUser;
                // Messages from the state change are written into Errors. The GetCharge call that
                // follows passes clearErrors false and keeps them, together with any load errors.
                ChargenFreigabeManager.ChargeUnbeprobt(this.Mandant, artikelnummer, auspraegungen, charge, mitPaletten, nurPalettenInBestand, rekursiv, true, benutzer, Errors);

                var cmplt = this.GetCharge(artikelnummer, auspraegungen, charge, false);
                return cmplt;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                this.Errors.AppendWarning(25020, ex.Message);
                // On an exception the caller's own container is handed back unchanged. If the
                // reload in GetCharge fails instead, the method returns null.
                return chargeMain;
            }
        }

        /// <summary>
        /// Releases the batch only after the permission check succeeds. On denial it records an
        /// error and returns the input container untouched.
        /// </summary>
        public ChargeMainContainer ChargeFreigeben(ChargeMainContainer chargeMain, bool mitPaletten, bool nurPalettenInBestand, bool rekursiv, string benutzer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                // The permission result arrives through an out parameter, which may be null. The
                // null-conditional call then leaves infotext null, and the default text below
                // takes its place.
                var hasBerechtigung = FreigabeManager.HatBerechtigungChargeFreigeben(this.Mandant, benutzer, mitPaletten, out var stInfo);
                var infotext = stInfo?.GetDescriptionSummary();
                if (!hasBerechtigung)
                {
                    if (String.IsNullOrEmpty(infotext))
                        infotext = "Keine Berechtigung.";
                    TraceLog.LogError(infotext);
                    // A denial is recorded as an error, while exceptions are recorded as warnings.
                    // Both use code 25020.
                    Errors.AppendError(25020, infotext);
                    return chargeMain;
                }

                var artikelnummer = chargeMain.Artikel;
                var auspraegungen = chargeMain.AuspraegungId;
                var charge = chargeMain.Charge;
                if (String.IsNullOrEmpty(artikelnummer)
                    || String.IsNullOrEmpty(charge))
                    throw new OfficeLineException("Keine Charge ausgewählt.");

                var app = this.AppContext.CurrentUser;
                // The same applies here: messages added to Errors by the release are kept by
                // the reload on the next line.
                ChargenFreigabeManager.ChargeFreigeben(this.Mandant, artikelnummer, auspraegungen, charge, mitPaletten, nurPalettenInBestand, rekursiv, true, benutzer, Errors);

                var cmplt = this.GetCharge(artikelnummer, auspraegungen, charge, false);
                return cmplt;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                this.Errors.AppendWarning(25020, ex.Message);
                return chargeMain;
            }
        }

        /// <summary>
        /// Locks the batch with a reason, a measure and a comment after checking the right to
        /// change lock reasons. The reload follows the same pattern as ChargeFreigeben.
        /// </summary>
        public ChargeMainContainer ChargeSperren(ChargeMainContainer chargeMain, int sperrgrund, String sperrgrundBezeichnung, String massnahme, String kommentar, bool mitPaletten, bool nurPalettenInBestand, bool rekursiv, string benutzer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                var appinfo = new ApplicationStateInfo();
                // Passes false as the third argument of the permission check, where
                // ChargeSperrgrundAktivieren passes !setAktiv.
                var hasBerechtigung = FreigabeManager.HatBerechtigungChargeSperrgrundAendern(this.Mandant, benutzer, false, appinfo);
                var infotext = appinfo?.GetDescriptionSummary();
                if (!hasBerechtigung)
                {
                    if (String.IsNullOrEmpty(infotext))
                        infotext = "Keine Berechtigung.";
                    TraceLog.LogError(infotext);
                    Errors.AppendError(25020, infotext);
                    return chargeMain;
                }

                var artikelnummer = chargeMain.Artikel;
                var auspraegungen = chargeMain.AuspraegungId;
                var charge = chargeMain.Charge;
                if (String.IsNullOrEmpty(artikelnummer)
                    || String.IsNullOrEmpty(charge))
                    throw new OfficeLineException("Keine Charge ausgewählt.");

                // Only negative values are rejected, so a reason of 0 is passed on to
                // ChargenFreigabeManager.
                if (sperrgrund < 0)
                    throw new OfficeLineException("Kein Sperrgrund ausgewählt.");

                // The same applies here: messages added to Errors by the lock are kept by the
                // reload on the next line.
                ChargenFreigabeManager.ChargeSperren(this.Mandant, artikelnummer, auspraegungen, charge, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, mitPaletten, nurPalettenInBestand, rekursiv, true, benutzer, Errors);

                var cmplt = this.GetCharge(artikelnummer, auspraegungen, charge, false);
                return cmplt;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                this.Errors.AppendWarning(25020, ex.Message);
                return chargeMain;
            }
        }

        /// <summary>
        /// Switches the selected lock reasons on or off one by one. It then refreshes the status
        /// fields and lists of the caller's own container instead of returning a new one. focusUuid
        /// points at the row whose change most recently added an error.
        /// </summary>
        public ChargeMainContainer ChargeSperrgrundAktivieren(ChargeMainContainer chargeMain, bool setAktiv, bool mitPaletten, bool nurPalettenInBestand, bool rekursiv, string benutzer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                var appinfo = new ApplicationStateInfo();
                // The permission check receives !setAktiv, so switching reasons on and switching
                // them off may need different rights.
                var hasBerechtigung = FreigabeManager.HatBerechtigungChargeSperrgrundAendern(this.Mandant, benutzer, !setAktiv, appinfo);
                var infotext = appinfo?.GetDescriptionSummary();
                if (!hasBerechtigung)
                {
                    if (String.IsNullOrEmpty(infotext))
                        infotext = "Keine Berechtigung.";
                    TraceLog.LogError(infotext);
                    Errors.AppendError(25020, infotext);
                    return chargeMain;
                }

                if (String.IsNullOrEmpty(chargeMain.Artikel)
                    || String.IsNullOrEmpty(chargeMain.Charge))
                    throw new OfficeLineException("Keine Charge ausgewählt.");

                // Only reasons selected in the container are processed. With no selection the loop
                // does nothing, and the container is still refreshed below.
                var sperrgruende = ChargeHelper.GetSelectedSperrgrundItems(chargeMain);
                int nErr = 0;
                var uuid = String.Empty;
                foreach (var itm in sperrgruende)
                {
                    // Each reason's stored record is read with the mandant's main device
                    // connection and transaction. A reason without a stored record is skipped.
                    var csItm = ChargeSperrgrundData.Get(this.Mandant.MainDevice.RealConnection(), this.Mandant.MainDevice.RealTransaction(), this.Mandant.Id, chargeMain.Artikel, chargeMain.AuspraegungId, chargeMain.Charge, itm.Sperrgrund);
                    if (csItm != null)
                    {
                        // A change is applied only when the stored state differs from the wanted
                        // one. Switching on acts only when IstGesperrt is 0, and switching off
                        // only when it is nonzero.
                        if (setAktiv && csItm.IstGesperrt == 0)
                        {
                            ChargenFreigabeManager.ChargeSperrgrundAktivieren(this.Mandant, chargeMain.Artikel, chargeMain.AuspraegungId, chargeMain.Charge, csItm.Sperrgrund, setAktiv, mitPaletten, nurPalettenInBestand, rekursiv, true, benutzer, Errors);
                        }
                        if (!setAktiv && csItm.IstGesperrt != 0)
                        {
                            ChargenFreigabeManager.ChargeSperrgrundAktivieren(this.Mandant, chargeMain.Artikel, chargeMain.AuspraegungId, chargeMain.Charge, csItm.Sperrgrund, setAktiv, mitPaletten, nurPalettenInBestand, rekursiv, true, benutzer, Errors);
                        }
                        // Remembers the row whenever the error count rose since the last recorded
                        // count. For example, counts of 0, 1 and 1 after three rows focus the
                        // second row, while 0, 1 and 2 focus the third.
                        if (this.Errors.NumberOfErrors > nErr)
                        {
                            uuid = DataServiceHelper.GetUuid(itm.Bag);
                            nErr = this.Errors.NumberOfErrors;
                        }
                    }
                }

                // Reloads with the last flag false. A missing batch throws, and the catch block
                // records it as a warning.
                var newCmplt = ChargeHelper.GetChargeMainContainer(this._mandant, chargeMain.Artikel, chargeMain.AuspraegungId, chargeMain.Charge, false)
                              ?? throw new ApplicationException("Charge ''" + chargeMain.Charge + " nicht gefunden.");
                // Copies only the fields that differ into the existing object. Other data the
                // caller holds in chargeMain is kept.
                if (!Object.Equals(chargeMain.IstFreigegeben,
                    newCmplt.IstFreigegeben))
                    chargeMain.IstFreigegeben = newCmplt.IstFreigegeben;
                if (!Object.Equals(chargeMain.abaFreigabeStatus,
                    newCmplt.abaFreigabeStatus))
                    chargeMain.abaFreigabeStatus = newCmplt.abaFreigabeStatus;
                if (!Object.Equals(chargeMain.Freigabedatum,
                        newCmplt.Freigabedatum))
                    chargeMain.Freigabedatum = newCmplt.Freigabedatum;
                if (!Object.Equals(chargeMain.FreigegebenVon,
                        newCmplt.FreigegebenVon))
                    chargeMain.FreigegebenVon = newCmplt.FreigegebenVon;
                if (!Object.Equals(chargeMain.Sperrgrund,
                        newCmplt.Sperrgrund))
                    chargeMain.Sperrgrund = newCmplt.Sperrgrund;
                if (!Object.Equals(chargeMain.SperrgrundKommentar,
                        newCmplt.SperrgrundKommentar))
                    chargeMain.SperrgrundKommentar = newCmplt.SperrgrundKommentar;
                if (!Object.Equals(chargeMain.Sonderfreigabe,
                        newCmplt.Sonderfreigabe))
                    chargeMain.Sonderfreigabe = newCmplt.Sonderfreigabe;

                // The lists are emptied before they are read again, so the stored rows are not
                // appended to the old entries.
                chargeMain.Sperrgruende.Clear();
                chargeMain.Sonderfreigaben.Clear();
                ChargeHelper.ReadChargeSperrgruende(this.Mandant, chargeMain);
                ChargeHelper.ReadChargeSonderfreigaben(this.Mandant, chargeMain);

                // Stays empty when no reason added an error.
                focusUuid = uuid;
                return chargeMain;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                this.Errors.AppendWarning(25020, ex.Message);
                return chargeMain;
            }
        }

        /// <summary>
        /// Grants a special release after the permission check and rejects negative values. It then
        /// reloads through GetCharge and keeps the messages from the change.
        /// </summary>
        public ChargeMainContainer ChargeSonderfreigabe(ChargeMainContainer chargeMain, int sonderfreigabe, String sonderfreigabeBezeichnung, bool mitPaletten, bool nurPalettenInBestand, bool rekursiv, string benutzer, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                var appinfo = new ApplicationStateInfo();
                // Passes true as the third argument of the special release permission check.
                var hasBerechtigung = FreigabeManager.HatBerechtigungChargeSonderfreigabeAendern(this.Mandant, benutzer, true, appinfo);
                var infotext = appinfo?.GetDescriptionSummary();
                if (!hasBerechtigung)
                {
                    if (String.IsNullOrEmpty(infotext))
                        infotext = "Keine Berechtigung.";
                    TraceLog.LogError(infotext);
                    Errors.AppendError(25020, infotext);
                    return chargeMain;
                }

                var artikelnummer = chargeMain.Artikel;
                var auspraegungen = chargeMain.AuspraegungId;
                var charge = chargeMain.Charge;
                if (String.IsNullOrEmpty(artikelnummer)
                    || String.IsNullOrEmpty(charge))
                    throw new OfficeLineException("Keine Charge ausgewählt.");

                if (sonderfreigabe < 0)
                    throw new OfficeLineException("Keine Sonderfreigabe ausgewählt.");

                // The same applies here: messages added to Errors by the special release are
                // kept by the reload on the next line.
                ChargenFreigabeManager.ChargeSonderfreigabe(this.Mandant, artikelnummer, auspraegungen, charge, sonderfreigabe, sonderfreigabeBezeichnung, mitPaletten, nurPalettenInBestand, rekursiv, true, benutzer, Errors);

                var cmplt = this.GetCharge(artikelnummer, auspraegungen, charge, false);
                return cmplt;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                this.Errors.AppendWarning(25020, ex.Message);
                return chargeMain;
            }
        }

        /// <summary>
        /// Saves the container through ChargeHelper. Errors is cleared first, and the helper writes
        /// its messages into it. The helper also sets focusUuid.
        /// </summary>
        public bool Save(ChargeMainContainer chargeMain, bool useOwnTrans, out string focusUuid)
        {
            focusUuid = string.Empty;
            try
            {
                Errors.Clear();

                // useOwnTrans is passed through unchanged. An exception returns false, and
                // focusUuid keeps whatever value it had by then.
                return ChargeHelper.Save(this._mandant, chargeMain, useOwnTrans, Errors, out focusUuid);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                Errors.AppendException(ex);
                return false;
            }
        }

        #endregion Methods

        #region IDispose

        /// <summary>
        /// On the first call with disposing true, only the mandant and the error state are set to
        /// null. Later calls find the flag set and do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this._disposedValue)
            {
                if (disposing)
                {
                    this._mandant = null;
                    this._errors = null;
                }

                this._disposedValue = true;
            }
        }

        /// <summary>
        /// Always passes true, because this class only releases references and owns nothing that
        /// needs freeing without a dispose call.
        /// </summary>
        public void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in der Methode "Dispose(bool disposing)" ein.
            Dispose(disposing: true);
        }

        #endregion IDispose
    }
}
