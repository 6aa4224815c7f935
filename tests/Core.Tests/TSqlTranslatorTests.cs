/*
 * Tests for a translator that rewrites T-SQL into SQLite syntax, and for TSqlConnection, which
 * runs T-SQL through it with Dapper. The Theory pins exact output strings, including the double
 * spaces left where hints were removed, so any change to rewriting order or spacing shows up here.
 * The two Facts run DDL, DML, control flow and procedures on a fresh connection.
 */
using System.Data;
using System.Linq;
using Dapper;
using SqlServerStandIn;
using Xunit;

namespace Core.Tests
{
    public class TSqlTranslatorTests
    {
        [Theory]
        [InlineData("select * from dbo.T with (readuncommitted) where a = 1", "select * from T  where a = 1")]
        [InlineData("select * from [dbo].[T] t WITH (NOLOCK, ROWLOCK) join U u (nolock) on 1=1", "select * from [T] t  join U u  on 1=1")]
        [InlineData("select top 1 a from T order by a", "SELECT a AS [a] from T order by a LIMIT 1")]
        [InlineData("select isnull((select top (2) a from T where b = 'top 5'), 0)", "select IFNULL((SELECT a AS [a] from T where b = 'top 5' LIMIT 2), 0) COLLATE NOCASE")]
        [InlineData("select top 5 case when a = 1 then 2 else 3 end from T", "SELECT case when a = 1 then 2 else 3 end from T LIMIT 5")]
        [InlineData("insert into T (a) values (1); select SCOPE_IDENTITY()", "insert into T (a) values (1); select last_insert_rowid()")]
        [InlineData("select a + '::' + b, N'x' -- comment", "select a || '::' || b, 'x' ")]
        [InlineData("select DATEADD(day, 3, d), @@ROWCOUNT", "select DATEADD('day', 3, d), changes()")]
        [InlineData("select a from T order by a OFFSET 10 ROWS FETCH NEXT 5 ROWS ONLY", "select a AS [a] from T order by a LIMIT 5 OFFSET 10")]
        [InlineData("select CONVERT(varchar(10), d, 104)", "select TSQL_CONVERT('varchar(10)', d, 104)")]
        [InlineData("select 'dbo.x with (nolock)'", "select 'dbo.x with (nolock)'")]
        [InlineData("select 1 from T where d = '2026-12-24' or e = '2026-12-24T08:30'", "select 1 from T where d = '2026-12-24 00:00:00' or e = '2026-12-24 08:30:00'")]
        [InlineData("update T set T.a = null from T inner join U on T.Id = U.Id where U.y = 5", "UPDATE T AS T SET a = null WHERE rowid IN (SELECT T.rowid FROM  T inner join U on T.Id = U.Id  WHERE U.y = 5)")]
        public void Translate(string tsql, string sqlite) => Assert.Equal(sqlite, TSqlTranslator.Translate(tsql));

        [Fact]
        public void CreateTable_IdentityCaseInsensitiveTextAndRowVersion()
        {
            using (var c = new TSqlConnection())
            {
                c.Open();
                // Clauses that only SQL Server has, such as IDENTITY, nvarchar(max), timestamp and
                // ON [PRIMARY], must be accepted.
                c.Execute("CREATE TABLE T (ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, Name nvarchar(max) NOT NULL, Datum datetime, Menge decimal(19,6), Aktiv bit, [Timestamp] timestamp NOT NULL) ON [PRIMARY]");
                var id = c.ExecuteScalar<int>("insert into T (Name, Datum, Menge, Aktiv) values (@name, @d, @m, @a); select SCOPE_IDENTITY()",
                                              new { name = "Abc", d = new System.DateTime(2026, 3, 1), m = 1.5m, a = true });
                // @NAME binds to the property name, and 'ABC' finds the stored 'Abc', so both
                // parameter names and text comparison are case-insensitive.
                var row = c.QueryFirst("select ID, Datum, Menge, Aktiv, [Timestamp] from T where Name = @NAME", new { name = "ABC" });
                Assert.Equal(1, id);
                Assert.Equal(new System.DateTime(2026, 3, 1), row.Datum);
                Assert.Equal(1.5m, row.Menge);
                Assert.Equal(true, row.Aktiv);
                // The timestamp column reads as 8 bytes and matches @@DBTS after the only insert.
                Assert.Equal(8, ((byte[])row.Timestamp).Length);
                Assert.Equal(c.ExecuteScalar<long>("select convert(bigint, @@DBTS)"), c.ExecuteScalar<long>("select convert(bigint, [Timestamp]) from T"));
            }
        }

        [Fact]
        public void ControlFlowProceduresAndKeyViolation()
        {
            using (var c = new TSqlConnection())
            {
                c.Open();
                c.Execute("CREATE TABLE K (A int NOT NULL, B varchar(10) NULL, PRIMARY KEY (A))");
                // On the first run with A=1, @@ROWCOUNT is 0 after the update, so x is inserted;
                // the second run updates it to y, leaving one row for A=1.
                const string upsert = "update K set B = @B where A = @A; if (@@ROWCOUNT = 0) begin insert into K (A, B) values (@A, @B) end";
                c.Execute(upsert, new { A = 1, B = "x" });
                c.Execute(upsert, new { A = 1, B = "y" });
                c.Execute("if not exists(select 1 from K where A = @A) begin insert into K (A, B) values (@A, 'n') end else begin update K set B = 'e' where A = @A end", new { A = 2 });
                Assert.Equal(new[] { "y", "n" }, c.Query<string>("select B from K order by A").ToArray());

                c.Execute("-- next key\nCREATE PROCEDURE dbo.pNext @A int, @Step int = 10 AS BEGIN select @A + @Step as N END");
                // The default @Step=10 applies when only A=5 is passed (15), while EXEC with named
                // arguments overrides it (7).
                Assert.Equal(15, c.ExecuteScalar<int>("pNext", new { A = 5 }, commandType: CommandType.StoredProcedure));
                Assert.Equal(7, c.ExecuteScalar<int>("exec pNext @A = 5, @Step = 2"));

                var ex = Assert.Throws<TSqlException>(() => c.Execute("insert into K (A) values (1)"));
                // The constraint name in the message comes from the table name, giving PK_K.
                Assert.StartsWith("Violation of PRIMARY KEY constraint 'PK_K'", ex.Message);
            }
        }
    }
}
