using belnetor.Data;

namespace belnetor.MdeNext.Data
{
    /// <summary>
    /// One counter per table and device; Tan holds the current number.
    /// </summary>
    [SqlTableInstruction(tableName: "abaMdeTan")]
    public class MdeTanItem
    {
        [Key]
        public string Tabelle { get; set; } = "";
        [Key]
        public string MachineID { get; set; } = "";
        /// <summary>
        /// Non-nullable int, so a new item starts at 0.
        /// </summary>
        public int Tan { get; set; }

        public MdeTanItem Clone()
        {
            return (MdeTanItem)MemberwiseClone();
        }
    }
}
