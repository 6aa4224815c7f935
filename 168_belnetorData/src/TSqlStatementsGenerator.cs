/*
 * Builds the insert, update and select statement text for type T. The table name comes from its
 * table attribute and the columns from the base class property lists. Each statement is cached per
 * connection and operation, so after the first call the stored text is returned and no attributes
 * or properties are read. Parameter names match property names with an @ prefix, so a parameter
 * object with the same property names fills them.
 */
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Data
{
    public class TSqlStatementsGenerator : SqlBuilderBase
    {
        public string GetSqlInsertString<T>(IDbConnection conn, IDbTransaction trans) where T : new()
        {
            // Check if the stmt has already been generated
            string stmt = GetCachedStatement<T>(conn, SqlBuilderBase.OperationInsert);
            if (stmt != null)
                return stmt;

            // attribute table
            SqlTableInstructionAttribute table_def = GetTableInstructionAttribute(typeof(T));

            // columns
            List<string> properties = Properties<T>(conn, trans);
            // For properties Id and Name on table X this gives "insert into X ([Id], [Name])
            // values (@Id, @Name)"; the table name is inserted as given, without brackets.
            string columns_insert = string.Join(", ", properties.Select(f => "[" + f + "]").ToArray());
            string columns_values = string.Join(", ", properties.Select(f => "@" + f).ToArray());
            string statement = $"insert into {table_def.TableName} ({columns_insert}) values ({columns_values})";

            // remeber prepare statement
            SetCachedStatement<T>(conn, SqlBuilderBase.OperationInsert, statement);

            return statement;
        }

        public string GetSqlUpdateString<T>(IDbConnection conn, IDbTransaction trans) where T : new()
        {
            // Check if the stmt has already been generated
            string stmt = GetCachedStatement<T>(conn, SqlBuilderBase.OperationUpdate);
            if (stmt != null)
                return stmt;

            // attribute table
            SqlTableInstructionAttribute table_def = GetTableInstructionAttribute(typeof(T));

            // columns
            List<string> properties = Properties<T>(conn, trans);
            List<string> keyProps = PrimaryKeyPropertis<T>();

            // Key columns are left out of the set list and used only in the where clause. With key
            // Id and properties Id, Name this gives "update X set [Name] = @Name where [Id] =
            // @Id".
            string columns_update = string.Join(", ", properties.Where(_ => !keyProps.Any(p => p == _)).Select(f => "[" + f + "] = @" + f).ToArray());
            string columns_where = string.Join(" and ", keyProps.Select(f => "[" + f + "] = @" + f).ToArray());
            string statement = $"update {table_def.TableName} set {columns_update} where {columns_where}";

            // remeber prepare statement
            SetCachedStatement<T>(conn, SqlBuilderBase.OperationUpdate, statement);

            return statement;
        }

        public string GetSqlSelectString<T>(IDbConnection conn, IDbTransaction trans) where T : new()
        {
            // Check if the stmt has already been generated
            string stmt = GetCachedStatement<T>(conn, SqlBuilderBase.OperationSelect);
            if (stmt != null)
                return stmt;

            // attribute table
            SqlTableInstructionAttribute table_def = GetTableInstructionAttribute(typeof(T));

            // The readuncommitted hint reads without shared locks and can return uncommitted rows;
            // with no column list, every column comes back.
            string statement = $"select * from {table_def.TableName} with (readuncommitted)";

            // remeber prepare statement
            SetCachedStatement<T>(conn, SqlBuilderBase.OperationSelect, statement);

            return statement;
        }
    }
}
