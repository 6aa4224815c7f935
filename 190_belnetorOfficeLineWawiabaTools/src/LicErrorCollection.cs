using System.Collections.Generic;
using System.Linq;

namespace belnetor.OfficeLine.Wawi.abaTools
{
    /// <summary>
    /// One message of a licence check.
    /// </summary>
    public class LicErrorItem
    {
        public LicErrorItem(int number, string description, string source)
        {
            lNumber = number;
            sDescription = description;
            sSource = source;
        }

        public int lNumber { get; }
        public string sDescription { get; }
        public string sSource { get; }
    }

    /// <summary>
    /// The messages of a licence check, indexed from 0.
    /// </summary>
    public class LicErrorCollection
    {
        private readonly List<LicErrorItem> _items = new List<LicErrorItem>();

        public int nCount => _items.Count;

        public LicErrorItem oItem(int index) => _items[index];

        /// <summary>The messages in order (For Each over the collection).</summary>
        public List<LicErrorItem>.Enumerator GetEnumerator() => _items.GetEnumerator();

        // the ByRef form for the C# callers that pass ref; its optional flag keeps Visual Basic callers on the ByVal form
        public LicErrorItem oItem(ref int index, bool byRef = true) => _items[index];

        public void Add(int number, string description, string source) => _items.Add(new LicErrorItem(number, description, source));

        public void Add(LicErrorItem item) => _items.Add(item);

        /// <summary>All descriptions, one a line.</summary>
        public string sDescription() => string.Join("\r\n", _items.Select(i => i.sDescription));
    }
}
