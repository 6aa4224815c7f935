// Stand-in for Microsoft DAO's Fields: the columns of a Recordset by name or position.
using System;
using System.Runtime.InteropServices;

namespace DAO
{
    public class Fields : System.Collections.IEnumerable
    {
        private readonly Recordset _rs;
        internal Fields(Recordset rs) { _rs = rs; }

        public int Count => _rs.Names.Count;

        /// <summary>The columns in order (For Each over a recordset's fields).</summary>
        public System.Collections.IEnumerator GetEnumerator()
        {
            for (var i = 0; i < Count; i++) yield return new Field(_rs, i, _rs.Names[i]);
        }

        public Field this[object item]
        {
            get
            {
                int i;
                if (item is string s)
                {
                    i = _rs.Names.FindIndex(n => string.Equals(n, s, StringComparison.OrdinalIgnoreCase));
                    if (i < 0) throw new COMException("Item not found in this collection.", 3265);
                }
                else i = Convert.ToInt32(item);
                return new Field(_rs, i, _rs.Names[i]);
            }
        }
    }
}
