// Stand-in for Microsoft DAO's Field: one column of the current record of a Recordset (Value read and set).
namespace DAO
{
    public class Field
    {
        private readonly Recordset _rs;
        private readonly int _index;
        internal Field(Recordset rs, int index, string name) { _rs = rs; _index = index; Name = name; }

        public string Name { get; }

        /// <summary>The declared length of a text column (VARCHAR(n)); 0 for a column without one (as DAO's Memo).</summary>
        public int Size
        {
            get
            {
                var m = System.Text.RegularExpressions.Regex.Match(_rs.Types[_index] ?? "", @"\((\d+)\)");
                return m.Success ? int.Parse(m.Groups[1].Value) : 0;
            }
        }

        public object Value
        {
            get => _rs.GetValue(_index);
            set => _rs.SetValue(_index, value);
        }
    }
}
