// Stand-in for the Renlarex host: EKBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKEKBelege.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class EKBelegeItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string BelegkennzeichenValue { get; set; }
        public int LagerJobIDValue { get; set; }
        // read from the columns without the Value suffix (EntityTable)
        public string A0EmpfaengerValue { get; set; }
        public string SpracheValue { get; set; }
        public string BearbeiterValue { get; set; }
        public int A0AnsprechpartnerIDValue { get; set; }
        public int A1AnsprechpartnerIDValue { get; set; }
        public int A1AdressNrValue { get; set; }
        public int RechnungAnsprechpartnerIDValue { get; set; }
        public System.DateTime StatusDatumValue { get; set; }
    }
}
