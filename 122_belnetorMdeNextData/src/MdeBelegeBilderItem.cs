/*
 * Holds one image as raw bytes in Bild with BildTyp and BildText, beside the Mandant, MachineID,
 * SessionID and MdeBelID fields MdeBelegInfoItem carries, plus MdeBelPosID.
 */
namespace belnetor.Mde.Next.Data
{
    public class MdeBelegeBilderItem
    {
        public int Id { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public int SessionID { get; set; }
        public long MdeBelID { get; set; }
        public int MdeBelPosID { get; set; }
        public short BildTyp { get; set; }
        public byte[] Bild { get; set; }
        public string BildText { get; set; }
    }
}
