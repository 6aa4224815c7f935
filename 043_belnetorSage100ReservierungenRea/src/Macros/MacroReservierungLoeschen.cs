/*
 * Marks a reservation as deleted when a macro call supplies a positive _ReservierungsID. Execute
 * first checks the user's ChangeInstance right through
 * ReservierungsFunctions.HatBerechtigungReservierung. It then loads the reservation with
 * ReservierungData.Get, refuses missing or already deleted ones, sets IstGeloescht and saves the
 * reservation in a one-element ReservierungenList. Each refusal sets cancel, puts the reason in
 * cancelMessage and logs a warning; exceptions are logged and cancel in the same way. Every path
 * returns the incoming parameters, so the macro adds no output values.
 */
using belnetor.Sage100.Integration.Logging;
using belnetor.Sage100.Integration.Reservierung.Data;
using belnetor.Sage100.Integration.Reservierung.Items;
using belnetor.Sage100.Integration.Reservierung.Helper;
using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared.RealTimeData.MacroProcess;
using Renlarex.OfficeLine.Wawi.BelegEngine;
using System;
using Renlarex.OfficeLine.Security;
using Renlarex.Shared.RealTimeData.Common;
using Renlarex.Shared.RealTimeData.Common.Enumerations;

namespace belnetor.Sage100.Reservierungen.RealTimeData.Macros
{
    /// <summary>
    /// Deletion is a soft delete: the record is kept, and only its IstGeloescht flag is set and
    /// saved.
    /// </summary>
    public class MacroReservierungLoeschen : MacroProcessBase
    {
        /// <summary>
        /// Bezeichnung des Macros
        /// </summary>
        protected override string Name
        {
            get { return this.GetType().Name; }
        }
        
        
        /// <summary>
        /// Methode zum Ausführen des Macros
        /// </summary>
        /// <param name="parameters">Eingabeparameter für das Macro</param>
        /// <param name="cancel">Abruch der Ausführung der Makros (out)</param>
        /// <param name="cancelMessage">Meldung bei Abbruch</param>
        /// <returns>Parameter für Rückgabe nach dem Aufruf des Macros</returns>
        protected override NamedParameters Execute(NamedParameters parameters, ref bool cancel, ref string cancelMessage)
        {
            TraceLog.LogVerbose("MacroProcess.Execute '" + Name + "'");

            try
            {
                var pMethodName = parameters.TryGetItem("_MethodName");
                var pReservierungId = parameters.TryGetItem("_ReservierungsID");

                // A missing parameter or an ID of zero or less skips all lookups and falls through
                // to the generic "nicht vorhanden" cancel at the end.
                if (pReservierungId != null && pReservierungId.GetInt32() > 0)
                {
                    string msg;
                    // The rights check runs before the reservation is loaded, so a user without
                    // the right gets the message from msg even for IDs that do not exist.
                    if (!ReservierungsFunctions.HatBerechtigungReservierung(Mandant, UserRights.ChangeInstance, out msg))
                    {
                        cancel = true;
                        cancelMessage = msg;
                        TraceLog.Logger.Warning("MacroProcess.Execute '" + Name + "': " + cancelMessage);
                        return parameters;
                    }

                    Reservierung reservierung = ReservierungData.Get(Mandant, pReservierungId.GetInt32());

                    // A null from Get counts as not found, and the message repeats the ID, e.g.
                    // "Reservierung (42) nicht vorhanden.".
                    if (reservierung == null)
                    {
                        cancel = true;
                        cancelMessage = $"Reservierung ({pReservierungId.GetInt32()}) nicht vorhanden.";
                        TraceLog.Logger.Warning("MacroProcess.Execute '" + Name + "': " + cancelMessage);                        
                        return parameters;
                    }
                    else if (reservierung.IstGeloescht)
                    {
                        cancel = true;
                        cancelMessage = $"Reservierung ({pReservierungId.GetInt32()}) ist bereits gelöscht.";
                        TraceLog.Logger.Warning("MacroProcess.Execute '" + Name + "': " + cancelMessage);                        
                        return parameters;
                    }

                    TraceLog.LogVerbose("MacroProcess.Execute '" + Name + "': Reservierung löschen.");
                    // Only the flag changes on the loaded object; Save takes a ReservierungenList,
                    // which here holds exactly this one entry.
                    reservierung.IstGeloescht = true;
                    ReservierungData.Save(Mandant, new ReservierungenList { reservierung });
                    // On success cancel is left as the caller passed it in.
                    return parameters;
                }

                cancel = true;
                cancelMessage = "Reservierung nicht vorhanden.";
                TraceLog.Logger.Warning("MacroProcess.Execute '" + Name + "': " + cancelMessage);
                return parameters;
            }
            catch (Exception ex)
            {
                TraceLog.LogException(ex);

                cancel = true;
                cancelMessage = ex.Message;

                return parameters;
            }
        }
        
        
        /// <summary>
        /// vorbereitender Code des Macros
        /// </summary>
        protected override void Prepare()
        {
            TraceLog.LogVerbose("MacroProcess.Prepare '" + Name + "'");
        }
    }
}
