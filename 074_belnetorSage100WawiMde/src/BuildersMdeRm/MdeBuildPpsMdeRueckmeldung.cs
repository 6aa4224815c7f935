/*
 * Turns pending production feedback records into PPS feedback postings, saves them, and writes the
 * outcome back to each record. The constructor loads the pending records once. Execute first
 * handles records without a batch id, one at a time. It then groups records by client and batch id
 * and splits each group's quantities and time across its members before posting the group
 * together. For every record, Prepare validates it, builds a Rueckmeldung with costs into the
 * shared Rueckmeldungen list, and may add a position to a follow-up MDE document in FolgeBelege.
 * ExecuteIntern saves those and writes handles, errors and warnings back to the records. Both
 * lists are cleared before each unit so nothing carries over between units.
 */
using Renlarex.Core.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Mde;
using static belnetor.Mde.SecurityParameter;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Pps;
using belnetor.Sage100.Wawi.Mde.Helpers;
using belnetor.Shared.Data;
using belnetor.Shared.FromSage;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.Entities;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pps.Fertigungsauftrag;
using Renlarex.OfficeLine.Pps.RueckmeldungEngine;
using Renlarex.OfficeLine.Pps.Tool;
using Renlarex.OfficeLine.Shared;
using Mathematic = Renlarex.OfficeLine.Shared.Mathematic;
using ArtikelMengenart = belnetor.Shared.FromSage.ArtikelMengenart;

namespace belnetor.Sage100.Wawi.Mde.BuildersMdeRm
{
    /// <summary>
    /// One instance works on one loaded set of records. FaBelegManager and the two lookup caches
    /// live for the whole instance, while Rueckmeldungen and FolgeBelege are reset for every
    /// processing unit.
    /// </summary>
    public class MdeBuildPpsMdeRueckmeldung
    {
        public Mandant Mandant { get; private set; }

        public ApplicationStateInfo Errors { get; internal set; }

        /// <summary>
        /// Shared across all units: Prepare asks it to reactivate orders and fetch order documents,
        /// and ExecuteIntern calls BeendenReactivated on it after each unit's feedbacks are saved.
        /// </summary>
        public FaBelegManager FaBelegManager { get; } = new FaBelegManager();

        /// <summary>
        /// Filled only by the constructor. ExecuteBatchId overwrites Menge, MengeGut,
        /// DatumZeitStart and DatumZeitEnde of batch records in place before they are prepared.
        /// </summary>
        public List<MdeRueckmeldung> MdeRueckmeldungen { get; } = new List<MdeRueckmeldung>();

        /// <summary>
        /// Feedbacks of the current unit, appended by PrepareRueckmeldung and saved by
        /// ExecuteIntern. A record whose preparation threw before the Add has no entry here.
        /// </summary>
        public List<Rueckmeldung> Rueckmeldungen { get; set; } = new List<Rueckmeldung>();

        /// <summary>
        /// Keyed by ReferenzBelID, so several records for the same order within one unit share one
        /// follow-up document with one position each.
        /// </summary>
        public Dictionary<int, MdeBeleg> FolgeBelege { get; } = new Dictionary<int, MdeBeleg>();

        /// <summary>
        /// Read once in the constructor. Only the value ArbeitsgangAlsStandard makes
        /// GetArbeitsplatz resolve a workplace; any other value leaves the scanned number
        /// unchanged.
        /// </summary>
        private readonly MdePpsZeiterfassungScanModus _scanModeArbeitsplatz;

        /// <summary>
        /// Cache keyed as "belId:belPosId:belPosIdAg". Only hits of the operation-position query
        /// are stored, so a miss queries the database again on the next call with the same key.
        /// </summary>
        private readonly Dictionary<string, PpsFaBelegeAGPositionenItem> faPosItemsAg = new Dictionary<string, PpsFaBelegeAGPositionenItem>();

        /// <summary>
        /// Keyed by the lowercased operation number, so cached lookups ignore case. The database
        /// query on a miss still uses the text as given.
        /// </summary>
        private readonly Dictionary<string, PpsArbeitsgaengeItem> arbeitsgaengeItems = new Dictionary<string, PpsArbeitsgaengeItem>();

        public MdeBuildPpsMdeRueckmeldung(Mandant man, ApplicationStateInfo errors, int selectTopData)
        {
            Mandant = man;
            Errors = errors;
            // The company property value is converted to a short and cast to the scan-mode enum.
            _scanModeArbeitsplatz = (MdePpsZeiterfassungScanModus) ConversionHelper.ToInt16(Mandant.PropertyManager.GetValue(250200481));
            // Only records with these two booking type ids are loaded.
            var buchungsartId = new short[]
            {
                1,
                5
            };
            // Loading runs on the client's main connection and transaction, the same ones every
            // later read and update in this class uses. selectTopData is passed on as the
            // selection limit.
            MdeRueckmeldungen.AddRange(MdeRueckmeldungenData.Get2Verarbeiten(Mandant.MainDevice.RealConnection(),
                Mandant.MainDevice.RealTransaction(), Mandant.Id, buchungsartId, selectTopData));
        }

        /// <summary>
        /// Each phase has its own try block, so a failure in the single-record phase does not stop
        /// the batch phase. Exceptions are only logged and never reach the caller.
        /// </summary>
        public void Execute()
        {
            try
            {
                ExecuteNoBatchId();
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
            }

            try
            {
                ExecuteBatchId();
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
            }
        }

        private void ExecuteNoBatchId()
        {
            // Records whose BatchID converts to a null, empty or whitespace string are each posted
            // as their own unit.
            foreach (var mdeRueckmeldung in MdeRueckmeldungen.Where(r =>
                string.IsNullOrWhiteSpace(ConversionHelper.ToString(r.BatchID))))
            {
                // Both lists must be cleared first because Prepare appends to them; otherwise the
                // previous record's feedbacks and documents would be saved again.
                Rueckmeldungen.Clear();
                FolgeBelege.Clear();
                Prepare(mdeRueckmeldung);
                ExecuteIntern();
            }
        }

