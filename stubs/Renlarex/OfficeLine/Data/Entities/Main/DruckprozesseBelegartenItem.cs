// Stand-in for the Renlarex host: DruckprozesseBelegartenItem (Renlarex.OfficeLine.Data.Entities.Main), the print process
// of a document type and form variant ("*" = every variant), a row of ELBELORDruckprozesseBelegarten (Standard -1 = default).
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class DruckprozesseBelegartenItem : EntityItem
    {
        public int Druckprozess { get; set; }
        public short Typ { get; set; }
        public string Belegkennzeichen { get; set; }
        public string Formularvariante { get; set; }
        public short? Standard { get; set; }
    }
}
