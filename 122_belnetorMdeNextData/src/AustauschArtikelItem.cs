/*
 * Bound to table abaAustauschArtikel, yet declares no properties; Clone returns a shallow
 * MemberwiseClone copy.
 */
using belnetor.Extensions;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    [SqlTableInstruction("abaAustauschArtikel")]
    public class AustauschArtikelItem
    {
        public AustauschArtikelItem Clone() => (AustauschArtikelItem)MemberwiseClone();
    }
}
