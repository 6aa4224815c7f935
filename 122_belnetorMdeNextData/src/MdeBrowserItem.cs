/*
 * Holds a row of abaMdeBrowser keyed by ID alone, with LISTID, Caption, Table and Clause.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBrowser")]
    public class MdeBrowserItem
    {
        [Key]
        public short ID { get; set; }
        public short LISTID { get; set; }
        public string Caption { get; set; }
        public string Table { get; set; }
        public string Clause { get; set; }

        public MdeBrowserItem Clone() => (MdeBrowserItem)MemberwiseClone();
    }
}
