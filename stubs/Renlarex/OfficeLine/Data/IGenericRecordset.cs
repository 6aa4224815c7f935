// Stand-in for the Renlarex host type Renlarex.OfficeLine.Data.IGenericRecordset (and its state enum and the
// recordset GenericConnection.OpenRecordset returns): an ADO-style recordset over the rows of a query, read into memory
// when opened and positioned on the first row (BOF/EOF, MoveFirst/Next/Previous/Last, rs("Field")). Fields set through
// rs("Field") = value are written back by Update to the table named after FROM, matching the row by the values it was
// read with. It is also an IGenericReader: Read steps onto the first row, then onward.
using System;
using System.Collections.Generic;
using System.Data;
using System.Text.RegularExpressions;
using Renlarex.Core.Tools;

namespace Renlarex.OfficeLine.Data
{
    public enum GenericRecordsetState
    {
        Closed = 0,
        Open = 1,
        /// <summary>The ADO name of Open.</summary>
        adStateOpen = Open,
        /// <summary>The name 023 gives Open.</summary>
        RSTATE_OPEN = Open,
        /// <summary>The name 015 gives Open.</summary>
        GenericRecordsetOpen = Open
    }

    public interface IGenericRecordset : IGenericRecord, IDisposable
    {
        bool BOF { get; }
        bool EOF { get; }
        GenericRecordsetState State { get; }
        int RecordCount { get; }
        bool HasRows { get; }
        object this[string name] { get; set; }
        object this[int index] { get; }
        /// <summary>Whether the record set has the column <paramref name="name"/>.</summary>
        bool Contains(string name);
        /// <summary>The value of column <paramref name="name"/> of the current row.</summary>
        object GetValue(string name);
        void MoveFirst();
        void MoveNext();
        void MovePrevious();
        void MoveLast();
        void Update();
        void Close();
        void AddNew();
        void Delete();
    }

    internal sealed class GenericRecordset : IGenericRecordset, IGenericReader
    {
        private readonly GenericConnection _conn;
        private readonly string _table;
        private readonly List<object[]> _rows = new List<object[]>();
        private readonly List<object[]> _original = new List<object[]>();
        private readonly List<string> _names = new List<string>();
        private readonly Dictionary<string, int> _ordinals = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        private readonly Dictionary<string, object> _changed = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        private int _pos;
        private bool _readStarted;

        internal GenericRecordset(IDbCommand cmd) : this(null, cmd) { }

        internal GenericRecordset(GenericConnection conn, IDbCommand cmd)
        {
            _conn = conn;
            var m = Regex.Match(cmd.CommandText ?? string.Empty, @"\bFROM\s+(?:dbo\.)?\[?([A-Za-z0-9_]+)\]?", RegexOptions.IgnoreCase);
            _table = m.Success ? m.Groups[1].Value : null;
            using (var r = cmd.ExecuteReader())
            {
                for (int i = 0; i < r.FieldCount; i++)
                {
                    _names.Add(r.GetName(i));
                    if (!_ordinals.ContainsKey(r.GetName(i))) _ordinals[r.GetName(i)] = i;
                }
                while (r.Read())
                {
                    var row = new object[r.FieldCount];
                    r.GetValues(row);
                    _rows.Add(row);
                    _original.Add((object[])row.Clone());
                }
            }
            State = GenericRecordsetState.Open;
        }

        public bool BOF => _rows.Count == 0 || _pos < 0;
        public bool EOF => _pos >= _rows.Count;
        public GenericRecordsetState State { get; private set; }
        public int RecordCount => _rows.Count;
        public bool HasRows => _rows.Count > 0;

        public object this[string name]
        {
            get => Current[GetOrdinal(name)];
            set
            {
                Current[GetOrdinal(name)] = value;
                _changed[name] = value;
            }
        }

        public object this[int index] => Current[index];

        private object[] Current
        {
            get
            {
                if (State != GenericRecordsetState.Open) throw new InvalidOperationException("The recordset is closed.");
                if (_pos < 0 || _pos >= _rows.Count) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                return _rows[_pos];
            }
        }

