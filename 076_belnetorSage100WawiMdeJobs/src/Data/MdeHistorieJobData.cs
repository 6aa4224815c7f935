/*
 * Selects the keys of MDE Belege and Rueckmeldung records old enough to move into history. Each
 * query is built as SQL text and run on the Mandant's main device, with the Mandant id and the day
 * count passed as parameters.
 */
using belnetor.Mde;
using belnetor.Sage100.Integration.Data;
using Renlarex.OfficeLine.Engine;
using System;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace belnetor.Sage100.Wawi.Mde.Jobs.Data
{
    public static class MdeHistorieJobData
    {
        public static IEnumerable<MdeBelegKey> GetBelege2Historie(Mandant man,
            short days, bool inlcudeSollbelege,
            string tableView,
            int selectTopData,
            bool checkIstVerarbeitet)
        {
            if (days <= 0) days = 90;
            if (string.IsNullOrWhiteSpace(tableView)) tableView = "abaMdeBelege";
            // The table or view name is pasted into the SQL text, so it is limited to word
            // characters, dots and brackets: "dbo.[abaMdeBelege]" passes, while a name with a
            // space or semicolon throws.
            if (!Regex.IsMatch(tableView, @"^[\w\.\[\]]+$"))
                throw new ArgumentException("Invalid table or view name: '" + tableView + "'");

            var sql = "select distinct " + (selectTopData > 0 ? string.Format("top {0}", selectTopData) : "") + " m.SessionID, m.MachineID, m.MdeBelID";
            // With days 90, only Belege dated at least 90 days before now qualify.
            sql += " FROM " + tableView + " m WHERE m.Mandant = @mandant and m.Belegdatum <= DateAdd(Day, @days * -1, GetDate()) ";

            if (checkIstVerarbeitet) 
                sql = sql + " and m.IstVerarbeitet = -1";

            if (!inlcudeSollbelege)
                sql = sql + " and m.IstSollbeleg = 0";

            sql += " ORDER BY m.MdeBelID";
            return man.MainDevice.Query<MdeBelegKey>(sql, new { mandant = man.Id, days = days });
        }

        public static IEnumerable<MdeRueckmeldungKey> GetZeiten2Historie(Mandant man,
           short days, int selectTopData)
        {
            if (days <= 0) days = 90;

            var sql = "select distinct " + (selectTopData > 0 ? string.Format("top {0}", selectTopData) : "") + " m.MdeRueckMeldungID, m.MachineID, m.ReferenzBelID, m.ReferenzBelPosID";
            // Only records with a positive FARueckMeldungID qualify, with NULL counting as 0.
            // There is no ORDER BY, so with a top cap the database picks which rows come back.
            sql += " FROM abaMdeRueckmeldungen m WHERE m.Mandant = @mandant and isnull(m.FARueckMeldungID, 0) > 0 and m.DatumZeitEnde <= DateAdd(Day, @days * -1, GetDate()) ";
            return man.MainDevice.Query<MdeRueckmeldungKey>(sql, new { mandant = man.Id, days = days });
        }
    }
}
