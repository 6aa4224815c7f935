/*
 * Changes the release state of a batch (charge) of an article variant. On request it also changes
 * the batch's pallets and the batches listed below it in the Wareneinsatz hierarchy. Each public
 * operation validates its input, optionally opens its own transaction on the mandant's main
 * connection, runs a matching Sub method for the root batch and then for each sub-batch, and then
 * commits or rolls back. The Sub methods read the batch's current status, build one or more
 * FreigabeCommandItem objects and pass each to SetFreigabeStatus. SetFreigabeStatus writes the
 * batch status and, when pallets are included, applies the same change to the batch's pallets. All
 * reads and writes use the RealConnection and RealTransaction of man.MainDevice, so they join
 * whatever transaction is active on that device.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using belnetor.RENROZO;
using belnetor.RENROZO.Chargen;
using belnetor.RENROZO.Paletten;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Helper;
using belnetor.Sage100.Wawi.RENROZO.Chargen.Properties;
using belnetor.Sage100.Wawi.RENROZO.Paletten;
using belnetor.Shared.Data;
using ChargeItem = belnetor.RENROZO.Chargen.ChargeItem;
using FreigabeCommandItem = belnetor.RENROZO.Chargen.FreigabeCommandItem;
using ChargeData = belnetor.RENROZO.Chargen.ChargeData;
using FreigabeStatusData = belnetor.RENROZO.Chargen.FreigabeStatusData;
using TraceLog = belnetor.Sage100.Integration.Logging.TraceLog;

namespace belnetor.Sage100.Wawi.RENROZO.Freigaben
{
    /// <summary>
    /// Holds no state of its own. Each method takes the Mandant whose main device supplies the
    /// connection and transaction, so callers choose the transaction scope through useOwnTrans or
    /// by opening a transaction beforehand.
    /// </summary>
    public static class ChargenFreigabeManager
    {
        /// <summary>
        /// Forwards the call unchanged to the Chargen helper's FreigabeManager. Both the result and
        /// licErrors come entirely from that call, and mitPaletten is passed so the check can cover
        /// releasing pallets as well.
        /// </summary>
        public static Boolean HatBerechtigungChargeFreigeben(Mandant man, String benutzer, Boolean mitPaletten, out ApplicationStateInfo licErrors)
        {
            return belnetor.Sage100.Wawi.RENROZO.Chargen.Helper.FreigabeManager.HatBerechtigungChargeFreigeben(man, benutzer, mitPaletten, out licErrors);
        }

        /// <summary>
        /// Sets a batch back to Unbeprobt. With rekursiv, each sub-batch from the hierarchy is
        /// reset the same way with the same pallet flags. With useOwnTrans, everything runs in one
        /// transaction that commits only if every step succeeds.
        /// </summary>
        public static void ChargeUnbeprobt(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            Boolean rekursiv,
            Boolean useOwnTrans,
            String benutzer,
            ApplicationStateInfo errors)
        {
            // A missing article or batch fails before any transaction is opened, so there is
            // nothing to roll back.
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            // A null errors is replaced by a local instance only; the caller keeps its null and
            // sees nothing recorded here.
            if (errors == null)
            {
                errors = new ApplicationStateInfo();
            }
            // commit is true only while a transaction opened by this method is still pending; the
            // finally block reads it to decide whether to roll back.
            Boolean commit = false;
            try
            {
                if (useOwnTrans)
                {
                    // Started before the sub-step so that the root batch and every sub-batch are
                    // written in the same transaction.
                    man.MainDevice.GenericConnection.BeginTransaction();
                    commit = true;
                }
                ChargeUnbeprobtSub(man, artikel, auspraegungId, charge, mitPaletten, nurPalettenInBestand, benutzer);
                // The sub-step receives no errors instance, so this count reflects only what the
                // passed instance already held on entry. Returning here with an own transaction
                // leaves commit true, so the finally block rolls back the root batch's change.
                if (errors.NumberOfErrors > 0)
                {
                    return;
                }
                if (rekursiv)
                {
                    // The hierarchy depth comes from a PropertyManager setting converted to Int16.
                    // It is read once per call and passed to the hierarchy query.
                    Int16 level = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203821));
                    // Key of the root batch in the form article::variant::batch; for example,
                    // article A1, variant 0 and batch B7 give "A1::0::B7".
                    String idCache = String.Format("{0}::{1}::{2}", artikel, auspraegungId, charge);
                    // Queries the batches below the root inside the current transaction. The
                    // filter below skips rows with a blank article or batch, which is stricter
                    // than the sub-step's own null-or-empty check.
                    IEnumerable<WareneinsatzChargenHierarchieItem> untercharges = WareneinsatzChargenData.GetHierarchieOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, idCache, level);
                    foreach (WareneinsatzChargenHierarchieItem weItem in untercharges.Where(q => !String.IsNullOrWhiteSpace(q.Artikelnummer) && !String.IsNullOrWhiteSpace(q.Charge)))
                    {
                        // Each sub-batch is handled by the same sub-step, which never recurses
                        // itself, so the depth limit comes only from the hierarchy query.
                        ChargeUnbeprobtSub(man, weItem.Artikelnummer, weItem.AuspraegungID, weItem.Charge, mitPaletten, nurPalettenInBestand, benutzer);
                    }
                }
                if (commit)
                {
                    // Clearing commit after a successful commit keeps the finally block from
                    // rolling back a finished transaction.
                    man.MainDevice.GenericConnection.CommitTransaction();
                    commit = false;
                }
            }
            catch (Exception e)
            {
                // The exception is logged and rethrown unchanged. The sub-steps also log before
                // rethrowing, so an error raised in them is logged twice.
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (commit)
                {
                    // Reached after an exception, or after the early return, while an own
                    // transaction is open. Without useOwnTrans the caller's transaction is left as
                    // it is for the caller to resolve.
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// Releases a batch as Freigegeben, optionally together with its pallets and, with
        /// rekursiv, its sub-batches. Transaction handling, the early return on errors already
        /// present and the hierarchy walk work exactly as in ChargeUnbeprobt.
        /// </summary>
        public static void ChargeFreigeben(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            Boolean rekursiv,
            Boolean useOwnTrans,
            String benutzer,
            ApplicationStateInfo errors)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            if (errors == null)
            {
                errors = new ApplicationStateInfo();
            }
            Boolean commit = false;
            try
            {
                if (useOwnTrans)
                {
                    man.MainDevice.GenericConnection.BeginTransaction();
                    commit = true;
                }
                ChargeFreigebenSub(man, artikel, auspraegungId, charge, mitPaletten, nurPalettenInBestand, benutzer);
                if (errors.NumberOfErrors > 0)
                {
                    return;
                }
                if (rekursiv)
                {
                    Int16 level = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203821));
                    String idCache = String.Format("{0}::{1}::{2}", artikel, auspraegungId, charge);
                    IEnumerable<WareneinsatzChargenHierarchieItem> untercharges = WareneinsatzChargenData.GetHierarchieOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, idCache, level);
                    foreach (WareneinsatzChargenHierarchieItem weItem in untercharges.Where(q => !String.IsNullOrWhiteSpace(q.Artikelnummer) && !String.IsNullOrWhiteSpace(q.Charge)))
                    {
                        // Each sub-batch also gets its own reverse open-item update, because that
                        // call sits inside the sub-step rather than in this loop.
                        ChargeFreigebenSub(man, weItem.Artikelnummer, weItem.AuspraegungID, weItem.Charge, mitPaletten, nurPalettenInBestand, benutzer);
                    }
                }
                if (commit)
                {
                    man.MainDevice.GenericConnection.CommitTransaction();
                    commit = false;
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (commit)
                {
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// Blocks a batch for the given reason number, with measure and comment text. When rekursiv
        /// is set, the same reason, description, measure and comment are applied to every
        /// sub-batch.
        /// </summary>
        public static void ChargeSperren(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sperrgrund,
            String sperrgrundBezeichnung,
            String massnahme,
            String kommentar,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            Boolean rekursiv,
            Boolean useOwnTrans,
            String benutzer,
            ApplicationStateInfo errors)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            if (errors == null)
            {
                errors = new ApplicationStateInfo();
            }
            Boolean commit = false;
            try
            {
                if (useOwnTrans)
                {
                    man.MainDevice.GenericConnection.BeginTransaction();
                    commit = true;
                }
                // An empty description is looked up from the reason number inside the open
                // transaction. It is resolved once, so the root and every sub-batch get the same
                // text.
                if (String.IsNullOrEmpty(sperrgrundBezeichnung))
                {
                    sperrgrundBezeichnung = FreigabeFunctions.SperrgrundBezeichnung(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, sperrgrund);
                }
                ChargeSperrenSub(man, artikel, auspraegungId, charge, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, mitPaletten, nurPalettenInBestand, benutzer);
                if (errors.NumberOfErrors > 0)
                {
                    return;
                }
                if (rekursiv)
                {
                    Int16 level = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203821));
                    String idCache = String.Format("{0}::{1}::{2}", artikel, auspraegungId, charge);
                    IEnumerable<WareneinsatzChargenHierarchieItem> untercharges = WareneinsatzChargenData.GetHierarchieOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, idCache, level);
                    foreach (WareneinsatzChargenHierarchieItem weItem in untercharges.Where(q => !String.IsNullOrWhiteSpace(q.Artikelnummer) && !String.IsNullOrWhiteSpace(q.Charge)))
                    {
                        ChargeSperrenSub(man, weItem.Artikelnummer, weItem.AuspraegungID, weItem.Charge, sperrgrund, sperrgrundBezeichnung, massnahme, kommentar, mitPaletten, nurPalettenInBestand, benutzer);
                    }
                }
                if (commit)
                {
                    man.MainDevice.GenericConnection.CommitTransaction();
                    commit = false;
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (commit)
                {
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// Switches one existing block reason of a batch on (setAktiv true) or off, optionally for
        /// its pallets and recursively for its sub-batches. Each batch must already carry that
        /// reason, or its sub-step throws and the whole call fails.
        /// </summary>
        public static void ChargeSperrgrundAktivieren(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sperrgrund,
            Boolean setAktiv,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            Boolean rekursiv,
            Boolean useOwnTrans,
            String benutzer,
            ApplicationStateInfo errors)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            if (errors == null)
            {
                errors = new ApplicationStateInfo();
            }
            Boolean commit = false;
            try
            {
                if (useOwnTrans)
                {
                    man.MainDevice.GenericConnection.BeginTransaction();
                    commit = true;
                }
                ChargeSperrgrundAktivierenSub(man, artikel, auspraegungId, charge, sperrgrund, setAktiv, mitPaletten, nurPalettenInBestand, benutzer);
                if (errors.NumberOfErrors > 0)
                {
                    return;
                }
                if (rekursiv)
                {
                    Int16 level = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203821));
                    String idCache = String.Format("{0}::{1}::{2}", artikel, auspraegungId, charge);
                    IEnumerable<WareneinsatzChargenHierarchieItem> untercharges = WareneinsatzChargenData.GetHierarchieOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, idCache, level);
                    foreach (WareneinsatzChargenHierarchieItem weItem in untercharges.Where(q => !String.IsNullOrWhiteSpace(q.Artikelnummer) && !String.IsNullOrWhiteSpace(q.Charge)))
                    {
                        // Sub-batches whose reason is already in the requested state are skipped
                        // by the sub-step without a command, so in a mixed hierarchy only the
                        // batches that differ are changed.
                        ChargeSperrgrundAktivierenSub(man, weItem.Artikelnummer, weItem.AuspraegungID, weItem.Charge, sperrgrund, setAktiv, mitPaletten, nurPalettenInBestand, benutzer);
                    }
                }
                if (commit)
                {
                    man.MainDevice.GenericConnection.CommitTransaction();
                    commit = false;
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (commit)
                {
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// Grants a special release with the given reason number. A missing description is resolved
        /// once from that number before the root batch is processed, and reused for every
        /// sub-batch.
        /// </summary>
        public static void ChargeSonderfreigabe(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sonderfreigabe,
            String sonderfreigabeBezeichnung,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            Boolean rekursiv,
            Boolean useOwnTrans,
            String benutzer,
            ApplicationStateInfo errors)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            if (errors == null)
            {
                errors = new ApplicationStateInfo();
            }
            Boolean commit = false;
            try
            {
                if (useOwnTrans)
                {
                    man.MainDevice.GenericConnection.BeginTransaction();
                    commit = true;
                }
                if (String.IsNullOrEmpty(sonderfreigabeBezeichnung))
                {
                    sonderfreigabeBezeichnung = FreigabeFunctions.FreigabeBezeichnung(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, sonderfreigabe);
                }
                ChargeSonderfreigabeSub(man, artikel, auspraegungId, charge, sonderfreigabe, sonderfreigabeBezeichnung, mitPaletten, nurPalettenInBestand, benutzer);
                if (errors.NumberOfErrors > 0)
                {
                    return;
                }
                if (rekursiv)
                {
                    Int16 level = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203821));
                    String idCache = String.Format("{0}::{1}::{2}", artikel, auspraegungId, charge);
                    IEnumerable<WareneinsatzChargenHierarchieItem> untercharges = WareneinsatzChargenData.GetHierarchieOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, idCache, level);
                    foreach (WareneinsatzChargenHierarchieItem weItem in untercharges.Where(q => !String.IsNullOrWhiteSpace(q.Artikelnummer) && !String.IsNullOrWhiteSpace(q.Charge)))
                    {
                        // With mitPaletten, each sub-batch has its active block reasons lifted
                        // before its special release is written, just as the root batch does.
                        ChargeSonderfreigabeSub(man, weItem.Artikelnummer, weItem.AuspraegungID, weItem.Charge, sonderfreigabe, sonderfreigabeBezeichnung, mitPaletten, nurPalettenInBestand, benutzer);
                    }
                }
                if (commit)
                {
                    man.MainDevice.GenericConnection.CommitTransaction();
                    commit = false;
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (commit)
                {
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// Switches an existing special release of a batch on or off. Switching on fails for any
        /// batch that still has active block reasons, which aborts the call; with an own
        /// transaction, batches already processed are then rolled back.
        /// </summary>
        public static void ChargeSonderfreigabeAktivieren(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sonderfreigabe,
            Boolean aktiv,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            Boolean rekursiv,
            Boolean useOwnTrans,
            String benutzer,
            ApplicationStateInfo errors)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            if (errors == null)
            {
                errors = new ApplicationStateInfo();
            }

            Boolean commit = false;
            try
            {
                if (useOwnTrans)
                {
                    man.MainDevice.GenericConnection.BeginTransaction();
                    commit = true;
                }
                ChargeSonderfreigabeAktivierenSub(man, artikel, auspraegungId, charge, sonderfreigabe, aktiv, mitPaletten, nurPalettenInBestand, benutzer);
                if (errors.NumberOfErrors > 0)
                {
                    return;
                }
                if (rekursiv)
                {
                    Int16 level = ConversionHelper.ToInt16(man.PropertyManager.GetValue(250203821));
                    String idCache = String.Format("{0}::{1}::{2}", artikel, auspraegungId, charge);
                    IEnumerable<WareneinsatzChargenHierarchieItem> untercharges = WareneinsatzChargenData.GetHierarchieOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, idCache, level);
                    foreach (WareneinsatzChargenHierarchieItem weItem in untercharges.Where(q => !String.IsNullOrWhiteSpace(q.Artikelnummer) && !String.IsNullOrWhiteSpace(q.Charge)))
                    {
                        ChargeSonderfreigabeAktivierenSub(man, weItem.Artikelnummer, weItem.AuspraegungID, weItem.Charge, sonderfreigabe, aktiv, mitPaletten, nurPalettenInBestand, benutzer);
                    }
                }
                if (commit)
                {
                    man.MainDevice.GenericConnection.CommitTransaction();
                    commit = false;
                }
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
            finally
            {
                if (commit)
                {
                    man.MainDevice.GenericConnection.RollbackTransaction();
                }
            }
        }

        /// <summary>
        /// Resets one batch to Unbeprobt. With pallets included, it first lifts each active block
        /// reason and each active special release through separate commands, so the batch and its
        /// pallets lose these before the Unbeprobt status is written. Without pallets, only the
        /// final command is issued.
        /// </summary>
        static void ChargeUnbeprobtSub(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            String benutzer)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            try
            {
                IDbConnection con = man.MainDevice.RealConnection();
                IDbTransaction trans = man.MainDevice.RealTransaction();
                // A batch that does not exist aborts with an exception. Its status is read once,
                // and every command below carries this same prior status as FreigabeStatus, even
                // after earlier commands have changed it.
                ChargeItem currentCharge = ChargeData.Get(con, man.Id, artikel, auspraegungId, charge, trans) ?? throw new Exception("Charge " + charge + " für Artikel " + artikel + " nicht gefunden.");
                // One timestamp is shared by all lift commands. The final command takes a fresh
                // DateTime.Now, so its StatusDatum can be slightly later.
                DateTime now = DateTime.Now;
                if (mitPaletten)
                {

                    // Materialised once, so the commands issued in the loop do not change which
                    // reasons are visited. Example: active reasons 3 and 5 lead to two
                    // FreigabeAufheben commands, first with Grund 3 and then with Grund 5.
                    List<ChargeSperrgrundItem> sperrgruende = ChargeSperrgrundData.GetAktiv(con, trans, man.Id, artikel, auspraegungId, charge).ToList();
                    if (sperrgruende.Any())
                    {
                        foreach (ChargeSperrgrundItem item in sperrgruende)
                        {
                            // Rekursiv is false in each command built here. Sub-batches are
                            // reached only through the hierarchy loop in the public methods.
                            FreigabeCommandItem vCommand = new FreigabeCommandItem
                            {
                                Mandant = man.Id,
                                Artikelnummer = artikel,
                                AuspraegungId = auspraegungId,
                                Charge = charge,
                                Benutzer = benutzer,
                                FreigabeStatus = currentCharge.abaFreigabeStatus,
                                FreigabeStatusNeu = FreigabeStatusCommand.FreigabeAufheben,
                                StatusBenutzer = benutzer,
                                StatusDatum = now,
                                Grund = item.Sperrgrund,
                                MitPaletten = mitPaletten,
                                NurPalettenInBestand = nurPalettenInBestand,
                                Rekursiv = false
                            };

                            SetFreigabeStatus(man, vCommand, mitPaletten, nurPalettenInBestand);
                        }
                    }
                    // Queried after the block reasons were lifted, so this list holds the special
                    // releases still active at that point.
                    List<ChargeSonderfreigabeItem> sonderfreigaben = ChargeSonderfreigabeData.GetAktiv(con, trans, man.Id, artikel, auspraegungId, charge).ToList();
                    if (sonderfreigaben.Any())
                    {
                        foreach (ChargeSonderfreigabeItem item in sonderfreigaben)
                        {
                            FreigabeCommandItem vCommand = new FreigabeCommandItem
                            {
                                Mandant = man.Id,
                                Artikelnummer = artikel,
                                AuspraegungId = auspraegungId,
                                Charge = charge,
                                Benutzer = benutzer,
                                FreigabeStatus = currentCharge.abaFreigabeStatus,
                                FreigabeStatusNeu = FreigabeStatusCommand.SonderfreigabeAufheben,
                                StatusBenutzer = benutzer,
                                StatusDatum = now,
                                Grund = item.Sonderfreigabe,
                                MitPaletten = mitPaletten,
                                NurPalettenInBestand = nurPalettenInBestand,
                                Rekursiv = false
                            };
                            SetFreigabeStatus(man, vCommand, mitPaletten, nurPalettenInBestand);
                        }
                    }
                }
                // The final Unbeprobt command has Grund 0 and no description, measure or comment.
                // With pallets included, SetFreigabeStatus applies it to the pallets returned by
                // the query without reason numbers.
                FreigabeCommandItem command = new FreigabeCommandItem();
                command.Mandant = man.Id;
                command.Artikelnummer = artikel;
                command.AuspraegungId = auspraegungId;
                command.Charge = charge;
                command.Benutzer = benutzer;
                command.FreigabeStatus = currentCharge.abaFreigabeStatus;
                command.FreigabeStatusNeu = FreigabeStatusCommand.Unbeprobt;
                command.StatusBenutzer = benutzer;
                command.StatusDatum = DateTime.Now;
                command.Grund = 0;
                command.MitPaletten = mitPaletten;
                command.NurPalettenInBestand = nurPalettenInBestand;
                command.Rekursiv = false;
                SetFreigabeStatus(man, command, mitPaletten, nurPalettenInBestand);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Releases one batch. It follows the same sequence as ChargeUnbeprobtSub: with pallets
        /// included, active block reasons and special releases are lifted first. It then writes
        /// Freigegeben and finally calls the reverse open-item status update for the batch.
        /// </summary>
        static void ChargeFreigebenSub(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            String benutzer)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            try
            {
                IDbConnection con = man.MainDevice.RealConnection();
                IDbTransaction trans = man.MainDevice.RealTransaction();
                ChargeItem currentCharge = ChargeData.Get(con, man.Id, artikel, auspraegungId, charge, trans) ?? throw new Exception("Charge " + charge + " für Artikel " + artikel + " nicht gefunden.");
                DateTime now = DateTime.Now;
                if (mitPaletten)
                {

                    // With pallets included, lifting each active block reason before the release
                    // means the release's pallet query in SetFreigabeStatus receives only the
                    // reasons still active after these commands.
                    List<ChargeSperrgrundItem> sperrgruende = ChargeSperrgrundData.GetAktiv(con, trans, man.Id, artikel, auspraegungId, charge).ToList();
                    if (sperrgruende.Any())
                    {
                        foreach (ChargeSperrgrundItem item in sperrgruende)
                        {
                            FreigabeCommandItem vCommand = new FreigabeCommandItem
                            {
                                Mandant = man.Id,
                                Artikelnummer = artikel,
                                AuspraegungId = auspraegungId,
                                Charge = charge,
                                Benutzer = benutzer,
                                FreigabeStatus = currentCharge.abaFreigabeStatus,
                                FreigabeStatusNeu = FreigabeStatusCommand.FreigabeAufheben,
                                StatusBenutzer = benutzer,
                                StatusDatum = now,
                                Grund = item.Sperrgrund,
                                MitPaletten = mitPaletten,
                                NurPalettenInBestand = nurPalettenInBestand,
                                Rekursiv = false
                            };

                            SetFreigabeStatus(man, vCommand, mitPaletten, nurPalettenInBestand);
                        }
                    }
                    List<ChargeSonderfreigabeItem> sonderfreigaben = ChargeSonderfreigabeData.GetAktiv(con, trans, man.Id, artikel, auspraegungId, charge).ToList();
                    if (sonderfreigaben.Any())
                    {
                        foreach (ChargeSonderfreigabeItem item in sonderfreigaben)
                        {
                            FreigabeCommandItem vCommand = new FreigabeCommandItem
                            {
                                Mandant = man.Id,
                                Artikelnummer = artikel,
                                AuspraegungId = auspraegungId,
                                Charge = charge,
                                Benutzer = benutzer,
                                FreigabeStatus = currentCharge.abaFreigabeStatus,
                                FreigabeStatusNeu = FreigabeStatusCommand.SonderfreigabeAufheben,
                                StatusBenutzer = benutzer,
                                StatusDatum = now,
                                Grund = item.Sonderfreigabe,
                                MitPaletten = mitPaletten,
                                NurPalettenInBestand = nurPalettenInBestand,
                                Rekursiv = false
                            };
                            SetFreigabeStatus(man, vCommand, mitPaletten, nurPalettenInBestand);
                        }
                    }
                }
                // Written after all lift commands. The Freigegeben status routes SetFreigabeStatus
                // to the pallet query that is given the batch's remaining active block reasons.
                FreigabeCommandItem command = new FreigabeCommandItem();
                command.Mandant = man.Id;
                command.Artikelnummer = artikel;
                command.AuspraegungId = auspraegungId;
                command.Charge = charge;
                command.Benutzer = benutzer;
                command.FreigabeStatus = currentCharge.abaFreigabeStatus;
                command.FreigabeStatusNeu = FreigabeStatusCommand.Freigegeben;
                command.StatusBenutzer = benutzer;
                command.StatusDatum = DateTime.Now;
                command.Grund = 0;
                command.MitPaletten = mitPaletten;
                command.NurPalettenInBestand = nurPalettenInBestand;
                command.Rekursiv = false;
                SetFreigabeStatus(man, command, mitPaletten, nurPalettenInBestand);
                // Called only after the release status is written, and only on this path; no other
                // operation in this class makes this call.
                BasicFunctions.SetStatusOffenerPostenReverse(man, artikel, auspraegungId, charge);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Blocks one batch with a single Gesperrt command. Unlike the other sub-steps, it reads no
        /// active reasons or special releases, and the given reason, description, measure and
        /// comment go into the command as passed.
        /// </summary>
        static void ChargeSperrenSub(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sperrgrund,
            String sperrgrundBezeichnung,
            String massnahme,
            String kommentar,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            String benutzer)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            try
            {
                IDbConnection con = man.MainDevice.RealConnection();
                IDbTransaction trans = man.MainDevice.RealTransaction();
                ChargeItem currentCharge = ChargeData.Get(con, man.Id, artikel, auspraegungId, charge, trans) ?? throw new Exception("Charge " + charge + " für Artikel " + artikel + " nicht gefunden.");
                FreigabeCommandItem command = new FreigabeCommandItem
                {
                    Mandant = man.Id,
                    Artikelnummer = artikel,
                    AuspraegungId = auspraegungId,
                    Charge = charge,
                    Benutzer = benutzer,
                    FreigabeStatus = currentCharge.abaFreigabeStatus,
                    FreigabeStatusNeu = FreigabeStatusCommand.Gesperrt,
                    StatusBenutzer = benutzer,
                    StatusDatum = DateTime.Now,
                    Grund = sperrgrund,
                    GrundBezeichnung = sperrgrundBezeichnung,
                    Massnahme = massnahme,
                    Kommentar = kommentar,
                    MitPaletten = mitPaletten,
                    NurPalettenInBestand = nurPalettenInBestand,
                    Rekursiv = false
                };
                SetFreigabeStatus(man, command, mitPaletten, nurPalettenInBestand);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Switches one block reason on or off for one batch. Switching on first deactivates every
        /// active special release, each through its own command. The stored reason record then
        /// supplies the description, measure and comment for the block command.
        /// </summary>
        static void ChargeSperrgrundAktivierenSub(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sperrgrund,
            Boolean setAktiv,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            String benutzer)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            try
            {
                IDbConnection con = man.MainDevice.RealConnection();
                IDbTransaction trans = man.MainDevice.RealTransaction();
                ChargeItem currentCharge = ChargeData.Get(con, man.Id, artikel, auspraegungId, charge, trans) ?? throw new Exception("Charge " + charge + " für Artikel " + artikel + " nicht gefunden.");
                if (setAktiv)
                {
                    // Runs before the no-change check below, so special releases are deactivated
                    // even when the reason is already active and no block command follows.
                    List<ChargeSonderfreigabeItem> sonderfreigaben = ChargeSonderfreigabeData.GetAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, auspraegungId, charge).ToList();
                    foreach (ChargeSonderfreigabeItem item in sonderfreigaben)
                    {
                        // Passing aktiv as false skips the active-block-reason check in that
                        // method, so this call does not fail on the batch's existing block
                        // reasons.
                        ChargeSonderfreigabeAktivierenSub(man, artikel, auspraegungId, charge, item.Sonderfreigabe, false, mitPaletten, nurPalettenInBestand, benutzer);
                    }
                }
                // A reason that was never recorded for this batch cannot be switched, and raises
                // an ApplicationException that includes the reason number.
                ChargeSperrgrundItem sperrgrundItem = ChargeSperrgrundData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, auspraegungId, charge, sperrgrund)
                    ?? throw new ApplicationException(String.Format(Resources.ErrSperrgrund_X0_NichtVorhanden, sperrgrund));
                // No command is sent when the stored state already matches; for example,
                // IstGesperrt converting to true with setAktiv true returns without writing
                // anything.
                if (ConversionHelper.ToBoolean(sperrgrundItem.IstGesperrt) == setAktiv)
                {
                    return;
                }
                // Activating sends Gesperrt and deactivating sends FreigabeAufheben. Both carry
                // the reason's stored texts rather than texts supplied by the caller.
                FreigabeCommandItem command = new FreigabeCommandItem
                {
                    Mandant = man.Id,
                    Artikelnummer = artikel,
                    AuspraegungId = auspraegungId,
                    Charge = charge,
                    Benutzer = benutzer,
                    FreigabeStatus = currentCharge.abaFreigabeStatus,
                    FreigabeStatusNeu = setAktiv ? FreigabeStatusCommand.Gesperrt : FreigabeStatusCommand.FreigabeAufheben,
                    StatusBenutzer = benutzer,
                    StatusDatum = DateTime.Now,
                    Grund = sperrgrund,
                    GrundBezeichnung = sperrgrundItem.Bezeichnung,
                    Massnahme = sperrgrundItem.Massnahme,
                    Kommentar = sperrgrundItem.Kommentar,
                    MitPaletten = mitPaletten,
                    NurPalettenInBestand = nurPalettenInBestand,
                    Rekursiv = false
                };
                SetFreigabeStatus(man, command, mitPaletten, nurPalettenInBestand);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Grants a special release for one batch. When pallets are included, each active block
        /// reason is lifted first. A SonderfreigeBeprobt command is then written with the given
        /// reason and description, and with measure and comment left null.
        /// </summary>
        static void ChargeSonderfreigabeSub(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sonderfreigabe,
            String sonderfreigabeBezeichnung,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            String benutzer)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            try
            {
                DateTime now = DateTime.Now;
                IDbConnection con = man.MainDevice.RealConnection();
                IDbTransaction trans = man.MainDevice.RealTransaction();
                ChargeItem currentCharge = ChargeData.Get(con, man.Id, artikel, auspraegungId, charge, trans) ?? throw new Exception("Charge " + charge + " für Artikel " + artikel + " nicht gefunden.");
                // Without pallets, the active block reasons stay as they are and only the
                // special-release command is written.
                if (mitPaletten)
                {
                    List<ChargeSperrgrundItem> sperrgruende = ChargeSperrgrundData.GetAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, auspraegungId, charge).ToList();
                    if (sperrgruende.Any())
                    {
                        foreach (ChargeSperrgrundItem item in sperrgruende)
                        {
                            FreigabeCommandItem vCommand = new FreigabeCommandItem
                            {
                                Mandant = man.Id,
                                Artikelnummer = artikel,
                                AuspraegungId = auspraegungId,
                                Charge = charge,
                                Benutzer = benutzer,
                                FreigabeStatus = currentCharge.abaFreigabeStatus,
                                FreigabeStatusNeu = FreigabeStatusCommand.FreigabeAufheben,
                                StatusBenutzer = benutzer,
                                StatusDatum = now,
                                Grund = item.Sperrgrund,
                                MitPaletten = mitPaletten,
                                NurPalettenInBestand = nurPalettenInBestand,
                                Rekursiv = false
                            };

                            SetFreigabeStatus(man, vCommand, mitPaletten, nurPalettenInBestand);
                        }
                    }
                }
                // SonderfreigeBeprobt sends SetFreigabeStatus into the pallet query that receives
                // the remaining active block reasons, just as Freigegeben does.
                FreigabeCommandItem command = new FreigabeCommandItem
                {
                    Mandant = man.Id,
                    Artikelnummer = artikel,
                    AuspraegungId = auspraegungId,
                    Charge = charge,
                    Benutzer = benutzer,
                    FreigabeStatus = currentCharge.abaFreigabeStatus,
                    FreigabeStatusNeu = FreigabeStatusCommand.SonderfreigeBeprobt,
                    StatusBenutzer = benutzer,
                    StatusDatum = DateTime.Now,
                    Grund = sonderfreigabe,
                    GrundBezeichnung = sonderfreigabeBezeichnung,
                    Massnahme = null,
                    Kommentar = null,
                    MitPaletten = mitPaletten,
                    NurPalettenInBestand = nurPalettenInBestand,
                    Rekursiv = false
                };
                SetFreigabeStatus(man, command, mitPaletten, nurPalettenInBestand);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// Switches one recorded special release of a batch on or off. Switching on is refused
        /// while the batch has any active block reason, whatever the pallet flag; switching off has
        /// no such check.
        /// </summary>
        static void ChargeSonderfreigabeAktivierenSub(
            Mandant man,
            String artikel,
            Int32 auspraegungId,
            String charge,
            Int32 sonderfreigabe,
            Boolean aktiv,
            Boolean mitPaletten,
            Boolean nurPalettenInBestand,
            String benutzer)
        {
            if (String.IsNullOrEmpty(artikel))
            {
                throw new ArgumentNullException("artikel");
            }
            if (String.IsNullOrEmpty(charge))
            {
                throw new ArgumentNullException("charge");
            }
            try
            {
                DateTime now = DateTime.Now;
                IDbConnection con = man.MainDevice.RealConnection();
                IDbTransaction trans = man.MainDevice.RealTransaction();
                ChargeItem currentCharge = ChargeData.Get(con, man.Id, artikel, auspraegungId, charge, trans) ?? throw new Exception("Charge " + charge + " für Artikel " + artikel + " nicht gefunden.");
                if (aktiv)
                {
                    List<ChargeSperrgrundItem> sperrgruende = ChargeSperrgrundData.GetAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, auspraegungId, charge).ToList();
                    if (sperrgruende.Any())
                    {
                        // Thrown before the record lookup, so an activation attempt on a blocked
                        // batch fails even if the special release is not recorded.
                        throw new ApplicationException(Resources.ErrSonderfreigabeNichtZulaessigDaAktiveSperrgruendeVorhandenSind);
                    }
                }
                // The special release must already be recorded for the batch; otherwise an
                // ApplicationException naming its number is thrown.
                ChargeSonderfreigabeItem sonderfreigabeItem = ChargeSonderfreigabeData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, artikel, auspraegungId, charge, sonderfreigabe)
                    ?? throw new ApplicationException(String.Format(Resources.ErrSonderfreigabe_X0_NichtVorhanden, sonderfreigabe));
                // A matching state means no command: activating an active release, or deactivating
                // an inactive one, writes nothing.
                if (sonderfreigabeItem.Aktiv == aktiv)
                {
                    return;
                }
                // Activating writes SonderfreigeBeprobt and deactivating writes
                // SonderfreigabeAufheben. Both use the stored description with measure and comment
                // left null.
                FreigabeCommandItem command = new FreigabeCommandItem
                {
                    Mandant = man.Id,
                    Artikelnummer = artikel,
                    AuspraegungId = auspraegungId,
                    Charge = charge,
                    Benutzer = benutzer,
                    FreigabeStatus = currentCharge.abaFreigabeStatus,
                    FreigabeStatusNeu = aktiv ? FreigabeStatusCommand.SonderfreigeBeprobt : FreigabeStatusCommand.SonderfreigabeAufheben,
                    StatusBenutzer = benutzer,
                    StatusDatum = DateTime.Now,
                    Grund = sonderfreigabe,
                    GrundBezeichnung = sonderfreigabeItem.Bezeichnung,
                    Massnahme = null,
                    Kommentar = null,
                    MitPaletten = mitPaletten,
                    NurPalettenInBestand = nurPalettenInBestand,
                    Rekursiv = false
                };
                SetFreigabeStatus(man, command, mitPaletten, nurPalettenInBestand);
            }
            catch (Exception e)
            {
                TraceLog.LogException(e);
                throw;
            }
        }

        /// <summary>
        /// The common writer for every command in this class. It always writes the batch status
        /// first. Only when pallets are included does it select the batch's pallets and apply a
        /// mass command derived from the batch command, all on the same connection and transaction.
        /// </summary>
        static void SetFreigabeStatus(Mandant man, FreigabeCommandItem command, Boolean mitPaletten, Boolean nurPalettenInBestand)
        {
            // Runs before the pallet query, so any reasons lifted or added by this command are
            // already reflected when the active block reasons are read below.
            FreigabeStatusData.SetFreigabeStatus(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), command);
            if (mitPaletten)
            {
                // A new pallet FreigabeManager is created on each call that includes pallets.
                belnetor.Sage100.Wawi.RENROZO.Paletten.FreigabeManager manager = new belnetor.Sage100.Wawi.RENROZO.Paletten.FreigabeManager(man);
                IEnumerable<PaletteKey> pKeys;
                // Freigegeben and SonderfreigeBeprobt pass the batch's current active block reason
                // numbers to the pallet query; every other status uses the query without them.
                switch (command.FreigabeStatusNeu)
                {
                    case FreigabeStatusCommand.Freigegeben:
                    case FreigabeStatusCommand.SonderfreigeBeprobt:
                        // The array can be empty, for example after the sub-step has already
                        // lifted every reason.
                        Int32[] sperrgruende = ChargeSperrgrundData.GetAktiv(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge)
                            .Select(q => q.Sperrgrund).ToArray();
                        // nurPalettenInBestand is passed in both branches; here the argument
                        // before the reason array is null.
                        pKeys = PaletteData.GetPalettenWithCharge(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, nurPalettenInBestand, null, sperrgruende);
                        break;
                    default:
                        pKeys = PaletteData.GetPalettenWithCharge(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), command.Mandant, command.Artikelnummer, command.AuspraegungId, command.Charge, nurPalettenInBestand);
                        break;
                }
                // The mass command is derived from the batch command with a key whose
                // Versandeinheit and Belegjahr are both 0. Its PalettenKeys are then replaced, so
                // the pallets changed are exactly those queried above.
                MassFreigabeCommandItem massCommand = manager.GetPaletteComandFromChargeCommand(command, new PaletteKey { Versandeinheit = 0, Belegjahr = 0 });
                // ToList enumerates the keys before the mass update runs, so the selection is
                // fixed before any pallet is changed.
                massCommand.PalettenKeys = pKeys.ToList();
                // Runs in the same transaction as the batch write. With an own transaction in the
                // public method, both writes are committed or rolled back together.
                manager.SetMassFreigabeStatus(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), massCommand);
            }
        }       
    }
}