        /// <summary>
        /// In this stub, MoveNext at EOF and MovePrevious at BOF just leave the position where it
        /// is. An ADO recordset raises an error in those cases. Every move here also drops the
        /// field changes not yet written by Update, although the new values stay in the in-memory
        /// row. ADO instead saves a pending edit automatically when the cursor leaves the record.
        /// </summary>
        public void MoveFirst() { _pos = 0; _changed.Clear(); }
        public void MoveNext() { if (_pos < _rows.Count) _pos++; _changed.Clear(); }
        public void MovePrevious() { if (_pos >= 0) _pos--; _changed.Clear(); }
        public void MoveLast() { _pos = _rows.Count - 1; _changed.Clear(); }
        public void Close() => State = GenericRecordsetState.Closed;
        public void Dispose() => Close();

        /// <summary>A new empty row at the end, made current; Update inserts it with the fields set.</summary>
        public void AddNew()
        {
            _rows.Add(new object[_names.Count]);
            _original.Add(null);
            _pos = _rows.Count - 1;
            _changed.Clear();
        }

        /// <summary>Deletes the current row from the table of the query (matched by the values it was read with).</summary>
        public void Delete()
        {
            if (_table == null || _conn == null) throw new InvalidOperationException("The recordset has no table to delete from.");
            var original = _original[_pos];
            if (original != null)
            {
                var cmd = _conn.NewCommand(null);
                var where = new List<string>();
                for (var i = 0; i < _names.Count; i++)
                {
                    if (original[i] == null || original[i] is DBNull) { where.Add(_names[i] + " IS NULL"); continue; }
                    where.Add(_names[i] + " = @p" + i);
                    GenericDevice.AddParameter(cmd, "p" + i, original[i]);
                }
                cmd.CommandText = "DELETE FROM " + _table + " WHERE " + string.Join(" AND ", where);
                cmd.ExecuteNonQuery();
            }
            // In this stub, the deleted row is removed from memory at once, so the following row
            // (or EOF) becomes current. In ADO, the deleted record stays current until the cursor
            // moves, and reading its fields raises an error.
            _rows.RemoveAt(_pos);
            _original.RemoveAt(_pos);
            _changed.Clear();
        }

        /// <summary>Writes the changed fields of the current row to the table of the query (a row made by AddNew is
        /// inserted).</summary>
        public void Update()
        {
            if (_changed.Count == 0) return;
            if (_table == null || _conn == null) throw new InvalidOperationException("The recordset has no table to update.");
            if (_original[_pos] == null)
            {
                var ins = _conn.NewCommand(null);
                var cols = new List<string>();
                var vals = new List<string>();
                var k = 0;
                foreach (var kv in _changed)
                {
                    cols.Add(kv.Key);
                    vals.Add("@p" + k);
                    GenericDevice.AddParameter(ins, "p" + k++, kv.Value);
                }
                ins.CommandText = "INSERT INTO " + _table + " (" + string.Join(", ", cols) + ") VALUES (" + string.Join(", ", vals) + ")";
                ins.ExecuteNonQuery();
                _original[_pos] = (object[])_rows[_pos].Clone();
                _changed.Clear();
                return;
            }
            var cmd = _conn.NewCommand(null);
            var set = new List<string>();
            var where = new List<string>();
            var n = 0;
            foreach (var kv in _changed)
            {
                set.Add(kv.Key + " = @p" + n);
                GenericDevice.AddParameter(cmd, "p" + n++, kv.Value);
            }
            var original = _original[_pos];
            for (var i = 0; i < _names.Count; i++)
            {
                if (original[i] == null || original[i] is DBNull) { where.Add(_names[i] + " IS NULL"); continue; }
                where.Add(_names[i] + " = @p" + n);
                GenericDevice.AddParameter(cmd, "p" + n++, original[i]);
            }
            cmd.CommandText = "UPDATE " + _table + " SET " + string.Join(", ", set) + " WHERE " + string.Join(" AND ", where);
            cmd.ExecuteNonQuery();
            _original[_pos] = (object[])_rows[_pos].Clone();
            _changed.Clear();
        }

