/*
 * Maps a row of KHKIVBelege keyed by Jahr, Mandant and ZaehllisteID; Zaehlliste itself is not
 * marked Key. IstVerbucht holds a -1/0 flag that IstVerbuchtBool reads and writes.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("KHKIVBelege", "Inventur")]
    public class IVBelegeItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "Inventur";

        public string Zaehlliste { get; set; }
        [Key]
        public short Jahr { get; set; }
        [Key]
        public short Mandant { get; set; }
        public short IstVerbucht { get; set; }

        [SqlIgnoreProperty]
        public bool IstVerbuchtBool
        {
            // Only -1 counts as true, and 0, 1 or any other value reads false; the setter writes
            // only -1 or 0.
            get => IstVerbucht == -1;
            set
            {
                if (value)
                    IstVerbucht = -1;
                else IstVerbucht = 0;
            }
        }

        [Key]
        public int ZaehllisteID { get; set; }

        public IVBelegeItem Clone() => (IVBelegeItem)base.MemberwiseClone();
    }
}
