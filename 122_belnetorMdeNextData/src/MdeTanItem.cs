using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    /// <summary>
    /// Row of abaMdeTan with one Tan counter per Tabelle and MachineID pair.
    /// </summary>
    [SqlTableInstruction("abaMdeTan")]
    public class MdeTanItem
    {
        [Key]
        public string Tabelle { get; set; }

        [Key]
        public string MachineID { get; set; }

        public int Tan { get; set; }

        public MdeTanItem Clone()
        {
            return (MdeTanItem)this.MemberwiseClone();
        }
    }
}
