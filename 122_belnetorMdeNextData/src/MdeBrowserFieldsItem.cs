/*
 * Maps a row of abaMdeBrowserFields keyed by ID and INDEX, with Caption, FieldName and optional
 * ColumnWidth, Alignment, HotValid and Datatype.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeBrowserFields")]
    public class MdeBrowserFieldsItem
    {
        [Key]
        public short ID { get; set; }
        /// <summary>
        /// LISTID is not marked Key, unlike ID and INDEX.
        /// </summary>
        public short LISTID { get; set; }
        [Key]
        public short INDEX { get; set; }
        public string Caption { get; set; }
        public string FieldName { get; set; }
        public int? ColumnWidth { get; set; }
        public int? Alignment { get; set; }
        public int? HotValid { get; set; }
        public short? Datatype { get; set; }

        public MdeBrowserFieldsItem Clone() => (MdeBrowserFieldsItem)MemberwiseClone();
    }
}
