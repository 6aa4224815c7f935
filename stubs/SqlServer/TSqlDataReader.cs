// Stand-in for Microsoft SQL Server: a data reader over SQLite that hands out values in the CLR types
// SQL Server would (int, smallint, bit, decimal, datetime, uniqueidentifier …), taken from the declared column type.
using System;
using System.Collections;
using System.Data.Common;
using System.Globalization;

namespace SqlServerStandIn
{
    public sealed class TSqlDataReader : DbDataReader
    {
        private readonly DbDataReader _inner;
        private Type[] _types;

        public TSqlDataReader(DbDataReader inner) { _inner = inner; }

        public static Type TypeOfDeclared(string declared)
        {
            var d = (declared ?? "").ToUpperInvariant();
            int p = d.IndexOf('(');
            if (p >= 0) d = d.Substring(0, p);
            d = d.Trim();
            switch (d)
            {
                case "BIT": return typeof(bool);
                case "TINYINT": return typeof(byte);
                case "SMALLINT": return typeof(short);
                case "BIGINT": return typeof(long);
                case "INT":
                case "INTEGER": return typeof(int);
                case "DECIMAL":
                case "NUMERIC":
                case "MONEY":
                case "SMALLMONEY": return typeof(decimal);
                // SQL Server's real becomes double here, whereas SqlClient hands it out as float
                // (Single).
                case "FLOAT":
                case "REAL":
                case "DOUBLE": return typeof(double);
                case "UNIQUEIDENTIFIER": return typeof(Guid);
                case "BLOB":
                case "IMAGE":
                case "BINARY":
                case "VARBINARY":
                case "ROWVERSION":
                case "TIMESTAMP": return typeof(byte[]);
            }
            // time and datetimeoffset (whose name contains DATE) both come out as DateTime here,
            // whereas SqlClient gives TimeSpan and DateTimeOffset.
            if (d.Contains("DATE") || d == "TIME") return typeof(DateTime);
            return typeof(string);
        }

        public static object ConvertTo(object value, Type type)
        {
            if (value == null || value is DBNull) return DBNull.Value;
            if (value.GetType() == type) return value;
            var ci = CultureInfo.InvariantCulture;
            if (type == typeof(DateTime))
            {
                if (value is string s) return DateTime.Parse(s, ci, DateTimeStyles.AllowWhiteSpaces);
                // a number in a datetime column counts days from 1900-01-01 (OLE dates count from 1899-12-30)
                if (value is double dbl) return DateTime.FromOADate(dbl + 2);
                if (value is long l) return DateTime.FromOADate(l + 2);
            }
            if (type == typeof(Guid))
            {
                if (value is string s) return Guid.Parse(s);
                if (value is byte[] b) return new Guid(b);
            }
            if (type == typeof(bool))
                return value is string bs ? (bs == "1" || bs.Equals("true", StringComparison.OrdinalIgnoreCase)) : Convert.ToInt64(value, ci) != 0;
            if (type == typeof(string))
            {
                if (value is byte[]) return value;
                return Convert.ToString(value, ci);
            }
            if (type == typeof(byte[])) return value;
            if (type == typeof(int))
            {
                var l = Convert.ToInt64(value, ci);
                return l >= int.MinValue && l <= int.MaxValue ? (object)(int)l : l;
            }
            try { return Convert.ChangeType(value, type, ci); }
            catch (FormatException) { return value; }
        }

        private Type[] Types
        {
            get
            {
                if (_types == null)
                {
                    _types = new Type[_inner.FieldCount];
                    for (int i = 0; i < _types.Length; i++)
                        _types[i] = TypeOfDeclared(_inner.GetDataTypeName(i));
                }
                return _types;
            }
        }

        public override object GetValue(int ordinal) => ConvertTo(_inner.GetValue(ordinal), Types[ordinal]);
        public override Type GetFieldType(int ordinal) => Types[ordinal];
        public override string GetDataTypeName(int ordinal) => _inner.GetDataTypeName(ordinal);
        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, FieldCount);
            for (int i = 0; i < n; i++) values[i] = GetValue(i);
            return n;
        }

        public override bool GetBoolean(int ordinal) => Convert.ToBoolean(GetValue(ordinal));
        public override byte GetByte(int ordinal) => Convert.ToByte(GetValue(ordinal));
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) => _inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
        /// <summary>
        /// SqlClient's GetChar throws NotSupportedException, but this one returns the first
        /// character of the string and fails when the string is empty.
        /// </summary>
        public override char GetChar(int ordinal) => GetString(ordinal)[0];
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) => _inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
        public override DateTime GetDateTime(int ordinal) => (DateTime)ConvertTo(_inner.GetValue(ordinal), typeof(DateTime));
        /// <summary>
        /// SqlClient's typed getters throw InvalidCastException when the column holds another type,
        /// but these convert the stored value, so GetInt32 on a bigint or text column succeeds
        /// whenever the value fits.
        /// </summary>
        public override decimal GetDecimal(int ordinal) => Convert.ToDecimal(_inner.GetValue(ordinal), CultureInfo.InvariantCulture);
        public override double GetDouble(int ordinal) => Convert.ToDouble(_inner.GetValue(ordinal), CultureInfo.InvariantCulture);
        public override float GetFloat(int ordinal) => Convert.ToSingle(_inner.GetValue(ordinal), CultureInfo.InvariantCulture);
        public override Guid GetGuid(int ordinal) => (Guid)ConvertTo(_inner.GetValue(ordinal), typeof(Guid));
        public override short GetInt16(int ordinal) => Convert.ToInt16(_inner.GetValue(ordinal), CultureInfo.InvariantCulture);
        public override int GetInt32(int ordinal) => Convert.ToInt32(_inner.GetValue(ordinal), CultureInfo.InvariantCulture);
        public override long GetInt64(int ordinal) => Convert.ToInt64(_inner.GetValue(ordinal), CultureInfo.InvariantCulture);
        /// <summary>
        /// A NULL gives an empty string here, whereas SqlClient throws SqlNullValueException.
        /// </summary>
        public override string GetString(int ordinal) => Convert.ToString(_inner.GetValue(ordinal), CultureInfo.InvariantCulture);
        public override string GetName(int ordinal) => _inner.GetName(ordinal);
        public override int GetOrdinal(string name) => _inner.GetOrdinal(name);
        public override bool IsDBNull(int ordinal) => _inner.IsDBNull(ordinal);
        public override int FieldCount => _inner.FieldCount;
        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));
        public override int RecordsAffected => _inner.RecordsAffected;
        public override bool HasRows => _inner.HasRows;
        public override bool IsClosed => _inner.IsClosed;
        public override int Depth => _inner.Depth;
        public override bool NextResult() { _types = null; return _inner.NextResult(); }
        public override bool Read() => _inner.Read();
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        public override void Close() => _inner.Close();
        protected override void Dispose(bool disposing) { if (disposing) _inner.Dispose(); base.Dispose(disposing); }
    }
}
