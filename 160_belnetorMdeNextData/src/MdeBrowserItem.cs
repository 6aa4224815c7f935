/*
 * Maps a row of abaMdeBrowser keyed by ID, holding a Caption, a Table name and a Clause string,
 * with LISTID as a non-key column.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBrowser")]
    public class MdeBrowserItem
    {
        [Key]
        public short ID { get; set; }
        public short LISTID { get; set; }
        public string? Caption { get; set; }
        public string? Table { get; set; }
        public string? Clause { get; set; }

        public MdeBrowserItem Clone()
        {
            return (MdeBrowserItem)MemberwiseClone();
        }
    }
}
