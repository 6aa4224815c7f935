/*
 * Maps a row of abaMdeBelegeBilder whose image bytes are held in Bild. Clone is shallow, so a
 * clone shares the same byte array, and editing its contents changes both objects.
 */
using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    [SqlTableInstruction(tableName: "abaMdeBelegeBilder")]
    public class MdeBelegeBilderItem
    {
        /// <summary>
        /// Id carries both Key and SqlIgnoreProperty.
        /// </summary>
        [Key]
        [SqlIgnoreProperty]
        public int Id { get; set; }

        public short Mandant { get; set; }
        public int SessionID { get; set; }
        public long MdeBelID { get; set; }
        public int MdeBelPosID { get; set; }
        public string MachineID { get; set; } = "";
        public byte[]? Bild { get; set; }
        public short BildTyp { get; set; }
        public string? BildText { get; set; }

        public MdeBelegeBilderItem Clone()
        {
            return (MdeBelegeBilderItem)MemberwiseClone();
        }

    }
}
