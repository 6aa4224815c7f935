using System.Collections.Generic;
using System.Linq;
using Renlarex.OfficeLine.Engine;
using belnetor.Shared.Data;
using belnetor.Sage100.Integration.Entities;

namespace belnetor.Sage100.Integration.Data
{
    /// <summary>
    /// The mail queue (abaMailVersand): mails are queued by the jobs and sent later by the mail job.
    /// </summary>
    public static class MailVersandData
    {
        private const string Table = "abaMailVersand";

        /// <summary>Id (column ID) and Timestamp are set by the database.</summary>
        private const string ReadonlyProperties = "Id, Timestamp";

        private const string ItemClause = "ID = @Id";

        private static readonly string SelectUnversendet = SqlBuilder.GetSqlSelectString(new MailVersandItem(), Table, "Mandant = @Mandant AND IstGesendet = 0");

        private static readonly string InsertStatement = SqlBuilder.GetSqlInsertString(new MailVersandItem(), Table, null, ReadonlyProperties) + "; SELECT SCOPE_IDENTITY();";

        private static readonly string UpdateStatement = SqlBuilder.GetSqlUpdateString(new MailVersandItem(), Table, ItemClause, ReadonlyProperties);

        /// <summary>The company's unsent mails; failed ones only when <paramref name="mitFehlgeschlagenen"/> is set.</summary>
        public static List<MailVersandItem> GetListUnversendet(Mandant man, bool mitFehlgeschlagenen)
        {
            var sql = SelectUnversendet + (mitFehlgeschlagenen ? "" : " AND IstFehlgeschlagen = 0") + " ORDER BY ID";
            return man.MainDevice.Query<MailVersandItem>(sql, new { Mandant = man.Id }).ToList();
        }

        /// <summary>A zero id means the mail is new.</summary>
        public static void Upsert(Mandant man, MailVersandItem item)
        {
            if (item.Id == 0)
                Insert(man, item);
            else
                Update(man, item);
        }

        public static void Insert(Mandant man, MailVersandItem item)
        {
            item.Id = man.MainDevice.ExecuteScalar<int>(InsertStatement, item);
        }

        public static void Update(Mandant man, MailVersandItem item)
        {
            man.MainDevice.Execute(UpdateStatement, item);
        }
    }
}
