/*
 * Maps a row of abaAiSchemaDetailsHerkunft, keyed by HerkunftID alone; AiSchemaDetailsItem carries
 * a nullable int HerkunftID of the same name.
 */
namespace belnetor.Mde.Next.Data
{
    [belnetor.Extensions.Data.SqlTableInstruction("abaAiSchemaDetailsHerkunft")]
    public class AiSchemaDetailsHerkunftItem
    {
        [belnetor.Extensions.Data.Key]
        public int HerkunftID { get; set; }

        public int Typ { get; set; }

        public string Wert { get; set; }

        /// <summary>
        /// Shallow copy through MemberwiseClone.
        /// </summary>
        public AiSchemaDetailsHerkunftItem Clone()
        {
            return (AiSchemaDetailsHerkunftItem)this.MemberwiseClone();
        }
    }
}
