/*
 * Each method runs on the caller's connection and transaction, so inserts and updates commit or
 * roll back together with the caller's other work. Create draws the unit numbers that the other
 * methods later use as keys, together with the Mandant. Close and Open only touch the two closing
 * columns. That lets a unit go back and forth between closed and open any number of times.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using belnetor.Shared.Data;
using Dapper;

namespace belnetor.Sage100.Wawi.RENROZO
{
    /// <summary>
    /// abaTransporteinheiten: new empty units numbered by the counter "abaTransporteinheiten"
    /// (the pallet counter procedure), read by number, closed (GeschlossenDatum set) and opened again.
    /// </summary>
    public static class TransporteinheitData
    {
        /// <summary>
        /// Yields one number per unit in draw order, for example anzahl 3 gives three counter
        /// draws, three rows and a list of three numbers. An anzahl of 0 or less gives an empty
        /// list and draws nothing. From the template only Mandant, ZielLagerplatzID, Kennzeichen
        /// and Fahrer are used, and ErstelltDatum is always the current local time.
        /// </summary>
        public static List<string> Create(IDbConnection conn, IDbTransaction trans, TransporteinheitItem template, short anzahl)
        {
            var result = new List<string>();
            for (int i = 0; i < anzahl; i++)
            {
                // The counter is asked for one number per pass, and that number, as a string,
                // becomes the unit's key.
                string nummer = DapperIntegration.GetTan(conn, template.Mandant, "dbo.abaGetPalettenTan", "abaTransporteinheiten", 1, trans).ToString();
                conn.Execute("insert into abaTransporteinheiten (Mandant, Transporteinheit, ZielLagerplatzID, Kennzeichen, Fahrer, ErstelltDatum) "
                    + "values (@Mandant, @Transporteinheit, @ZielLagerplatzID, @Kennzeichen, @Fahrer, @ErstelltDatum)",
                    new { template.Mandant, Transporteinheit = nummer, template.ZielLagerplatzID, template.Kennzeichen, template.Fahrer, ErstelltDatum = DateTime.Now }, trans);
                result.Add(nummer);
            }
            return result;
        }

        /// <summary>
        /// Null when the Mandant has no unit of that number; select * is mapped to
        /// TransporteinheitItem by column name.
        /// </summary>
        public static TransporteinheitItem Get(IDbConnection conn, IDbTransaction trans, short manId, string transporteinheit)
            => conn.QueryFirstOrDefault<TransporteinheitItem>("select * from abaTransporteinheiten where Mandant = @manId and Transporteinheit = @transporteinheit", new { manId, transporteinheit }, trans);

        /// <summary>
        /// One update per item; an item matching no row changes nothing and raises no error.
        /// </summary>
        public static void Close(IDbConnection conn, IDbTransaction trans, List<TransporteinheitItem> items)
        {
            foreach (var item in items)
                conn.Execute("update abaTransporteinheiten set GeschlossenDatum = @Datum, GeschlossenGeraet = @Geraet where Mandant = @Mandant and Transporteinheit = @Transporteinheit",
                    new { Datum = DateTime.Now, Geraet = Environment.MachineName, item.Mandant, item.Transporteinheit }, trans);
        }

        /// <summary>
        /// ExportiertDatum is left as it is, so a unit opened again still shows an earlier export.
        /// </summary>
        public static void Open(IDbConnection conn, IDbTransaction trans, List<TransporteinheitItem> items)
        {
            foreach (var item in items)
                conn.Execute("update abaTransporteinheiten set GeschlossenDatum = null, GeschlossenGeraet = null where Mandant = @Mandant and Transporteinheit = @Transporteinheit",
                    new { item.Mandant, item.Transporteinheit }, trans);
        }
    }
}