        private void ExecuteBatchId()
        {
            // Records are grouped by client and by BatchID exactly as stored, so batch ids that
            // differ only in case or spacing form separate groups.
            foreach (var mdeRueckmeldungen in MdeRueckmeldungen
                         .Where(r => !string.IsNullOrWhiteSpace(ConversionHelper.ToString(r.BatchID)))
                         .GroupBy(k => new
                         {
                             mandant = k.Mandant,
                             batchId = k.BatchID
                         }))
            {
                Rueckmeldungen.Clear();
                FolgeBelege.Clear();
                // The group total is the largest value among the members, not their sum, and
                // missing values count as zero. For example, quantities 10, 10 and null give a
                // total of 10.
                var totalMenge = mdeRueckmeldungen.Max(r => r.Menge ?? decimal.Zero);
                // The ...Av variables hold what is still left to hand out. Each member's share is
                // capped by them so the assigned parts never exceed the total.
                var mengeAv = totalMenge;
                var totalMengeGut = mdeRueckmeldungen.Max(r => r.MengeGut ?? decimal.Zero);
                var mengeGutAv = totalMengeGut;
                // The time total is later subtracted with AddSeconds, so IstZeit is treated as
                // seconds here.
                var totalSzs = mdeRueckmeldungen.Max(r => r.IstZeit ?? 0);
                var totalSzsAv = totalSzs;
                // The latest end time in the group; the members' time slots are laid out backwards
                // from it.
                var dateTimeEnd = mdeRueckmeldungen.Max(r => r.DatumZeitEnde.GetValueOrDefault());
                // Distribution rows are loaded for every order and every non-blank workplace in
                // the group at once, then filtered per record below.
                var verteiler = BuildPpsData.GetMdeRueckmeldungVerteiler(Mandant,
                    mdeRueckmeldungen.Select(r => r.ReferenzBelID).Distinct().ToArray(),
                    mdeRueckmeldungen.Where(r => !string.IsNullOrWhiteSpace(r.Arbeitsplatznummer))
                        .Select(r => r.Arbeitsplatznummer).Distinct().ToArray());
                // Fills in equal percentages when no row of the loaded list carries any.
                RefreshVerteiler(verteiler);
                foreach (var mdeRueckmeldung in mdeRueckmeldungen)
                {
                    // Only rows of the record's own order are searched. If none matches, a fresh
                    // distribution object is used instead, so the share expressions below never
                    // see null.
                    var verteilerItem = GetVerteilerItem(mdeRueckmeldung,
                                 verteiler.Where(b => b.BelId == mdeRueckmeldung.ReferenzBelID).ToList()) ??
                             new MdeRueckmeldungVerteiler();
                    // The share is the group total times the row's percentage, rounded to the
                    // article's stock decimals. For example, total 10 at 33 % with 0 decimals
                    // gives Round(3.3, 0) = 3. It stays zero when nothing is left or the
                    // percentage is not positive.
                    var doMenteil = mengeAv != 0 && verteilerItem.AnteilProzentMenge > 0
                        ? Mathematic.Round(totalMenge * verteilerItem.AnteilProzentMenge / 100,
                            mdeRueckmeldung.ArtikelItem.DezimalstellenLager ?? 0)
                        : decimal.Zero;
                    // Capping at the remainder means later members can get less than their
                    // percentage. For example, total 10 with shares 60 % and 60 % gives 6 and then
                    // 4.
                    mdeRueckmeldung.Menge = doMenteil > mengeAv ? mengeAv : doMenteil;
                    mengeAv -= mdeRueckmeldung.Menge ?? decimal.Zero;
                    if (mengeAv < decimal.Zero) mengeAv = 0;
                    // The good quantity is split the same way, with its own total and its own
                    // remainder.
                    var mengeGutAnteil = mengeGutAv != 0 &&
                             verteilerItem.AnteilProzentMenge > 0
                        ? Mathematic.Round(totalMengeGut * verteilerItem.AnteilProzentMenge / 100,
                            mdeRueckmeldung.ArtikelItem.DezimalstellenLager ?? 0)
                        : decimal.Zero;
                    mdeRueckmeldung.MengeGut = mengeGutAnteil > mengeGutAv ? mengeGutAv : mengeGutAnteil;
                    mengeGutAv -= mdeRueckmeldung.MengeGut ?? decimal.Zero;
                    if (mengeGutAv < decimal.Zero) mengeGutAv = 0;
                    // The time share is rounded to whole seconds and converted to int.
                    var istZeitAnteil = ConversionHelper.ToInt32(totalSzsAv != 0 && verteilerItem.AnteilProzentStueckzeit > 0
                        ? Mathematic.Round(totalSzs * verteilerItem.AnteilProzentStueckzeit / 100, 0)
                        : decimal.Zero);
                    // The member's slot ends where the previous one started. For example, an end
                    // of 12:00:00 with 600 s split 50/50 gives 11:55–12:00 for the first member
                    // and 11:50–11:55 for the second.
                    mdeRueckmeldung.DatumZeitStart = dateTimeEnd.AddSeconds((istZeitAnteil > totalSzsAv ? totalSzsAv : istZeitAnteil) * -1);
                    mdeRueckmeldung.DatumZeitEnde = dateTimeEnd;
                    dateTimeEnd = mdeRueckmeldung.DatumZeitStart.GetValueOrDefault();
                    // Only the part actually assigned is subtracted, so the remainder never goes
                    // below zero. The following check guards that as well.
                    totalSzsAv -= istZeitAnteil > totalSzsAv ? totalSzsAv : istZeitAnteil;
                    if (totalSzsAv < 0) totalSzsAv = 0;
                    // Prepare must come after the split because PrepareRueckmeldung copies these
                    // values and compares them with the loaded ones to write notes.
                    Prepare(mdeRueckmeldung);
                }

                // All feedbacks of the group are saved together only after every member has been
                // prepared.
                ExecuteIntern();
            }
        }

