/*
 * Extends article stock with pallet data: the shipping unit, document year, line number and
 * release status.
 */
using belnetor.Extensions.Data;
using belnetor.Extensions.Http;

using Newtonsoft.Json;


namespace belnetor.Mde.Next.Data
{
    public class PalettenBestandItem : ArtikelBestandItem
    {
        public long Versandeinheit { get; set; }
        public short BelegJahr { get; set; }
        public int StId { get; set; }
        /// <summary>
        /// Recomputed from Versandeinheit on every read.
        /// </summary>
        public string VersandeinheitDisplay => this.Versandeinheit.ToString();
        public short? Freigabestatus { get; set; }
    }
}
