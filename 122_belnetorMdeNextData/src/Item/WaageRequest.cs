/*
 * Data holder that bundles a print flag, a protocol id, a memo, connection and machine names, the
 * MdeBelId and MdeBelPosId it refers to, a tare weight and a reference count.
 */
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data.Item
{
    public class WaageRequest
    {
        public bool WithPrint { get; set; }

        public int ProtocolId { get; set; }

        public string Memo { get; set; }

        public string ConnectionName { get; set; }

        public string MachineId { get; set; }

        public long MdeBelId { get; set; }

        public int MdeBelPosId { get; set; }

        /// <summary>
        /// Held as decimal, so a weight such as 0.1 is stored exactly and not as a binary fraction.
        /// </summary>
        public decimal TaraGewicht { get; set; }

        public int ReferenzAnzahl { get; set; }

    }
}
