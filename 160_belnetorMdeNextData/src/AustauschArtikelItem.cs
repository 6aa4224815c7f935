/*
 * Class with no properties of its own; Clone returns a shallow MemberwiseClone copy.
 */
namespace belnetor.MdeNext.Data
{
    public class AustauschArtikelItem
    {
        public AustauschArtikelItem Clone()
        {
            return (AustauschArtikelItem)(this.MemberwiseClone());
        }
    }
}
