// Stand-in for Microsoft DAO's Field: one column of the current record of a Recordset (Value read and set).
namespace DAO
{
    public class Field
    {
        private readonly Recordset _rs;
        private readonly int _index;
        internal Field(Recordset rs, int index, string name) { _rs = rs; _index = index; Name = name; }

        public string Name { get; }

        public object Value
        {
            get => _rs.GetValue(_index);
            set => _rs.SetValue(_index, value);
        }
    }
}
