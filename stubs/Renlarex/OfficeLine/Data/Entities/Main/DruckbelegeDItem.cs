// Stand-in for the Renlarex host: DruckbelegeDItem (Renlarex.OfficeLine.Data.Entities.Main), a print form of the older
// print engine, a row of ELBELORDruckbelegeD (the forms of country 1) keyed by form number and type (4000 sales, 4100 purchase).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class DruckbelegeDItem : EntityItem
    {
        public short Druckbeleg { get; set; }
        public short Typ { get; set; }
        public string Report { get; set; }
        /// <summary>Partner and solution id of a .NET report; empty for other form kinds.</summary>
        public string PartnerId { get; set; }
        public string LoesungId { get; set; }
    }
}
