/*
 * Macro that sets or clears a changed flag on a user's disposition statistics records, selected by
 * _MethodName (SetGeandert or ResetGeandert). With a _RecordId it passes the flag to
 * DispoArtikelStatBenutzerHelper.DoGeaendert for that record and for the same user's records of
 * the same article, variant and ConnId at other locations; with SetGeandert it then refreshes the
 * user's summary totals. With a username but no or zero record id it instead loads or creates the
 * user's TDisArtikelStatistikBenutzer row, marks it changed and returns its id as _EditMainId. Any
 * exception is logged and turned into a cancel with its message.
 */
using System;
using System.Linq;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.Shared.RealTimeData.Common;
using belnetor.Sage100.Wawi.Disposition;
using belnetor.Sage100.Wawi.Disposition.RealTimeData.MakroHelper;
using belnetor.Sage100.Integration;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Disposition;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.Macros
{
    public class DispoArtikelStatBenutzerBedarfszuteilung : MacroProcessBase
    {
        protected override string Name => "DispoArtikelStatBenutzerBedarfszuteilung";
        /// <summary>
        /// Recognised values of _MethodName; any other value leaves the flag null, which below
        /// means true for positive record ids but no summary refresh.
        /// </summary>
        internal const string SetGeandert = "SetGeandert";
        internal const string ResetGeandert = "ResetGeandert";

        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            try
            {
                bool? istGeandert = null;
                var username = "";

                // Prüfungen
                var pMethodName = parameters.TryGetItem("_MethodName");
                if (pMethodName == null)
                    throw new ArgumentException("Parameter '_MethodName' nicht angegeben.");
                switch (pMethodName.Value)
                {
                    case SetGeandert:
                        istGeandert = true;
                        break;
                    case ResetGeandert:
                        istGeandert = false;
                        break;
                }
                var pData = parameters.TryGetItem("_RecordId");
                var bereich = string.Empty;
                var pBereich = parameters.TryGetItem("_Bereich");

                // _Bereich and _Benutzer only count when they are non-blank; otherwise they stay
                // empty strings.
                if (pBereich != null && !string.IsNullOrWhiteSpace(pBereich.Value))
                {
                    bereich = pBereich.Value;
                }

                var pBenutzer = parameters.TryGetItem("_Benutzer");
                if (pBenutzer != null && !string.IsNullOrWhiteSpace(pBenutzer.Value))
                {
                    username = pBenutzer.Value;
                }

                // Main
                if (pData != null)
                {
                    var recordID = pData.Value.ToInt32();
                    // When no username was passed, it is taken from the record.
                    if (string.IsNullOrEmpty(username)) username = DispoArtikelStatBenutzerHelper.GetUsername(Mandant, recordID);
                    // With an unrecognised method name a record id of 0 is skipped, while a
                    // recognised name passes even id 0 on to DoGeaendert.
                    if (istGeandert != null)
                        DispoArtikelStatBenutzerHelper.DoGeaendert(Mandant, recordID, username, bereich, istGeandert.Value);
                    else if (recordID > 0)
                        DispoArtikelStatBenutzerHelper.DoGeaendert(Mandant, recordID, username, bereich, true);

                    // The record is reloaded to get its article, variant and ConnId, which select
                    // its sibling rows.
                    var artStatUserItem = DisArtikelStatistikBenutzerData.Get(Mandant.MainDevice.RealConnection(),
                                                                      Mandant.MainDevice.RealTransaction(),
                                                                      recordID);
                    if (artStatUserItem != null)
                    {
                        var users = DisArtikelStatistikBenutzerData.Get(Mandant.MainDevice.RealConnection(),
                                                                        Mandant.MainDevice.RealTransaction(),
                                                                        Mandant.Id,
                                                                        artStatUserItem.Artikelnummer,
                                                                        artStatUserItem.AuspraegungID,
                                                                        artStatUserItem.ConnId,
                                                                        username);
                        // Filtering on Standort excludes the starting record itself, so it is not
                        // processed twice, and also every other row at that same location.
                        foreach (var item in users.Where(p => p.Standort != artStatUserItem.Standort))
                        {
                            if (istGeandert != null)
                                DispoArtikelStatBenutzerHelper.DoGeaendert(Mandant, item.RecordId, username, bereich, istGeandert.Value);
                            else if (item.RecordId > 0)
                                DispoArtikelStatBenutzerHelper.DoGeaendert(Mandant, item.RecordId, username, bereich, true);
                        }
                    }
                }


                // Only SetGeandert refreshes the summary totals. Example: ResetGeandert with
                // _RecordId 42 and no _Benutzer takes the username from record 42, clears the flag
                // on it and its siblings, then skips this step and the branch below.
                if (istGeandert != null && istGeandert.Value)
                {
                    TDisArtikelStatistikBenutzerData.UpdateSummenGeaendert(Mandant.MainDevice.RealConnection(),
                                                                           Mandant.MainDevice.RealTransaction(), Mandant.Id,
                                                                           username, bereich);
                }

                // This branch needs a username but also a missing or zero record id.
                if (!string.IsNullOrEmpty(username) && (pData == null || pData.Value.ToInt32() == 0))
                {
                    var save = false;
                    // Only the first summary row for client and user is used; if none exists a new
                    // one is built with just client and user set.
                    var user = TDisArtikelStatistikBenutzerData.Get(Mandant.MainDevice.RealConnection(),
                                                                    Mandant.MainDevice.RealTransaction(), Mandant.Id,
                                                                    username)
                                                               .FirstOrDefault();
                    if (user == null)
                    {
                        user = new TDisArtikelStatistikBenutzer
                        {
                            Mandant = Mandant.Id,
                            Benutzer = username
                        };
                        save = true;
                    }

                    // save stays false when the row exists and is already flagged, so an unchanged
                    // row is not written again.
                    if (!user.IstGeaendert.GetValueOrDefault())
                    {
                        user.IstGeaendert = true;
                        save = true;
                    }
                    if (save)
                        TDisArtikelStatistikBenutzerData.Save(Mandant.MainDevice.RealConnection(),
                                                              Mandant.MainDevice.RealTransaction(), user);

                    // The id is read after Save and returned to the caller as a string parameter.
                    parameters.Add(new NamedParameter("_EditMainId", user.ID.ToString(System.Globalization.CultureInfo.InvariantCulture),
                                                      Renlarex.Shared.RealTimeData.Common.Enumerations.DataTypeSimple.String));
                    // Afterwards DoGeaendert is called with record id 0 and false, whatever method
                    // name was passed.
                    DispoArtikelStatBenutzerHelper.DoGeaendert(Mandant, 0, username, bereich, false);
                }

                cancel = false;
                cancelMessage = string.Empty;
                return parameters;
            }
            catch (Exception exc)
            {
                // Exceptions, including the one for a missing _MethodName, are logged before being
                // turned into a cancel.
                TraceLog.LogException(exc);
                cancel = true;
                cancelMessage = exc.Message;
                return parameters;
            }
        }

        protected override void Prepare()
        {
        }
    }
}