        /// <summary>
        /// Saves the current unit. Any exception ends the whole step: the remaining feedbacks, the
        /// BeendenReactivated call and the follow-up saving are then skipped, and the exception is
        /// only logged.
        /// </summary>
        private void ExecuteIntern()
        {
            try
            {
                foreach (var rueckmeldung in Rueckmeldungen)
                {
                    // Each feedback is saved in its own call. Problems reported on
                    // rueckmeldung.Errors are handled below rather than thrown.
                    RueckmeldungProvider.SaveRueckmeldungen(Mandant, new List<Rueckmeldung> { rueckmeldung });
                    // Back-reference to the source record, stored by PrepareRueckmeldung.
                    var mdeRueckmeldung =
                        (MdeRueckmeldung) rueckmeldung.GarritixProperties.ObjectValues["belnetorMdeRueckmeldung"];
                    // A handle of 0 means the feedback was not saved. That 0 is written back as
                    // well.
                    mdeRueckmeldung.FARueckMeldungID = rueckmeldung.RueckmeldungsHandle;
                    mdeRueckmeldung.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                    mdeRueckmeldung.StatusDatum = DateTime.Now;
                    if (rueckmeldung.Errors.Any())
                    {
                        // With handle 0 the messages become the error text and Status 1. With a
                        // positive handle they are stored as warnings, the error text is cleared
                        // and Status is 0.
                        mdeRueckmeldung.MdeFehler = rueckmeldung.RueckmeldungsHandle == 0
                            ? rueckmeldung.Errors.GetDescriptionSummary()
                            : null;
                        mdeRueckmeldung.MdeWarnungen = rueckmeldung.RueckmeldungsHandle > 0
                            ? rueckmeldung.Errors.GetDescriptionSummary()
                            : null;
                        mdeRueckmeldung.Status = (short) (!string.IsNullOrWhiteSpace(
                            ConversionHelper.ToString(mdeRueckmeldung.MdeFehler))
                            ? 1
                            : 0);
                        MdeRueckmeldungenData.UpdateError(Mandant.MainDevice.RealConnection(),
                            Mandant.MainDevice.RealTransaction(), mdeRueckmeldung);
                    }

                    // Runs for every saved feedback, whether or not it had messages.
                    MdeRueckmeldungenData.UpdateFaRueckMeldungID(Mandant.MainDevice.RealConnection(),
                        Mandant.MainDevice.RealTransaction(), mdeRueckmeldung);
                }

                try
                {
                    // Exceptions here are swallowed so the follow-up documents below are still
                    // saved.
                    FaBelegManager.BeendenReactivated(Mandant);
                }
                catch (Exception)
                {
                }

                // Every follow-up document of the unit is stored in Add mode. This does not depend
                // on whether the unit's feedbacks were saved successfully.
                FolgeBelege.Values.ForEach(m => MdeBelegeData.Save(Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(), m, TableMode.Add));
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
            }
        }

        /// <summary>
        /// Equal split for distribution rows that carry no percentages. The quantity and piece-time
        /// percentages are handled independently; one is replaced only when every row has zero for
        /// it.
        /// </summary>
        private static void RefreshVerteiler(List<MdeRueckmeldungVerteiler> verteiler)
        {
            if (verteiler == null || !verteiler.Any()) return;
            // Integer division: three rows give 33 each. A total of 10 then yields 3 + 3 + 3, and
            // the remaining 1 is not assigned to anyone.
            var proz = 100 / verteiler.Count;
            if (!verteiler.Exists(v => v.AnteilProzentMenge != decimal.Zero))
                verteiler.ForEach(v => v.AnteilProzentMenge = proz);
            if (!verteiler.Exists(v => v.AnteilProzentStueckzeit != decimal.Zero))
                verteiler.ForEach(v => v.AnteilProzentStueckzeit = proz);
        }

