/*
 * Maps a row of abaMdeBelegartenMessages keyed by ID and Belegkennzeichen together, with Type,
 * Icon, Default and Property values.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegartenMessages")]
    public class MdeBelegartenMessagesItem
    {
        [Key]
        public int ID { get; set; }

        [Key]
        public string Belegkennzeichen { get; set; } = "";

        public short Type { get; set; }
        public short Icon { get; set; }
        public int Default { get; set; }
        /// <summary>
        /// Property is the only nullable column.
        /// </summary>
        public int? Property { get; set; }

        public MdeBelegartenMessagesItem Clone()
        {
            return (MdeBelegartenMessagesItem)MemberwiseClone();
        }
    }
}
