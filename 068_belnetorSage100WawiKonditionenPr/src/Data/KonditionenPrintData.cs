/*
 * Inserts one condition print row per call into tAbaPrintKonditionenVK, using an insert statement
 * generated from the shape of a blank item.
 */
using belnetor.Sage100.Integration.Data;
using belnetor.Sage100.Integration.Logging;
using belnetor.Shared.Data;
using belnetor.Sage100.Wawi.Konditionen.Print.Entities;
using Renlarex.OfficeLine.Engine;

namespace belnetor.Sage100.Wawi.Konditionen.Print.Data
{
    public static class KonditionenPrintData
    {
        /// <summary>
        /// Built once, when the class is first used.
        /// </summary>
        private static readonly string InsertStatement = belnetor.Shared.Data.SqlBuilder.GetSqlInsertString(new KonditionenPrintItem(), "tAbaPrintKonditionenVK", null, null, true);

        public static void Save(Mandant man, KonditionenPrintItem item)
        {
            man.MainDevice.Execute(InsertStatement, item);
        }
    }
}
