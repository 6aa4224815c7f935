// Stand-in for the Renlarex host: the schema information of the company database (GenericDevice.SchemaInfoProvider):
// the columns of a table with their types and declared sizes, read from the SQLite file.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text.RegularExpressions;

namespace Renlarex.OfficeLine.Data
{
    public class SchemaInfoProvider
    {
        private readonly GenericConnection _conn;

        public SchemaInfoProvider(GenericConnection conn) { _conn = conn; }

        public TableInfo GetTableInfo(string table)
        {
            var info = new TableInfo { Name = table };
            using (var cmd = _conn.Connection.CreateCommand())
            {
                cmd.Transaction = (System.Data.Common.DbTransaction)_conn.Transaction;
                cmd.CommandText = "SELECT name, type FROM pragma_table_info(@t) ORDER BY cid";
                var p = cmd.CreateParameter(); p.ParameterName = "@t"; p.Value = table; cmd.Parameters.Add(p);
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        var declared = Convert.ToString(r.GetValue(1)) ?? string.Empty;
                        var size = Regex.Match(declared, @"\((\d+)");
                        info.Columns.Add(new ColumnInfo { Name = r.GetString(0), DataType = TypeOf(declared), Size = size.Success ? int.Parse(size.Groups[1].Value) : 0 });
                    }
            }
            return info;
        }

        /// <summary>The declared size of a (character) column; 0 when the column has none or is unknown.</summary>
        public int TryGetDefinedColumnSize(string table, string column)
            => GetTableInfo(table).Columns.FirstOrDefault(c => string.Equals(c.Name, column, StringComparison.OrdinalIgnoreCase))?.Size ?? 0;

        private static Type TypeOf(string declared)
        {
            var t = declared.ToLowerInvariant();
            if (t.Contains("char") || t.Contains("text")) return typeof(string);
            if (t.StartsWith("smallint")) return typeof(short);
            if (t.StartsWith("bigint")) return typeof(long);
            if (t.StartsWith("int") || t.StartsWith("tinyint")) return typeof(int);
            if (t.Contains("date") || t.Contains("time")) return typeof(DateTime);
            if (t.Contains("decimal") || t.Contains("numeric") || t.Contains("money")) return typeof(decimal);
            if (t.Contains("float") || t.Contains("real")) return typeof(double);
            if (t.Contains("bit")) return typeof(bool);
            return typeof(object);
        }

        public class TableInfo
        {
            public string Name { get; set; }
            public ColumnInfoCollection Columns { get; } = new ColumnInfoCollection();
        }

        public class ColumnInfo
        {
            public string Name { get; set; }
            public Type DataType { get; set; }
            public int Size { get; set; }
        }

        public class ColumnInfoCollection : System.Collections.ObjectModel.KeyedCollection<string, ColumnInfo>
        {
            public ColumnInfoCollection() : base(StringComparer.OrdinalIgnoreCase) { }
            protected override string GetKeyForItem(ColumnInfo item) => item.Name;
        }
    }
}