        /// <summary>
        /// Prepares one record. Any exception stores its message on the record with Status 1. If
        /// PrepareFolgebeleg throws after PrepareRueckmeldung succeeded, the feedback is already in
        /// Rueckmeldungen and is still saved by ExecuteIntern, which may then overwrite the error
        /// fields.
        /// </summary>
        private void Prepare(MdeRueckmeldung mdeRueckmeldung)
        {
            // The document type is looked up by the record's key first. Otherwise the first type
            // with a nonzero ZeiterfassungModus is used. If both fail, reading Command below
            // throws and the record is marked as failed.
            mdeRueckmeldung.MdeBelegart = !string.IsNullOrWhiteSpace(mdeRueckmeldung.MdeBelegkennzeichen)
                ? MdeBelegartData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                    mdeRueckmeldung.MdeBelegkennzeichen, true)
                : null;
            if (mdeRueckmeldung.MdeBelegart == null)
                mdeRueckmeldung.MdeBelegart = MdeBelegartData
                    .Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(), true).Values
                    .FirstOrDefault(b => b.ZeiterfassungModus.GetValueOrDefault() != 0);
            try
            {
                // Order of checks: licenses, order state, then optional reactivation, and only
                // then building the feedback and follow-up position.
                SecurityValidation(mdeRueckmeldung);
                ValidateFaBeleg(mdeRueckmeldung.ReferenzBelID,  mdeRueckmeldung.MdeBelegkennzeichen);
                // The document type's Command text can carry the parameter
                // IgnoreReactivateFaIfRequired. When it converts to true, the order is not handed
                // to ReactivateIfRequired.
                if (!ConversionHelper.ToBoolean(
                        Expression.GetParameter(ConversionHelper.ToString(mdeRueckmeldung.MdeBelegart.Command),
                            "IgnoreReactivateFaIfRequired")))
                    FaBelegManager.ReactivateIfRequired(Mandant, mdeRueckmeldung.ReferenzBelID);
                PrepareRueckmeldung(mdeRueckmeldung);
                PrepareFolgebeleg(mdeRueckmeldung);
            }
            catch (Exception exception)
            {
                mdeRueckmeldung.MdeFehler = exception.Message;
                mdeRueckmeldung.Status = 1;
                MdeRueckmeldungenData.UpdateError(Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(), mdeRueckmeldung);
            }
        }

        /// <summary>
        /// The order check only applies when some property of type 1 for this key has a value that
        /// converts to true. In that case an order for which AuftragBeendet returns true makes the
        /// record fail with error 25020.
        /// </summary>
        private void ValidateFaBeleg(int belId, string mdeKennzeichen)
        {
            var eigenschaften = EigenschaftData.Get(Mandant.MainDevice.RealConnection(),
                Mandant.MainDevice.RealTransaction(), Mandant.Id, 1, mdeKennzeichen);
            if (!eigenschaften.Any(e => ConversionHelper.ToBoolean(e.Wert))) return;
            if (FertigungsAuftragProvider.AuftragBeendet(Mandant, belId))
                throw new OfficeLineException(25020,
                    string.Format("Fertigungsauftrag {0} ist beendet.", belId));
        }

        /// <summary>
        /// No follow-up position is made without a document type, without a follow-up type, or when
        /// MengeGut is exactly 0. A null MengeGut does not equal 0, so it still creates a position
        /// with no quantity.
        /// </summary>
        private void PrepareFolgebeleg(MdeRueckmeldung mdeRueckmeldung)
        {
            try
            {

                if (mdeRueckmeldung.MdeBelegart == null ||
                    string.IsNullOrWhiteSpace(mdeRueckmeldung.MdeBelegart?.MdeFolgeBelegart)) return;
                MdeBeleg b;
                if (mdeRueckmeldung.MengeGut == 0) return;
                b = GetMdeBeleg(mdeRueckmeldung);
                CreateMdePosition(mdeRueckmeldung, b);
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
                // Rethrown after logging so Prepare records the failure on the record.
                throw;
            }
        }

        private void PrepareRueckmeldung(MdeRueckmeldung mdeRueckmeldung)
        {
            try
            {
                // A null Typ is passed as 0. A null result is turned into an exception naming the
                // order.
                var rueckmeldung = RueckmeldungProvider.CreateRueckmeldung(Mandant, mdeRueckmeldung.ReferenzBelID,
                                       mdeRueckmeldung.Typ.GetValueOrDefault()) ??
                                   throw new OfficeLineException(
                                       string.Format("Fehler beim Erzeugen der Rückmeldung für Fertigungsauftrag {0}",
                                           mdeRueckmeldung.ReferenzBelID));
                // An explicit position id wins. Otherwise the operation position is looked up from
                // order and workplace number, and the handle becomes 0 when none is found.
                if (mdeRueckmeldung.ReferenzBelPosID != 0)
                    rueckmeldung.BelegPositionsHandle = mdeRueckmeldung.ReferenzBelPosID;
                else
                    rueckmeldung.BelegPositionsHandle = PpsDataFunctions
                        .GetBelegPositionsHandleAG(Mandant, mdeRueckmeldung.ReferenzBelID,
                            mdeRueckmeldung.Arbeitsplatznummer).GetValueOrDefault();
                // The feedback's BelegHandle is passed as the order id for the workplace lookup.
                rueckmeldung.Arbeitsplatznummer = GetArbeitsplatz(mdeRueckmeldung, rueckmeldung.BelegHandle,
                    rueckmeldung.BelegPositionsHandle, mdeRueckmeldung.ReferenzBelPosIdAG);
                rueckmeldung.Mitarbeiternummer =
                    PpsFunctions.Mitarbeiternummer(Mandant, mdeRueckmeldung.Mitarbeiternummer);
                // Missing times become DateTime.MinValue and missing quantities become zero on the
                // feedback.
                rueckmeldung.DatumZeitStart = mdeRueckmeldung.DatumZeitStart.GetValueOrDefault();
                rueckmeldung.DatumZeitEnde = mdeRueckmeldung.DatumZeitEnde.GetValueOrDefault();
                rueckmeldung.IstRuesten = mdeRueckmeldung.IstRuesten.GetValueOrDefault();
                rueckmeldung.Menge = mdeRueckmeldung.Menge.GetValueOrDefault();
                rueckmeldung.MengeGut = mdeRueckmeldung.MengeGut.GetValueOrDefault();
                rueckmeldung.IstRuesten = mdeRueckmeldung.IstRuesten.GetValueOrDefault();
                rueckmeldung.IstEnde = mdeRueckmeldung.IstEnde;
                rueckmeldung.Stillstandnummer = mdeRueckmeldung.Stillstandnummer;
                // Both factors are 1, so the cost totals equal the hour-based price without any
                // reduction.
                rueckmeldung.ArbeitsplatzanteilFaktor = decimal.One;
                rueckmeldung.LohnanteilFaktor = decimal.One;
                rueckmeldung.Wkz = Mandant.WaehrungsManager.GetEigenwaehrung().Wkz;
                // Allows the workplace wage rate to be used for operating time when no employee is
                // set; see CalculateRueckmeldungKosten.
                rueckmeldung.LohnKostenArbeitsplatzGet = true;
                // Existing text is kept and the record's key string is appended on a new line.
                if (string.IsNullOrWhiteSpace(rueckmeldung.Zusatztext))
                    rueckmeldung.Zusatztext = "";
                else
                    rueckmeldung.Zusatztext += Environment.NewLine;
                rueckmeldung.Zusatztext += mdeRueckmeldung.ToMdeRueckMeldungIDKeyParameterString();
                // Each value that differs from the one originally loaded adds a note with the
                // loaded value. For example, a batch share of 3 against a loaded quantity of 10
                // adds "; erf. Menge: 10".
                if (mdeRueckmeldung.DatumZeitStart != mdeRueckmeldung.DatumZeitStartLoad)
                    rueckmeldung.Zusatztext += string.Format("; erf. Startzeit: {0}",
                        mdeRueckmeldung.DatumZeitStartLoad.GetValueOrDefault());
                if (mdeRueckmeldung.DatumZeitEnde != mdeRueckmeldung.DatumZeitEndeLoad)
                    rueckmeldung.Zusatztext += string.Format("; erf. Endezeit: {0}",
                        mdeRueckmeldung.DatumZeitEndeLoad.GetValueOrDefault());
                if (mdeRueckmeldung.Menge != mdeRueckmeldung.MengeLoad)
                    rueckmeldung.Zusatztext += string.Format("; erf. Menge: {0}",
                        mdeRueckmeldung.MengeLoad.GetValueOrDefault());
                if (mdeRueckmeldung.MengeGut != mdeRueckmeldung.MengeGutLoad)
                    rueckmeldung.Zusatztext += string.Format("; erf. Gutmenge: {0}",
                        mdeRueckmeldung.MengeGutLoad.GetValueOrDefault());
                // Links the feedback to its record so ExecuteIntern can write results back after
                // saving.
                rueckmeldung.GarritixProperties.ObjectValues["belnetorMdeRueckmeldung"] = mdeRueckmeldung;
                mdeRueckmeldung.SetParameter("Rueckmeldung", rueckmeldung);
                // Costs are filled before the feedback joins the list, using the workplace and
                // employee already set above.
                CalculateRueckmeldungKosten(rueckmeldung);
                Rueckmeldungen.Add(rueckmeldung);
            }
            catch (Exception exception)
            {
                TraceLog.LogException(exception);
                throw;
            }
        }

        /// <summary>
        /// Only feedbacks of type 1 get costs. m1 is the workplace hours and m2 the employee hours,
        /// each reduced by the pause only when its own flag allows.
        /// </summary>
        private void CalculateRueckmeldungKosten(Rueckmeldung rueckmeldung)
        {
            if (rueckmeldung.RueckmeldungTyp != 1) return;
            bool mitPausenAbzugMa;
            // Elapsed time in hours; for example, 08:00 to 10:30 gives 2.5.
            var m1 = ConversionHelper.ToDecimal(rueckmeldung.DatumZeitEnde.Subtract(rueckmeldung.DatumZeitStart)
                .TotalHours);
            var m2 = m1;
            if (!string.IsNullOrWhiteSpace(rueckmeldung.Arbeitsplatznummer))
            {
                var sql =
                    "select Pausenabzug from ELBELORPpsArbeitsplaetze with (readuncommitted) where Mandant = @Mandant AND Arbeitsplatznummer = @Arbeitsplatznummer";
                // The workplace pause flag is read from ELBELORPpsArbeitsplaetze only when a
                // workplace number is set.
                rueckmeldung.MitPausenAbzugArbeitsplatz = Mandant.MainDevice
.QueryFirstOrDefault<bool>(sql,
                    new {Mandant = Mandant.Id, Arbeitsplatznummer = rueckmeldung.Arbeitsplatznummer});
            }

            if (!string.IsNullOrWhiteSpace(rueckmeldung.Mitarbeiternummer))
            {
                var sql =
                    "select Pausenabzug from ELBELORMitarbeiter with (readuncommitted) where Mandant = @Mandant AND Nummer = @Mitarbeiternummer";
                mitPausenAbzugMa = Mandant.MainDevice.QueryFirstOrDefault<bool>(sql,
                    new {Mandant = Mandant.Id, Mitarbeiternummer = rueckmeldung.Mitarbeiternummer});
            }
            else
            {
                // Without an employee, the employee-hours flag follows the workplace flag.
                mitPausenAbzugMa = rueckmeldung.MitPausenAbzugArbeitsplatz;
            }

            // A pause is only looked up when none is set yet, one of the two flags is on, and the
            // feedback allows pause deduction.
            if (rueckmeldung.Pause == decimal.Zero && ((rueckmeldung.MitPausenAbzugArbeitsplatz ||
                                                       mitPausenAbzugMa) && rueckmeldung.MitPausenabzug))
            {
                rueckmeldung.Pause = Renlarex.OfficeLine.Pps.RueckmeldungEngine.Tools.PauseGet(Mandant, rueckmeldung.Mitarbeiternummer,
                    rueckmeldung.Arbeitsplatznummer, rueckmeldung.DatumZeitStart, rueckmeldung.DatumZeitEnde, 2);
            }

            // The pause is divided by 60 before being subtracted from hours. For example, 30 gives
            // 0.5, so 2.5 h becomes 2.0 h.
            if (rueckmeldung.MitPausenAbzugArbeitsplatz && rueckmeldung.MitPausenabzug)
                m1 -= rueckmeldung.Pause / 60;
            if (mitPausenAbzugMa && rueckmeldung.MitPausenabzug)
                m2 -= rueckmeldung.Pause / 60;

            // Rates that are already nonzero are kept. The one exception is the setup wage, which
            // is always taken from the employee when an employee number is set.
            if (rueckmeldung.IstRuesten)
            {
                if (rueckmeldung.ArbeitsplatzKostenRuestenIst == decimal.Zero)
                {
                    rueckmeldung.ArbeitsplatzKostenRuestenIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(
                        Mandant, 1, rueckmeldung.Arbeitsplatznummer, 1);
                }

                if (rueckmeldung.LohnKostenRuestenIst == decimal.Zero &&
                    string.IsNullOrWhiteSpace(rueckmeldung.Mitarbeiternummer))
                {
                    rueckmeldung.LohnKostenRuestenIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(
                        Mandant, 1, rueckmeldung.Arbeitsplatznummer, 3);
                }
                else if (!string.IsNullOrWhiteSpace(rueckmeldung.Mitarbeiternummer))
                {
                    rueckmeldung.LohnKostenRuestenIst =
                        Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(Mandant, 1,
                            rueckmeldung.Mitarbeiternummer, 5);
                }
            }
            else
            {
                if (rueckmeldung.ArbeitsplatzKostenBetriebIst == decimal.Zero)
                {
                    rueckmeldung.ArbeitsplatzKostenBetriebIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(
                        Mandant, 1, rueckmeldung.Arbeitsplatznummer, 2);
                }

                // An operating wage rate comes from the workplace only when no employee is set and
                // LohnKostenArbeitsplatzGet is true; otherwise the employee rate is used.
                if (rueckmeldung.LohnKostenBetriebIst == decimal.Zero)
                {
                    if (string.IsNullOrWhiteSpace(rueckmeldung.Mitarbeiternummer) &&
                        rueckmeldung.LohnKostenArbeitsplatzGet)
                    {
                        rueckmeldung.LohnKostenBetriebIst = Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(
                            Mandant, 1, rueckmeldung.Arbeitsplatznummer, 4);
                    }
                    else
                    {
                        rueckmeldung.LohnKostenBetriebIst =
                            Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceEinzelPreis(Mandant, 1,
                                rueckmeldung.Mitarbeiternummer, 5);
                    }
                }
            }

            // The setup or operating totals are written, as the posting is setup or not, using the
            // separate workplace and employee hours.
            if (rueckmeldung.IstRuesten)
            {
                // Each total is RessourceGesamtPreis of the respective hours and rate, multiplied
                // by the share factor.
                rueckmeldung.ArbeitsplatzKostenRuestenGesamtIst =
                    Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(m1, rueckmeldung.ArbeitsplatzKostenRuestenIst) *
                    rueckmeldung.ArbeitsplatzanteilFaktor;
                rueckmeldung.LohnKostenRuestenGesamtIst =
                    Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(m2, rueckmeldung.LohnKostenRuestenIst) *
                    rueckmeldung.LohnanteilFaktor;
            }
            else
            {
                rueckmeldung.ArbeitsplatzKostenBetriebGesamtIst =
                    Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(m1, rueckmeldung.ArbeitsplatzKostenBetriebIst) *
                    rueckmeldung.ArbeitsplatzanteilFaktor;
                rueckmeldung.LohnKostenBetriebGesamtIst =
                    Renlarex.OfficeLine.Pps.Tool.BasicFunctions.RessourceGesamtPreis(m2, rueckmeldung.LohnKostenBetriebIst) *
                    rueckmeldung.LohnanteilFaktor;
            }
        }

        /// <summary>
        /// Picks the distribution row for a record. It first matches by position id, then by
        /// workplace number against either resource field, and otherwise takes the first row. An
        /// empty list yields null.
        /// </summary>
        private static MdeRueckmeldungVerteiler GetVerteilerItem(MdeRueckmeldung mdeRueckmeldung,
            List<MdeRueckmeldungVerteiler> verteiler)
        {
            // With a position id set, no workplace fallback is tried, so a non-matching id returns
            // null.
            if (mdeRueckmeldung.ReferenzBelPosID != 0)
                return verteiler.Find(b => b.BelPosId == mdeRueckmeldung.ReferenzBelPosID);
            if (verteiler.Exists(b =>
                    b.RessourceNummerAg == mdeRueckmeldung.Arbeitsplatznummer ||
                    b.RessourceNummer == mdeRueckmeldung.Arbeitsplatznummer))
                return verteiler.Find(b =>
                    b.RessourceNummerAg == mdeRueckmeldung.Arbeitsplatznummer ||
                    b.RessourceNummer == mdeRueckmeldung.Arbeitsplatznummer);
            return verteiler.FirstOrDefault();
        }

        /// <summary>
        /// Outside ArbeitsgangAlsStandard mode, the scanned number is used unchanged. In that mode
        /// it is treated as an operation number and resolved to a workplace; a null or blank result
        /// keeps the scanned number.
        /// </summary>
        private string GetArbeitsplatz(MdeRueckmeldung mdeRueckmeldung, int belId, int belPosId, int belPosIdAg)
        {
            var result = mdeRueckmeldung.Arbeitsplatznummer;
            if (_scanModeArbeitsplatz != MdePpsZeiterfassungScanModus.ArbeitsgangAlsStandard) return result;
            if (belPosId != 0)
            {
                var arbeitsplatznummer =
                    GetArbeitsplatznummer(mdeRueckmeldung.Arbeitsplatznummer, belPosId, belId, belPosIdAg);
                if (arbeitsplatznummer != null && !string.IsNullOrWhiteSpace(arbeitsplatznummer))
                    result = arbeitsplatznummer;
            }
            else
            {
                var arbeitsplatznummer = GetArbeitsplatznummer(mdeRueckmeldung.Arbeitsplatznummer);
                if (arbeitsplatznummer != null && !string.IsNullOrWhiteSpace(arbeitsplatznummer))
                    result = arbeitsplatznummer;
            }

            return result;
        }

        /// <summary>
        /// Resolves an operation's workplace through the cache or the database. An unknown
        /// operation throws, which marks the record as failed in Prepare. When
        /// DefaultRessourceTypValue is 1, the default resource number is returned instead of the
        /// operation's own workplace.
        /// </summary>
        private string GetArbeitsplatznummer(string arbeitsgangnummer)
        {
            if (string.IsNullOrWhiteSpace(arbeitsgangnummer)) return null;
            var item = arbeitsgaengeItems.ContainsKey(arbeitsgangnummer.ToLower())
                ? arbeitsgaengeItems[arbeitsgangnummer.ToLower()]
                : Mandant.MainDevice.Entities.PpsArbeitsgaenge.GetItem(arbeitsgangnummer, Mandant.Id);
            if (item == null)
            {
                throw new OfficeLineException("Arbeitgang " + arbeitsgangnummer + " nicht gefunden.");
            }

            var item2 = item;
            if (!arbeitsgaengeItems.ContainsKey(arbeitsgangnummer.ToLower()))
                arbeitsgaengeItems.Add(arbeitsgangnummer.ToLower(), item2);
            return item2.DefaultRessourceTypValue == 1
                ? item2.DefaultRessourceNummerValue
                : item2.Arbeitsplatznummer;
        }

        /// <summary>
        /// Resolves the workplace of an order position. The operation positions are queried first,
        /// filtered by the operation position too when belPosIdAg is nonzero, and the first row's
        /// RessourceNummerAgValue is taken. If none exist, the order position's
        /// RessourcenummerAPValue is used, and null is returned when it is blank.
        /// </summary>
        private string GetArbeitsplatznummer(string arbeitsgangnummer, int belPosId, int belId, int belPosIdAg)
        {
            string result2;
            // Without an operation number or a position id there is nothing to look up.
            if (string.IsNullOrWhiteSpace(arbeitsgangnummer) || belPosId == 0)
            {
                result2 = null;
            }
            else
            {
                var text = $"{belId}:{belPosId}:{belPosIdAg}";
                if (faPosItemsAg.ContainsKey(text)) result2 = faPosItemsAg[text].RessourceNummerAgValue;
                else
                {
                    var queryParameterList = new QueryParameterList();
                    queryParameterList.AddClauseParameter(new ClauseParameter
                    {
                        FieldName = "Mandant",
                        ComparisonType = ClauseParameterComparisonType.Equals,
                        Value = Mandant.Id
                    });
                    queryParameterList.AddClauseParameter(new ClauseParameter
                    {
                        FieldName = "BelId",
                        ComparisonType = ClauseParameterComparisonType.Equals,
                        Value = belId
                    });
                    queryParameterList.AddClauseParameter(new ClauseParameter
                    {
                        FieldName = "BelPosId",
                        ComparisonType = ClauseParameterComparisonType.Equals,
                        Value = belPosId
                    });
                    if (belPosIdAg != 0)
                    {
                        queryParameterList.AddClauseParameter(new ClauseParameter
                        {
                            FieldName = "BelAGPosID",
                            ComparisonType = ClauseParameterComparisonType.Equals,
                            Value = belPosIdAg
                        });
                    }

                    var ppsFaBelegeAGPositionenSet =
                        Mandant.MainDevice.Entities.PpsFaBelegeAGPositionen.GetList(queryParameterList);
                    if (ppsFaBelegeAGPositionenSet != null && ppsFaBelegeAGPositionenSet.Any())
                    {
                        // Only the first matching row is used and cached, even when several match.
                        faPosItemsAg.Add(text, ppsFaBelegeAGPositionenSet[0]);
                        result2 = ppsFaBelegeAGPositionenSet[0].RessourceNummerAgValue;
                    }
                    else
                    {
                        queryParameterList = new QueryParameterList();
                        queryParameterList.AddClauseParameter(new ClauseParameter
                        {
                            FieldName = "Mandant",
                            ComparisonType = ClauseParameterComparisonType.Equals,
                            Value = Mandant.Id
                        });
                        queryParameterList.AddClauseParameter(new ClauseParameter
                        {
                            FieldName = "BelId",
                            ComparisonType = ClauseParameterComparisonType.Equals,
                            Value = belId
                        });
                        queryParameterList.AddClauseParameter(new ClauseParameter
                        {
                            FieldName = "BelPosId",
                            ComparisonType = ClauseParameterComparisonType.Equals,
                            Value = belPosId
                        });
                        var ppsFaBelegePositionenItem =
                            Mandant.MainDevice.Entities.PpsFaBelegePositionen.GetItem(queryParameterList);
                        if (ppsFaBelegePositionenItem != null &&
                            !string.IsNullOrWhiteSpace(ppsFaBelegePositionenItem.RessourcenummerAPValue))
                        {
                            result2 = ppsFaBelegePositionenItem.RessourcenummerAPValue;
                        }
                        else
                        {
                            result2 = null;
                        }
                    }
                }
            }

            return result2;
        }

        /// <summary>
        /// Returns the unit's follow-up document for the order, creating and registering it on
        /// first use. Its year and date come from the record's end time, or the current time when
        /// that is missing.
        /// </summary>
        private MdeBeleg GetMdeBeleg(MdeRueckmeldung mdeRueckmeldung)
        {
            if (FolgeBelege.ContainsKey(mdeRueckmeldung.ReferenzBelID))
                return FolgeBelege[mdeRueckmeldung.ReferenzBelID];
            var beleg = FaBelegManager.GetFaBeleg(Mandant, mdeRueckmeldung.ReferenzBelID) ??
                        throw new OfficeLineException(
                            string.Format("Fertigungsauftrag {0} nicht gefunden.", mdeRueckmeldung.ReferenzBelID));
            var year = !mdeRueckmeldung.DatumZeitEnde.HasValue
                ? DateTime.Now.Year
                : mdeRueckmeldung.DatumZeitEnde.Value.Year;
            var result = new MdeBeleg(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                Mandant.Id, mdeRueckmeldung.MdeBelegart.MdeFolgeBelegart, (short) year)
            {
                IstSollBeleg = false, MdeErfasser = GetMdeErfasser(mdeRueckmeldung),
                Belegdatum = mdeRueckmeldung.DatumZeitEnde.HasValue ? mdeRueckmeldung.DatumZeitEnde : DateTime.Now,
                FaBelID = mdeRueckmeldung.ReferenzBelID,
                ReferenzBelID = mdeRueckmeldung.ReferenzBelID,
                Referenznummer =
                    $"{mdeRueckmeldung.ReferenzBelID}; {beleg.Matchcode}".Left(20),
                ReferenzTyp = "FA", Matchcode = beleg.Matchcode,
                Memo = mdeRueckmeldung.ToMdeRueckMeldungIDKeyParameterString()
            };
            FolgeBelege.Add(mdeRueckmeldung.ReferenzBelID, result);
            return result;
        }

        /// <summary>
        /// Checks the production MDE license and then the device license for the record's MachineID
        /// and collector user. Either failure throws error 25020 with the collected messages.
        /// </summary>
        protected void SecurityValidation(MdeRueckmeldung mdeRueckmeldung)
        {
            const string area = "mobile Datenerfassung Produktion";
            const SecurityApps securityApp = SecurityApps.MDEProduktion;
            var stateInfo = new ApplicationStateInfo();
            var mdeUser = MdeUserData.Get(Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                GetMdeErfasser(mdeRueckmeldung));
            if (!SecurityHelper.LicValid(Mandant, stateInfo, area, securityApp))
                throw new OfficeLineException(25020,
                    stateInfo.GetDescriptionSummary());
            if (!SecurityHelper.LicValidDevice(Mandant, stateInfo, area, securityApp, mdeRueckmeldung.MachineID, mdeUser))
                throw new OfficeLineException(25020,
                    stateInfo.GetDescriptionSummary());
        }

        /// <summary>
        /// Adds one article position for the order's article, carrying MengeGut, to the follow-up
        /// document. It throws when the order is not found or when neither the order nor the
        /// article has a storage place.
        /// </summary>
        private void CreateMdePosition(MdeRueckmeldung mdeRueckmeldung, MdeBeleg mdeBeleg)
        {
            var beleg = FaBelegManager.GetFaBeleg(Mandant, mdeRueckmeldung.ReferenzBelID) ??
                        throw new OfficeLineException(
                            string.Format("Fertigungsauftrag {0} nicht gefunden.", mdeRueckmeldung.ReferenzBelID));
            var artikelItem = beleg.ArtikelItem(Mandant);
            var mdeBelegPosition = mdeBeleg.AddPosition();
            mdeBelegPosition.UserDefinedFields = UserDefinedFieldsProvider.GetUserDefinedFields(
                Mandant.MainDevice.RealConnection(), Mandant.MainDevice.RealTransaction(),
                mdeBelegPosition.UserDefinedFieldsClassName);
            mdeBelegPosition.PosType = MdePositionsType.Artikel;
            mdeBelegPosition.SetArtikel(artikelItem, beleg.ArtikelVariant(Mandant));
            mdeBelegPosition.Mengeneinheit = artikelItem.Lagermengeneinheit;
            mdeBelegPosition.MengeArt = ArtikelMengenart.Bestellmenge;
            mdeBelegPosition.MengeUmrechnung = artikelItem.UmrechnungsFaktorLME ?? 0;
            mdeBelegPosition.MengeBasiseinheit = artikelItem.Basismengeneinheit;
            mdeBelegPosition.MengeBasisNKS = artikelItem.DezimalstellenBasis ?? 0;
            mdeBelegPosition.MengeNKS = artikelItem.DezimalstellenLager ?? 0;
            mdeBelegPosition.LagerPlatzID = beleg.PlatzHandle;
            // The order's storage place wins; the article's default place is only used when the
            // order has none.
            if (mdeBelegPosition.LagerPlatzID == 0)
                mdeBelegPosition.LagerPlatzID = artikelItem.PlatzID.GetValueOrDefault();
            if (mdeBelegPosition.LagerPlatzID == 0)
                throw new OfficeLineException("Für Fertigungsartikel " + beleg.Artikelnummer +
                                              " ist kein Ziellagerplatz im Fertigungsauftrag oder Artikelstamm hinterlegt.");
            // The origin place is set to the same storage place.
            mdeBelegPosition.HerkunftsLPKennung = mdeBelegPosition.LagerPlatzID;
            mdeBelegPosition.Menge = mdeRueckmeldung.MengeGut;
            // The base-unit quantity is derived from MengeGut, treated as an order quantity, by
            // the position's quantity calculator.
            mdeBelegPosition.MengeBasis = mdeBelegPosition.MengenCalculator.GetMengeBasis(
                mdeBelegPosition.Menge.GetValueOrDefault(), ArtikelMengenart.Bestellmenge, false);
            // The reference ties the position back to the order with type "FA" and the order id as
            // text.
            var referenzItem = mdeBelegPosition.AddReferenz();
            referenzItem.MengeBasis = mdeBelegPosition.MengeBasis;
            referenzItem.Menge = mdeBelegPosition.Menge;
            referenzItem.ReferenzBelID = mdeRueckmeldung.ReferenzBelID;
            referenzItem.ReferenzTyp = "FA";
            referenzItem.Referenznummer = mdeRueckmeldung.ReferenzBelID.ToString();
        }

        /// <summary>
        /// Stamps each given record with the current user's employee number and time, then writes
        /// its error fields.
        /// </summary>
        private void SaveFehler(IEnumerable<MdeRueckmeldung> mdeRueckmeldungen)
        {
            mdeRueckmeldungen.ForEach(m =>
            {
                m.StatusBearbeiter = Mandant.GetMitarbeiternummer(Mandant.Benutzer.Name);
                m.StatusDatum = DateTime.Now;
                MdeRueckmeldungenData.UpdateError(Mandant.MainDevice.RealConnection(),
                    Mandant.MainDevice.RealTransaction(), m);
            });
        }

        /// <summary>
        /// The end collector is used when it is not blank; otherwise the start collector is used.
        /// </summary>
        private static string GetMdeErfasser(MdeRueckmeldung mdeRueckmeldung)
        {
            return !string.IsNullOrWhiteSpace(mdeRueckmeldung.MdeErfasserEnde)
                ? mdeRueckmeldung.MdeErfasserEnde
                : mdeRueckmeldung.MdeErfasserStart;
        }
    }
}
