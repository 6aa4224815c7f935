/*
 * Reads and flags DisArtikelStatistikBenutzer records through the Mandant's main device, passing
 * its current connection and transaction to every data call.
 */
using System;
using belnetor.Disposition;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Disposition.RealTimeData.MakroHelper
{
    public static class DispoArtikelStatBenutzerHelper
    {
        public static string GetUsername(Mandant man, Int32 recordId)
        {
            DisArtikelStatistikBenutzer artStatBentItem = DisArtikelStatistikBenutzerData.Get(man.MainDevice.RealConnection(),
                                                                man.MainDevice.RealTransaction(),
                                                                recordId);
            // If Get yields null for the id, the method returns null instead of throwing.
            return artStatBentItem?.Benutzer;
        }

        public static void DoGeaendert(Mandant man, Int32 recordId, String username, String bereich, Boolean setGeandert)
        {
            try
            {
                // With setGeandert and a positive recordId the record is marked, with a recordId
                // of 0 or less nothing is marked, and when setGeandert is false the user's rows
                // are reset. UpdateSummenGeaendert runs in all three cases.
                if (setGeandert && recordId > 0)
                    DisArtikelStatistikBenutzerData.SetGeaendert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), recordId);

                else if(!setGeandert)
                    DisArtikelStatistikBenutzerData.ResetGeaendert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, man.Id, username);

                TDisArtikelStatistikBenutzerData.UpdateSummenGeaendert(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, username, bereich);
            }
            catch (Exception e)
            {
                // A bare throw rethrows after logging and keeps the original stack trace.
                TraceLog.LogException(e);
                throw;
            }
        }
    }
}
