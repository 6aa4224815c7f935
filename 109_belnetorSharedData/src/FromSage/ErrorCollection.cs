using System.Collections.Generic;

namespace belnetor.Shared.FromSage
{
    /// <summary>
    /// An error or warning independent of the ERP host (converted to and from ApplicationStateInfo items).
    /// </summary>
    public class ErrorItem
    {
        public int Number { get; set; }
        public string Desctioption { get; set; }
        public string Datail { get; set; }
        public string Source { get; set; }
        public bool IsWarning { get; set; }
    }

    public class ErrorCollection : List<ErrorItem>
    {
    }
}
