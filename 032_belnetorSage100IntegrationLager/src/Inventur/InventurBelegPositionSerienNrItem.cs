namespace belnetor.Sage100.Integration.Lager.Inventur
{
    /// <summary>
    /// A counted serial number of a count-list line (KHKIVBelegePositionenSerienNr or its history).
    /// </summary>
    public class InventurBelegPositionSerienNrItem
    {
        public short Mandant { get; set; }
        public int ZaehllisteID { get; set; }
        public int Position { get; set; }
        public string Seriennummer { get; set; }
        public int BestandsID { get; set; }
        public int IVBestandsID { get; set; }
        public decimal? Gezaehlt { get; set; }
        public decimal? Lagerbestand { get; set; }
    }
}
