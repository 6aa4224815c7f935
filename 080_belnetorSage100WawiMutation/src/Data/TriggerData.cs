/*
 * Both methods run one SQL batch against a table's triggers whose names contain "abaMut". The
 * batch first checks that any exist, then builds a single ALTER TABLE ... DISABLE TRIGGER or DROP
 * TRIGGER command listing all of them. It runs that command with EXEC, inside the connection and
 * transaction the caller passes.
 */
using belnetor.Sage100.Integration.Data;
using Dapper;
using Renlarex.OfficeLine.Data;
using System.Data;
using System.Linq;

namespace belnetor.Sage100.Wawi.Mutation.Data
{
    public static class TriggerData
    {
        public static void DeactivateTrigger(IDbConnection conn, IDbTransaction tran, MutTabelleItem tabelleItem)
        {
            string sql = @"IF EXISTS (SELECT 1 FROM sys.objects t inner join sys.objects o on o.object_id = t.parent_object_id";
            // The IF EXISTS guard makes the call do nothing when the table has no matching
            // trigger.
            sql += " where t.type = 'TR' AND o.name = @TableName AND t.name like '%abaMut%')";
            sql += @" BEGIN DECLARE @Command varchar(max)";
            // FOR XML PATH joins the names as ", A, B", and STUFF cuts the first character. This
            // gives "Alter Table X DISABLE TRIGGER A, B".
            sql += @" SELECT @Command = 'Alter Table '+ @TableName + ' DISABLE TRIGGER' + STUFF((SELECT ', ' + t.name from sys.objects t inner join sys.objects o on o.object_id = t.parent_object_id";
            sql += @" where t.type = 'TR' AND o.name = @TableName	AND t.name like '%abaMut%' FOR XML PATH ('')), 1, 1, '') ";
            sql += @" FROM sys.objects tr inner join sys.objects tbl on tbl.object_id = tr.parent_object_id";
            // Grouping by the table name yields a single row, so @Command is assigned once.
            sql += @" where tbl.name = @TableName group by tbl.name";
            sql += @" EXEC (@Command)";
            sql += @" END";

            conn.Execute(sql, new { TableName = tabelleItem.Tabelle }, tran);
        }

        public static void DeleteTrigger(IDbConnection conn, IDbTransaction tran, MutTabelleItem tabelleItem)
        {
            string sql = @"IF EXISTS (SELECT 1 FROM sys.objects t inner join sys.objects o on o.object_id = t.parent_object_id";
            sql += " where t.type = 'TR' AND o.name = @TableName AND t.name like '%abaMut%')";
            sql += @" BEGIN DECLARE @Command varchar(max)";
            // Dropping every matching trigger in one statement gives, for example, " DROP TRIGGER
            // A, B".
            sql += @" SELECT @Command = ' DROP TRIGGER ' + STUFF((SELECT ', ' + t.name from sys.objects t inner join sys.objects o on o.object_id = t.parent_object_id";
            sql += @" where t.type = 'TR' AND o.name = @TableName	AND t.name like '%abaMut%' FOR XML PATH ('')), 1, 1, '') ";
            sql += @" FROM sys.objects tr inner join sys.objects tbl on tbl.object_id = tr.parent_object_id";
            sql += @" where tbl.name = @TableName group by tbl.name";
            sql += @" EXEC (@Command)";
            sql += @" END";

            conn.Execute(sql, new { TableName = tabelleItem.Tabelle }, tran);
        }
    }
}
