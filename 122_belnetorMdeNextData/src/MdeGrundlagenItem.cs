/*
 * Data holder that SqlTableInstruction ties to abaMdeGrundlagen. It is keyed by the integer
 * Eigenschaft and stores its value as the string Wert, with an optional short Typ.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaMdeGrundlagen")]
    public class MdeGrundlagenItem
    {
        [Key]
        public int Eigenschaft { get; set; }

        public string Bezeichnung { get; set; }

        public string Wert { get; set; }

        public short? Typ { get; set; }

        /// <summary>
        /// Shallow copy; since only strings and value types are held, the copy can be edited on its
        /// own.
        /// </summary>
        public MdeGrundlagenItem Clone()
        {
            return (MdeGrundlagenItem)this.MemberwiseClone();
        }
    }
}