        // IGenericRecord
        public object GetValue(string name) => this[name];
        public string GetString(string name) => ConversionHelper.ToString(this[name]);
        public short GetInt16(string name) => ConversionHelper.ToInt16(this[name]);
        public int GetInt32(string name) => ConversionHelper.ToInt32(this[name]);
        public decimal GetDecimal(string name) => ConversionHelper.ToDecimal(this[name]);
        public double GetDouble(string name) => ConversionHelper.ToDouble(this[name]);
        public DateTime GetDateTime(string name) => ConversionHelper.ToDateTime(this[name]);
        public bool GetBoolean(string name) => ConversionHelper.ToBoolean(this[name]);
        public bool GetDBBoolean(string name) => ConversionHelper.ToBoolean(this[name]);
        public DateTime? GetNullableDateTime(string name) { var v = this[name]; return ConversionHelper.IsNullValue(v) ? (DateTime?)null : ConversionHelper.ToDateTime(v); }
        public decimal? GetNullableDecimal(string name) { var v = this[name]; return ConversionHelper.IsNullValue(v) ? (decimal?)null : ConversionHelper.ToDecimal(v); }
        public long GetInt64(string name) => ConversionHelper.ToInt64(this[name]);
        public int? GetNullableInt32(string name) { var v = this[name]; return ConversionHelper.IsNullValue(v) ? (int?)null : ConversionHelper.ToInt32(v); }
        public bool? GetNullableDBBoolean(string name) { var v = this[name]; return ConversionHelper.IsNullValue(v) ? (bool?)null : ConversionHelper.ToBoolean(v); }
        public bool IsDBNull(string name) => ConversionHelper.IsNullValue(this[name]);
        public bool Contains(string name) => _ordinals.ContainsKey(name);

        // IGenericReader
        public bool Read()
        {
            if (_readStarted) MoveNext();
            _readStarted = true;
            return !EOF;
        }
        public int GetOrdinal(string name)
        {
            if (_ordinals.TryGetValue(name, out var i)) return i;
            throw new IndexOutOfRangeException(name);
        }
        public int FieldCount => _names.Count;
        public int Depth => 0;
        public bool IsClosed => State == GenericRecordsetState.Closed;
        public int RecordsAffected => -1;
        public bool NextResult() => false;
        public DataTable GetSchemaTable() => throw new NotSupportedException();
        public string GetName(int i) => _names[i];
        public object GetValue(int i) => Current[i];
        public int GetValues(object[] values) { var c = Current; Array.Copy(c, values, Math.Min(values.Length, c.Length)); return Math.Min(values.Length, c.Length); }
        public bool IsDBNull(int i) => Current[i] == null || Current[i] is DBNull;
        public string GetDataTypeName(int i) => GetFieldType(i).Name;
        public Type GetFieldType(int i) => _rows.Count > 0 && _rows[0][i] != null ? _rows[0][i].GetType() : typeof(object);
        public bool GetBoolean(int i) => ConversionHelper.ToBoolean(Current[i]);
        public byte GetByte(int i) => ConversionHelper.ToByte(Current[i]);
        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length) => throw new NotSupportedException();
        public char GetChar(int i) => Convert.ToChar(Current[i]);
        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length) => throw new NotSupportedException();
        public IDataReader GetData(int i) => throw new NotSupportedException();
        public DateTime GetDateTime(int i) => ConversionHelper.ToDateTime(Current[i]);
        public decimal GetDecimal(int i) => ConversionHelper.ToDecimal(Current[i]);
        public double GetDouble(int i) => ConversionHelper.ToDouble(Current[i]);
        public float GetFloat(int i) => ConversionHelper.ToSingle(Current[i]);
        public Guid GetGuid(int i) => (Guid)Current[i];
        public short GetInt16(int i) => ConversionHelper.ToInt16(Current[i]);
        public int GetInt32(int i) => ConversionHelper.ToInt32(Current[i]);
        public long GetInt64(int i) => ConversionHelper.ToInt64(Current[i]);
        public string GetString(int i) => ConversionHelper.ToString(Current[i]);
    }
}
