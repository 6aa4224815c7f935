/*
 * Writes weighing data into the database of a client (Mandant). Statistics records and lists of
 * weighing records are stamped with the client's Id and inserted one row per object, through the
 * client's main device.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Shared.Data;
using Renlarex.OfficeLine.Engine;
using System.Collections.Generic;

namespace belnetor.Sage100.Wawi.Waage
{
    public static class VerpackVData
    {
        #region Consts

        /// <summary>
        /// The INSERT statements are built once, when the class is first used, from a sample
        /// instance and the target table name.
        /// </summary>
        private static string _insertStatistic = SqlBuilder.GetSqlInsertString(new Statistik(), "dalnoViaVerpackVStatistic");
        private static string _insertOrder = SqlBuilder.GetSqlInsertString(new OrderIn(), "dalnoViaVerpackVOrder");

        #endregion

        #region Methoden

        /// <summary>
        /// Insert Daten
        /// </summary>
        public static void Insert(Mandant man, Statistik stat)
        {
            stat.Mandant = man.Id;
            GenericDeviceDapper.Execute(man.MainDevice, _insertStatistic, stat);
        }

        /// <summary>
        /// Insert Daten
        /// </summary>
        public static void Insert(Mandant man, List<OrderIn> orders)
        {
            foreach (OrderIn item in orders)
                item.Mandant = man.Id;

            // Each order is inserted with its own Execute call, in list order; an empty list
            // inserts nothing.
            orders.ForEach(o => GenericDeviceDapper.Execute(man.MainDevice, _insertOrder, o));
        }
        #endregion
    }
}
