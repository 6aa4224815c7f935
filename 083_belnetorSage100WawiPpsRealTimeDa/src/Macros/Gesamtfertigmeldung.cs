/*
 * Implements macro steps for a Gesamtfertigmeldung over Fertigungsauftraege. Execute reads the
 * required _Method parameter and routes to one of three handlers. GetFertigungsauftraege selects
 * order IDs by range, Disponent and status filters and stores them as a semicolon list under
 * Fertigungsauftraege. PrepareGesamtfertigmeldung checks one order through
 * GesamtfertigmeldungHelper. ExecuteGesamtfertigmeldung runs the helper for every ID in that list.
 * All handlers write into the same NamedParameters object and report problems through cancel and
 * cancelMessage. GesamtfertigmeldungAndFaBeenden runs Prepare then Execute for a single order.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Wawi.Pps.Helpers;
using Renlarex.Core.Data;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Data.DevicesMain;
using Renlarex.OfficeLine.Data.Entities.Main;
using Renlarex.OfficeLine.Data.Globals;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Shared.Data;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.Pps.RealTimeData.Macros
{
    public class Gesamtfertigmeldung : MacroProcessBase
    {
        protected override string Name
        {
            get { return nameof(Gesamtfertigmeldung); }
        }

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // _Method must be present. If it is missing, the method throws, and the catch
                // below turns the exception into cancel with its message.
                if (!parameters.Any(p => p.Name == "_Method")) throw new ArgumentNullException("_Method");
                string sMethod = ConversionHelper.ToString(parameters.TryGetItem("_Method").Value);
                // An unrecognised value matches no case and reaches the final return with
                // parameters unchanged and cancel untouched. The handlers' return values are
                // discarded because the handlers modify the same parameters instance.
                switch (sMethod)
                {
                    case "GetFertigungsauftraege":
                        this.HandleGetFertigungsauftraege(parameters, ref cancel, ref cancelMessage);
                        return parameters;
                    case "PrepareGesamtfertigmeldung":
                        this.HandlePrepareGesamtfertigmeldung(parameters, ref cancel, ref cancelMessage);
                        return parameters;
                    case "ExecuteGesamtfertigmeldung":
                        this.HandleExecuteGesamtfertigmeldung(parameters, ref cancel, ref cancelMessage);
                        return parameters;
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
            }

            return parameters;
        }

        /// <summary>
        /// Left empty, since each handler builds its own helper per call.
        /// </summary>
        protected override void Prepare()
        {
        }
        private NamedParameters HandleGetFertigungsauftraege(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                // All seven keys must be present even when empty. A missing key throws, and the
                // catch below reports it through cancel.
                if (!parameters.Any(p => p.Name == "FertigungsauftragVon")) throw new ArgumentNullException("FertigungsauftragVon");
                if (!parameters.Any(p => p.Name == "FertigungsauftragBis")) throw new ArgumentNullException("FertigungsauftragBis");
                if (!parameters.Any(p => p.Name == "DisponentVon")) throw new ArgumentNullException("DisponentVon");
                if (!parameters.Any(p => p.Name == "DisponentBis")) throw new ArgumentNullException("DisponentBis");
                if (!parameters.Any(p => p.Name == "AutoFaBeruecksichtigen")) throw new ArgumentNullException("AutoFaBeruecksichtigen");
                if (!parameters.Any(p => p.Name == "Eingelastet")) throw new ArgumentNullException("Eingelastet");
                if (!parameters.Any(p => p.Name == "WarnungIgnorieren")) throw new ArgumentNullException("WarnungIgnorieren");

                int fertigungVonId = ConversionHelper.ToInt32(parameters.TryGetItem("FertigungsauftragVon").Value);
                int fertigungBisId = ConversionHelper.ToInt32(parameters.TryGetItem("FertigungsauftragBis").Value);
                string disponentVon = ConversionHelper.ToString(parameters.TryGetItem("DisponentVon").Value);
                string disponentBis = ConversionHelper.ToString(parameters.TryGetItem("DisponentBis").Value);
                bool autoFaBeruecksichtigen = ConversionHelper.ToBoolean(parameters.TryGetItem("AutoFaBeruecksichtigen").Value);
                short eingelastet = ConversionHelper.ToInt16(parameters.TryGetItem("Eingelastet").Value);
                bool warnungIgnorieren = ConversionHelper.ToBoolean(parameters.TryGetItem("WarnungIgnorieren").Value);

                // With no order bound and no Disponent bound, the query would span every order of
                // the Mandant, so the call stops with a cancel message. The Eingelastet and
                // AutoFaBeruecksichtigen filters alone do not count as a selection.
                if (fertigungVonId == 0 && fertigungBisId == 0 && string.IsNullOrWhiteSpace(disponentVon) && string.IsNullOrWhiteSpace(disponentBis))
                {
                    cancel = true;
                    cancelMessage = "Es wurde keine Auswahl getroffen.";
                    return parameters;
                }

                // The query is built by appending clauses, and each bound is added only when it is
                // set. For example, Von 100 with Bis 0 yields only "BelID >= @BelIDVon".
                string sql = "select BelID from ELBELORPpsFaBelege with(readuncommitted) where Mandant = @Mandant";

                if (fertigungVonId > 0)
                    sql += " and BelID >= @BelIDVon";

                if (fertigungBisId > 0)
                    sql += " and BelID <= @BelIDBis";

                if (!string.IsNullOrWhiteSpace(disponentVon))
                    sql += " and USER_Disponent >= @DisponentVon";

                if (!string.IsNullOrWhiteSpace(disponentBis))
                    sql += " and USER_Disponent <= @DisponentBis";

                // Eingelastet 0 maps to IstEingelastet = 0, 1 maps to -1, and 2 accepts either
                // value. Any other number maps to -1, the same as 1.
                if (eingelastet == 0)
                    sql += " and IstEingelastet = 0";
                else if (eingelastet == 1)
                    sql += " and IstEingelastet = -1";
                else if (eingelastet == 2)
                    sql += " and (IstEingelastet = 0 or IstEingelastet = -1)";
                else
                    sql += " and IstEingelastet = -1";

                // The field USER_MDEAutoAnalgeDatum is looked up in USysClassFields for class
                // Fertigungsauftrag. Its filter is appended only when that row exists; otherwise
                // AutoFaBeruecksichtigen has no effect on the selection.
                string sqlColumnExists = $"select 1 from USysClassFields with(readuncommitted) where Class = 'Fertigungsauftrag' and Field = 'USER_MDEAutoAnalgeDatum'";
                bool columnExists = GenericDeviceDapper.Exists(Mandant.MainDevice, sqlColumnExists);
                if (columnExists)
                {
                    if (autoFaBeruecksichtigen)
                        sql += " and USER_MDEAutoAnalgeDatum IS NOT NULL";
                    else
                        sql += " and USER_MDEAutoAnalgeDatum IS NULL";
                }

                sql += " order by BelId ";

                // All five values are always supplied, but each is referenced only when its clause
                // was appended above.
                var fertigungsauftraege = GenericDeviceDapper.Query<int>(Mandant.MainDevice, sql, new { Mandant = Mandant.Id, BelIDVon = fertigungVonId, BelIDBis = fertigungBisId, DisponentVon = disponentVon, DisponentBis = disponentBis }).ToList();
                string fertigungsauftraegeString = string.Empty;
                // Each ID gets a trailing semicolon, so IDs 12 and 15 become "12;15;". The Execute
                // handler splits with RemoveEmptyEntries, which drops the empty tail. No matches
                // store an empty string.
                fertigungsauftraege.ForEach(p => fertigungsauftraegeString += p.ToString() + ";");
                parameters.SetParameter("Fertigungsauftraege", fertigungsauftraegeString);
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
            }

            return parameters;
        }
        private NamedParameters HandlePrepareGesamtfertigmeldung(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                if (!parameters.Any(p => p.Name == "_FaBelID")) throw new ArgumentNullException("_FaBelID");
                if (!parameters.Any(p => p.Name == "WarnungIgnorieren")) throw new ArgumentNullException("WarnungIgnorieren");
                int faBelID = ConversionHelper.ToInt32(parameters.TryGetItem("_FaBelID").Value);
                bool warnungIgnorieren = ConversionHelper.ToBoolean(parameters.TryGetItem("WarnungIgnorieren").Value);

                // The third argument is fixed to false here and true in the Execute handler.
                // GesamtfertigmeldungAndFaBeenden fills the same position from
                // _MitUnterbaugruppen.
                var helper = new GesamtfertigmeldungHelper(Mandant, faBelID, false);

                helper.Prepare();

                // Errors are inspected only when warnings are not ignored. If Mandant property
                // 250207803 converts to true, the booking is blocked with cancel set. Otherwise
                // the message is phrased as a question with cancel false, so the caller receives
                // text without a cancellation.
                if (!warnungIgnorieren)
                {
                    if (helper.Errors.Any())
                    {
                        if (ConversionHelper.ToBoolean(Mandant.PropertyManager.GetValue(250207803)))
                        {
                            cancelMessage = "Es stehen nicht genügend Versandeinheiten zur Verfügung.\n Die Buchung kann nicht durchgefürt werden";
                            cancel = true;
                        }
                        else
                        {
                            cancelMessage = "Es stehen nicht genügend Versandeinheiten zur Verfügung.\n Wollen Sie die Buchung trotzdem durchführen?";
                            cancel = false;
                        }
                        return parameters;
                    }
                }

                if (!warnungIgnorieren)
                {
                    if (helper.Errors.Any())
                    {
                        cancelMessage = helper.Errors.GetDescriptionSummary();
                        cancel = true;
                    }
                }
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
            }
            return parameters;
        }

        private NamedParameters HandleExecuteGesamtfertigmeldung(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                if (!parameters.Any(p => p.Name == "Fertigungsauftraege")) throw new ArgumentNullException("Fertigungsauftraege");
                if (!parameters.Any(p => p.Name == "Disponent")) throw new ArgumentNullException("Disponent");
                if (!parameters.Any(p => p.Name == "AutoFaBeruecksichtigen")) throw new ArgumentNullException("AutoFaBeruecksichtigen");
                if (!parameters.Any(p => p.Name == "WarnungIgnorieren")) throw new ArgumentNullException("WarnungIgnorieren");

                // Both lists split on semicolons and drop empty entries. "12;15;" gives two IDs,
                // and an empty string gives none, leaving the loop with no work.
                List<string> fertigungsauftraege = ConversionHelper.ToString(parameters.TryGetItem("Fertigungsauftraege").Value).Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries).ToList();
                List<string> disponenten = ConversionHelper.ToString(parameters.TryGetItem("Disponent").Value).Split(new string[] { ";" }, StringSplitOptions.RemoveEmptyEntries).ToList();
                bool warnungIgnorieren = ConversionHelper.ToBoolean(parameters.TryGetItem("WarnungIgnorieren").Value);
                bool autoFaBeruecksichtigen = ConversionHelper.ToBoolean(parameters.TryGetItem("AutoFaBeruecksichtigen").Value);

                foreach (var faBelId in fertigungsauftraege)
                {
                    // An entry that converts to 0 is skipped and never passed to the helper.
                    if (ConversionHelper.ToInt32(faBelId) == 0) continue;

                    var helper = new GesamtfertigmeldungHelper(Mandant, ConversionHelper.ToInt32(faBelId), true);

                    #region Prepare
                    // Errors are checked up to three times per order: after construction, after
                    // Prepare and after Execute. The first failure ends the whole loop, and orders
                    // handled in earlier iterations stay executed because nothing here reverts
                    // them. With WarnungIgnorieren true, no check runs and every listed order is
                    // processed.
                    if (!warnungIgnorieren)
                    {
                        if (helper.Errors.Any())
                        {
                            cancelMessage = helper.Errors.GetDescriptionSummary();
                            cancel = true;
                            return parameters;
                        }
                    }

                    helper.Prepare();

                    if (!warnungIgnorieren)
                    {
                        if (helper.Errors.Any())
                        {
                            cancelMessage = helper.Errors.GetDescriptionSummary();
                            cancel = true;
                            return parameters; ;
                        }
                    }
                    #endregion

                    helper.Execute();
                    if (!warnungIgnorieren)
                    {
                        if (helper.Errors.Any())
                        {
                            cancelMessage = helper.Errors.GetDescriptionSummary();
                            cancel = true;
                            return parameters;
                        }
                    }

                }

            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);
                cancel = true;
                cancelMessage = ex.Message;
            }
            return parameters;
        }
    }


    class GesamtfertigmeldungAndFaBeenden : MacroProcessBase
    {
        /// <summary>
        /// Reads _FaBelID and _MitUnterbaugruppen without checking that they exist. It then runs
        /// Prepare followed by Execute on one helper, with no error check between them.
        /// </summary>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                cancel = false;
                cancelMessage = string.Empty;

                int paramFaBelId = ConversionHelper.ToInt32(parameters.TryGetItem("_FaBelID").Value);
                bool paramMitEinzelteile = ConversionHelper.ToBoolean(parameters.TryGetItem("_MitUnterbaugruppen").Value);
                var helper = new GesamtfertigmeldungHelper(Mandant, paramFaBelId, paramMitEinzelteile);

                helper.Prepare();
                helper.Execute();

                // Cancel is derived from the error summary. Any non-empty summary cancels, and an
                // empty one leaves cancel false as reset above.
                cancelMessage = helper.Errors.GetDescriptionSummary();
                cancel = !string.IsNullOrEmpty(cancelMessage);
                if (cancel) return parameters;

            }
            catch (Exception exc)
            {
                // This catch does not write to TraceLog, so the exception surfaces only as the
                // cancel message.
                cancel = true;
                cancelMessage = exc.Message;
            }

            return parameters;
        }


        protected override string Name
        {
            get
            {
                return "GesamtfertigmeldungAndFaBeenden";
            }
        }


        /// <summary>
        /// Left empty, since all work happens inside Execute on a helper created per call.
        /// </summary>
        protected override void Prepare()
        {
        }
    }

}
