/*
 * Adapts the shared goods-usage data layer to a Mandant. Each call passes the Mandant's main
 * device's real connection and transaction, and usually its id, so all work runs in the caller's
 * open transaction. The fill methods build a connection key from article, variant and batch before
 * delegating. One delete is built here directly, choosing the status column by a flag.
 */
using belnetor.RENROZO.Chargen.Wareneinsatz;
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared;
using Renlarex.OfficeLine.Data;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System.Collections.Generic;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Chargen.Wareneinsatz
{
    public static class WareneinsatzData
    {
        public static WareneinsatzItem Get(Mandant man, int id)
        {
            // Reads a single usage row by id inside the Mandant's current transaction.
            return belnetor.RENROZO.Chargen.Wareneinsatz.WareneinsatzData.Get(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), id);
        }

        public static IEnumerable<WareneinsatzItem> GetList(Mandant man, int jobId)
        {
            // Rows are scoped by both the Mandant id and the job id, so the same job id under
            // another Mandant returns nothing here.
            return belnetor.RENROZO.Chargen.Wareneinsatz.WareneinsatzData.GetList(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, jobId);
        }

        public static void ClearWareneinsatz(Mandant man, int jobId)
        {
            belnetor.RENROZO.Chargen.Wareneinsatz.WareneinsatzData.ClearWareneinsatz(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, jobId);
        }

        public static void RemoveWareneinsatzByFreigabeStatus(Mandant man, int jobId, bool weStatus, FreigabeStatus[] freigabeStatusList)
        {
            // A null or empty status list returns before any SQL runs, so no rows are deleted at
            // all rather than all rows of the job.
            if (freigabeStatusList == null || !freigabeStatusList.Any()) return;

            var whereClause = "Mandant = @Mandant AND JobID = @JobID";
            if (weStatus)
            {
                // ISNULL maps a missing status to 0, so rows with no status are deleted whenever
                // the list contains the status with value 0.
                whereClause += " AND ISNULL(WEabaFreigabeStatus, 0) IN @FreigabeStatusList";
            }
            else
            {
                whereClause += " AND ISNULL(abaFreigabeStatus, 0) IN @FreigabeStatusList";
            }

            var sql = "DELETE FROM tAbaWareneinsatz WHERE " + whereClause;

            // The status array is passed as one parameter named in the IN clause; only the column
            // name is spliced into the SQL text, and it comes from the fixed strings above.
            var parameter = new
            {
                Mandant = man.Id,
                JobID = jobId,
                FreigabeStatusList = freigabeStatusList
            };

            man.MainDevice.Execute(sql, parameter);
        }

        public static void GetWareneinsatzJobIdInOut(out int jobIdIn, out int jobIdOut)
        {
            // Fetches a pair of job ids, one for each direction, from the shared layer.
            belnetor.RENROZO.Chargen.Wareneinsatz.WareneinsatzData.GetWareneinsatzJobIdInOut(out jobIdIn, out jobIdOut);
        }

        public static void FillChargenWareneinsatzIn(Mandant man, ref int jobId, int connId, string artikelnummer, int auspraegungId, string charge, bool mitPpsRueck, int maxAnzahlRueckmeldungen, bool mitPaletten, bool noDetails, int maxEbene, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung,
            bool isDebug)
        {
            // The key joins article, variant id and batch with "::". For example, "4711", 3 and
            // "C1" give "4711::3::C1".
            var connKey = string.Format("{0}::{1}::{2}", artikelnummer, auspraegungId, charge);
            // jobId is passed by ref, so the shared layer may replace it and the caller sees the
            // new value.
            belnetor.RENROZO.Chargen.Wareneinsatz.WareneinsatzData.FillChargenWareneinsatzIn(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, ref jobId, connId, artikelnummer, auspraegungId, charge, mitPpsRueck, maxAnzahlRueckmeldungen, mitPaletten, noDetails, connKey, 0, maxEbene, 0, 0, inOutKombiniert, useFreigabeStatusRueckmeldung, isDebug);
        }

        public static void FillChargenWareneinsatzOut(Mandant man, ref int jobId, int connId, string artikelnummer, int auspraegungId, string charge, bool mitPpsRueck, int maxAnzahlRueckmeldungen, bool mitPaletten, bool noDetails, int maxEbene, bool inOutKombiniert, bool useFreigabeStatusRueckmeldung,
            bool isDebug)
        {
            // Built exactly like the In key, so both directions of the same batch share one
            // connection key.
            var connKey = string.Format("{0}::{1}::{2}", artikelnummer, auspraegungId, charge);
            belnetor.RENROZO.Chargen.Wareneinsatz.WareneinsatzData.FillChargenWareneinsatzOut(man.MainDevice.RealConnection(), man.MainDevice.RealTransaction(), man.Id, ref jobId, connId, artikelnummer, auspraegungId, charge, mitPpsRueck, maxAnzahlRueckmeldungen, mitPaletten, noDetails, connKey, 0, maxEbene, 0, 0, inOutKombiniert, useFreigabeStatusRueckmeldung, isDebug);
        }
    }
}
