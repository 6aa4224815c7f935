/*
 * Maps a row of abaMdeBrowserFields keyed by ID and INDEX, describing one column by its caption,
 * field name, width, alignment and data type.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBrowserFields")]
    public class MdeBrowserFieldsItem
    {
        [Key]
        public short ID { get; set; }
        /// <summary>
        /// LISTID is not part of the key.
        /// </summary>
        public short LISTID { get; set; }
        [Key]
        public short INDEX { get; set; }
        public string? Caption { get; set; }
        public string? FieldName { get; set; }
        public int? ColumnWidth { get; set; }
        public int? Alignment { get; set; }
        public int? HotValid { get; set; }
        public short? Datatype { get; set; }

        public MdeBrowserFieldsItem Clone()
        {
            return (MdeBrowserFieldsItem)MemberwiseClone();
        }
    }
}
