/*
 * Posts the batch costs of one production order to financial accounting. Each cost entry of a
 * batch with a cost unit becomes one Transaktion. The bookings are first built in memory
 * (PrepareTransactions), then written in a single database transaction. That transaction deletes
 * earlier postings, saves the new ones, and commits only if every step succeeded. Afterwards the
 * outcome is stored through FaBelegFibuData, either as new result rows or as error updates. Errors
 * collects messages across calls on the same engine instance.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Pelriro.Buchungsautomat;
using Renlarex.OfficeLine.Shared;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Chargenkosten;
using belnetor.Sage100.Wawi.Chargenkosten.Configuration;
using belnetor.Sage100.Wawi.Chargenkosten.Data;
using belnetor.Sage100.Wawi.Chargenkosten.DataAccess;
using belnetor.Sage100.Wawi.Chargenkosten.Entities;
using belnetor.Sage100.Wawi.Chargenkosten.Helper;

namespace belnetor.Sage100.Wawi.Chargenkosten.Logic
{
    public class PelriroBuchungsEngine
    {
        private readonly Mandant _mandant;
        private readonly DateTime _applicationDate;
        private readonly int _periode;

        private ApplicationStateInfo _errors;


        public PelriroBuchungsEngine(Mandant man, int periode, DateTime applicationDate)
        {
            _mandant = man;
            _applicationDate = applicationDate;
            _periode = periode;
        }

        /// <summary>
        /// Created on first access, so callers can read it even if nothing failed.
        /// </summary>
        public ApplicationStateInfo Errors
        {
            get { return _errors ?? (_errors = new ApplicationStateInfo()); }
        }

        /// <summary>
        /// Checks the license and discards the number of bookings created.
        /// </summary>
        public void ExecuteFibuUerbergabe(int faBelId, bool silent)
        {
            int buchungenCount;
            ExecuteFibuUerbergabe(faBelId, true, silent, out buchungenCount);
        }

        public void ExecuteFibuUerbergabe(int faBelId, bool checkLic, bool silent, out int buchungenCount)
        {
            buchungenCount = 0;

            if (checkLic)
            {
                var errors = new ApplicationStateInfo();
                if (SecurityHelper.LicValid(_mandant, errors, "Chargenkosten", SecurityParameter.SecurityApps.Chargenkosten) == false)
                {
                    TraceLog.LogError(errors.GetDescriptionSummary());
                    errors.CopyTo(this.Errors);
                    return;
                }
            }

            // Check Kostenträger...
            var faCharges = FaChargeBuchungenData.GetFaChargen(_mandant, faBelId);
            // Stops when no batch of the order has a cost unit (KostenTraeger), because the debit
            // account of every booking is taken from it.
            if (faCharges.Any(c => string.IsNullOrWhiteSpace(c.KostenTraeger) == false) == false)
            {
                var msg = string.Format(Properties.Resources.ErrNoKostenTraeger, faBelId);
                // Repeated calls on the same engine add this message only once, compared without
                // regard to case.
                if (this.Errors.Any(c => c.Description.ToLower() == msg.ToLower()) == false)
                    this.Errors.AppendError(25020, msg);
                return;
            }


            // Buchungen erstellen...
            foreach (var charge in faCharges.Where(c => string.IsNullOrWhiteSpace(c.KostenTraeger) == false))
                PrepareTransactions(charge);

            // Ubergabe...
            ExecuteBuchungen(faBelId, faCharges, out buchungenCount);
        }

        private void ExecuteBuchungen(int faBelId, IList<FaCharge> chargen, out int buchungenCount)
        {
            bool exception = false;

            bool success = true;
            // Clears earlier messages, so after this point Errors only reflects the current
            // posting run.
            this.Errors.Clear();
            buchungenCount = 0;

            try
            {
                _mandant.MainDevice.GenericConnection.BeginTransaction();
                // The flag is true only while the transaction is open. The finally block uses it
                // to roll back when an exception escapes before commit or rollback.
                exception = true;

                foreach (var charge in chargen)
                {
                    // A fresh session handle is fetched for each batch and assigned to all of that
                    // batch's bookings.
                    var handle = FaChargeBuchungenData.GetSitzungsHandle(_mandant, _applicationDate, _periode);

                    foreach (var kosten in charge.ChargeKosten)
                    {
                        // Delete old fibu booking
                        if (kosten.BuchungProcessed != null && kosten.BuchungProcessed.FibuTan > 0)
                        {
                            // An earlier posting is deleted before a new one is saved. A failure
                            // is recorded and the loop goes on, so all errors are collected.
                            // Mandant state is copied and cleared so messages do not carry over to
                            // the next call.
                            var ta = new Transaktion(this._mandant);
                            if (ta.Delete(kosten.BuchungProcessed.FibuTan) == false)
                            {
                                success = false;
                                _mandant.ApplicationStateInfo.CopyTo(kosten.BuchungProcessed.Errors);
                                _mandant.ApplicationStateInfo.Clear();
                                Errors.AppendError(25020, string.Format("Kostentyp: {0} Fehler beim Löschen der Fibu-Tan {1}: {2}", kosten.KostenType.ToString(), kosten.BuchungProcessed.FibuTan, kosten.BuchungProcessed.Errors.GetDescriptionSummary()));
                            }
                        }

                        // No transaction exists when BuchungNew is missing or the amount is zero.
                        if (kosten.Transaction == null)
                            continue;

                        kosten.Transaction.Buchung.SitzungsHandle = handle;
                        // A returned Fibu-Tan of 0 means the update failed.
                        var fibuTan = kosten.Transaction.Update(true);
                        if (fibuTan == 0)
                        {
                            _mandant.ApplicationStateInfo.CopyTo(kosten.BuchungNew.Errors);
                            _mandant.ApplicationStateInfo.Clear();
                            Errors.AppendError(25020, "Kostentyp: " + kosten.KostenType.ToString() + " Fehler: " + kosten.BuchungNew.Errors.GetDescriptionSummary());
                            success = false;
                        }
                        else
                        {
                            kosten.BuchungNew.FibuTan = fibuTan;
                            buchungenCount++;
                            TraceLog.LogVerbose(string.Format("Chargenkosten-Buchung für FA '{0}' Charge '{1}' Kostentyp '{2}' erstellt. (Fibu-Tan {3})", charge.FaBelId, charge.Charge, kosten.KostenType.ToString(), fibuTan));
                        }
                    }
                }

                // All bookings of the order succeed or none do. On rollback the count is reset,
                // because nothing was kept.
                if (success)
                    _mandant.MainDevice.GenericConnection.CommitTransaction();
                else
                {
                    _mandant.MainDevice.GenericConnection.RollbackTransaction();
                    buchungenCount = 0;
                }

                // Reset so the finally block does not roll back a second time.
                exception = false;

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                success = false;
                throw;
            }
            finally
            {
                // Also runs after a rethrown exception. In that case success is false, so only the
                // errors are written below and the result tables are kept.
                if (exception)
                    _mandant.MainDevice.GenericConnection.RollbackTransaction();

                // These writes run after the commit or rollback, outside the transaction. On
                // success the order's result rows are replaced, and otherwise only the error
                // columns are updated.
                if (success)
                {
                    // write to tables
                    FaBelegFibuData.Delete(_mandant, faBelId);
                    FaBelegFibuData.Insert(_mandant, chargen);
                }
                else
                {
                    // write errors to table
                    FaBelegFibuData.UpdateErrors(_mandant, chargen);
                }
            }
        }

        private void PrepareTransactions(FaCharge charge)
        {
            InitUebergabeProperties(charge);
            foreach (var kosten in charge.ChargeKosten)
                kosten.Transaction = GetTransaction(charge, kosten);
        }

        private void InitUebergabeProperties(FaCharge charge)
        {
            foreach (var kosten in charge.ChargeKosten)
            {
                // The debit account is the batch cost unit and the credit account is the cost
                // entry's statistics account. The amount is quantity times unit cost, for example
                // 12 × 1.5 = 18.
                kosten.BuchungNew = new FaBelegFibu()
                {
                    Mandant = _mandant.Id,
                    FaBelId = charge.FaBelId,
                    Artikelnummer = charge.Artikelnummer,
                    AuspraegungId = charge.AuspraegungId,
                    Charge = charge.Charge,
                    KtoSoll = charge.KostenTraeger,
                    KtoHaben = kosten.StatistikSachKonto,
                    Menge = charge.Menge,
                    Kosten = kosten.Kosten,
                    KostenType = kosten.KostenType,
                    Betrag = charge.Menge * kosten.Kosten
                };

                // For this type, the finished quantity itself is booked as the amount.
                if (kosten.KostenType == ChargenkostenEnum.KostenType.MengeFertigmeldung)
                    kosten.BuchungNew.Betrag = charge.Menge;

                kosten.BuchungNew.UebergabeDatum = _applicationDate;
            }
        }

        private Transaktion GetTransaction(FaCharge faCharge, FaChargeKosten kosten)
        {
            // A null return makes ExecuteBuchungen skip the entry, so zero amounts produce no
            // posting.
            if (kosten.BuchungNew == null)
                return null;

            if (kosten.BuchungNew.Betrag == 0)
                return null;

            // The attribute starts at 1, gets one flag added only when the home currency of the
            // period is EUR, and gets another flag added always.
            int attribut = 1;

            if (_mandant.WaehrungsManager.GetEigenwaehrung(_periode).IsEUR)
                attribut += 4194304;

            attribut += 8192;

            short Status = 3;

            var ta = new Transaktion(this._mandant);
            ta.AddNew();
            var by = ta.Buchung;

            by.Attribut = attribut;
            by.Journal = _mandant.PropertyManager.PropertiesAllUsers.GetPpsPelriroJournal((short)1);
            by.Status = Convert.ToInt16(Status);
            by.Wkz = this._mandant.WaehrungsManager.GetEigenwaehrung(_periode).Wkz;

            by.BelegNummer = faCharge.FaBelId.ToString(); //FaID
            by.BelegDatum = kosten.BuchungNew.UebergabeDatum.GetValueOrDefault();
            by.BuchungsDatum = kosten.BuchungNew.UebergabeDatum.GetValueOrDefault();
            if (by.BelegDatum > by.BuchungsDatum) by.BelegDatum = by.BuchungsDatum;
            by.Periode = _periode;
            // A period of 0 is resolved from the document date.
            if (by.Periode == 0)
                by.Periode = this._mandant.PeriodenManager.Perioden.Date2Periode(by.BelegDatum).Value;

            by.BuchungsText = string.Format("Charge {0} Kosten {1}", faCharge.Charge, kosten.KostenType.ToString()).Left(50);

            if (kosten.KostenType == ChargenkostenEnum.KostenType.MengeFertigmeldung)
                by.BuchungsText = string.Format("Charge {0} Menge Fertigmeldung", faCharge.Charge).Left(50);

            by.KontoSoll.Kontonummer = kosten.BuchungNew.KtoSoll;
            by.KontoSoll.Typ = Convert.ToInt16(KontoType.Nebenbuch);
            by.KontoSoll.SammelKonto = (short)0;
            by.KontoSoll.Read();

            by.KontoHaben.Kontonummer = kosten.BuchungNew.KtoHaben;
            by.KontoHaben.Typ = Convert.ToInt16(KontoType.Erloeskonto);
            by.KontoHaben.SammelKonto = (short)0;
            by.KontoHaben.Read();

            by.BuchungsBetrag = Math.Round(kosten.BuchungNew.Betrag, 2);

            // The amount is rounded to two decimals, and both accounts are read before the
            // transaction is returned to be saved later with Update.
            return ta;
        }
    }
}
