namespace belnetor.Sage100.Integration.Lager.Inventur
{
    /// <summary>
    /// A counted batch of a count-list line (KHKIVBelegePositionenChargen or its history).
    /// </summary>
    public class InventurBelegPositionChargeItem
    {
        public short Mandant { get; set; }
        public int ZaehllisteID { get; set; }
        public int Position { get; set; }
        public string Charge { get; set; }
        public int BestandsID { get; set; }
        public int IVBestandsID { get; set; }
        public decimal? Gezaehlt { get; set; }
    }
}
