// Stand-in for Microsoft DAO's Recordset (dynaset) over a query of a Database: the rows are read when opened, the
// first one current (BOF/EOF, MoveNext). AddNew makes a new record that Update inserts into the query's table;
// Update of a read record writes its changed fields back (the row matched by the values it was read with).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

namespace DAO
{
    public class Recordset
    {
        private readonly Database _db;
        private readonly string _table;
        private readonly List<object[]> _rows = new List<object[]>();
        private readonly List<object[]> _original = new List<object[]>();
        private readonly HashSet<int> _changed = new HashSet<int>();
        private int _pos;
        private bool _open = true;

        internal List<string> Names { get; } = new List<string>();
        /// <summary>The declared column types (e.g. VARCHAR(255)), for Field.Size.</summary>
        internal List<string> Types { get; } = new List<string>();

        internal Recordset(Database db, string query)
        {
            _db = db;
            if (!Regex.IsMatch(query, @"^\s*SELECT\b", RegexOptions.IgnoreCase)) query = "SELECT * FROM [" + query + "]";
            var m = Regex.Match(query, @"\bFROM\s+\[?([A-Za-z0-9_]+)\]?", RegexOptions.IgnoreCase);
            _table = m.Success ? m.Groups[1].Value : null;
            using (var cmd = db.Connection.CreateCommand())
            {
                cmd.CommandText = JetSql.ToSqlite(query);
                using (var r = cmd.ExecuteReader())
                {
                    for (var i = 0; i < r.FieldCount; i++) Names.Add(r.GetName(i));
                    while (r.Read())
                    {
                        var row = new object[r.FieldCount];
                        r.GetValues(row);
                        _rows.Add(row);
                        _original.Add((object[])row.Clone());
                    }
                }
            }
            // the declared types of the query's table, by column name
            var declared = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            if (_table != null)
                using (var info = db.Connection.CreateCommand())
                {
                    info.CommandText = "PRAGMA table_info([" + _table + "])";
                    using (var t = info.ExecuteReader())
                        while (t.Read()) declared[t.GetString(1)] = t.IsDBNull(2) ? "" : t.GetString(2);
                }
            foreach (var n in Names) Types.Add(declared.TryGetValue(n, out var d) ? d : "");
        }

        public bool BOF => _rows.Count == 0 || _pos < 0;
        public bool EOF => _pos >= _rows.Count;
        /// <summary>
        /// RecordCount is the full number of rows as soon as the recordset opens here; for a DAO
        /// dynaset it counts only the records reached so far until MoveLast.
        /// </summary>
        public int RecordCount => _rows.Count;
        public Fields Fields => new Fields(this);

        /// <summary>
        /// MoveNext at EOF stays at EOF here, whereas DAO raises error 3021 (No current record).
        /// </summary>
        public void MoveNext() { if (_pos < _rows.Count) _pos++; _changed.Clear(); }
        public void MoveFirst() { _pos = 0; _changed.Clear(); }

        internal object GetValue(int i)
        {
            if (!_open) throw new InvalidOperationException("Operation is not supported for this type of object.");
            if (_pos < 0 || _pos >= _rows.Count) throw new InvalidOperationException("No current record.");
            var v = _rows[_pos][i];
            return v is DBNull ? null : v;
        }

        internal void SetValue(int i, object value)
        {
            GetValue(i);
            _rows[_pos][i] = value;
            _changed.Add(i);
        }

        public void AddNew()
        {
            _rows.Add(new object[Names.Count]);
            _original.Add(null);
            // The new record becomes current and stays current after Update here; in DAO, Update
            // of an added record makes the record that was current before AddNew current again.
            _pos = _rows.Count - 1;
            _changed.Clear();
        }

        /// <summary>DAO needs Edit before the fields of a read record change; here the record is already editable.</summary>
        public void Edit() { }

        public void Update(int UpdateType = 1, bool Force = false)
        {
            // Update with no changed field returns silently here, whereas DAO raises error 3020
            // when neither Edit nor AddNew came before it.
            if (_changed.Count == 0) return;
            if (_table == null) throw new InvalidOperationException("The recordset has no table to update.");
            using (var cmd = _db.Connection.CreateCommand())
            {
                var cols = _changed.OrderBy(i => i).ToList();
                foreach (var i in cols) cmd.Parameters.AddWithValue("$v" + i, _rows[_pos][i] ?? DBNull.Value);
                var original = _original[_pos];
                if (original == null)
                    cmd.CommandText = "INSERT INTO [" + _table + "] (" + string.Join(", ", cols.Select(i => "[" + Names[i] + "]")) + ") VALUES ("
                                      + string.Join(", ", cols.Select(i => "$v" + i)) + ")";
                else
                {
                    var where = new List<string>();
                    for (var i = 0; i < Names.Count; i++)
                    {
                        if (original[i] == null || original[i] is DBNull) { where.Add("[" + Names[i] + "] IS NULL"); continue; }
                        where.Add("[" + Names[i] + "] = $o" + i);
                        cmd.Parameters.AddWithValue("$o" + i, original[i]);
                    }
                    cmd.CommandText = "UPDATE [" + _table + "] SET " + string.Join(", ", cols.Select(i => "[" + Names[i] + "] = $v" + i)) + " WHERE " + string.Join(" AND ", where);
                }
                cmd.ExecuteNonQuery();
            }
            _original[_pos] = (object[])_rows[_pos].Clone();
            _changed.Clear();
        }

        public void Close() => _open = false;
    }
}
