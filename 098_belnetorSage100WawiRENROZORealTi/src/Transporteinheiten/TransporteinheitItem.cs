/*
 * Holds one row of abaTransporteinheiten as TransporteinheitData.Get maps it, with nullable dates
 * that stay null until the unit is closed, exported or dated.
 */
using System;

namespace belnetor.Sage100.Wawi.RENROZO
{
    /// <summary>A transport unit (NTE), row of abaTransporteinheiten; pallets name it in abaPaletten.Transporteinheit.</summary>
    public class TransporteinheitItem
    {
        public short Mandant { get; set; }
        public string Transporteinheit { get; set; }
        /// <summary>
        /// Null while the unit is open; Close sets it, Open clears it.
        /// </summary>
        public DateTime? GeschlossenDatum { get; set; }
        public string GeschlossenGeraet { get; set; }
        public DateTime? ExportiertDatum { get; set; }
        public int? ZielLagerplatzID { get; set; }
        public string Kennzeichen { get; set; }
        public string Fahrer { get; set; }
        public DateTime? ErstelltDatum { get; set; }
    }
}
