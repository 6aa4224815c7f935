// Stand-in for the Renlarex host: VKBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKVKBelege.
namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string BelegkennzeichenValue { get; set; }
        public int LagerJobIDValue { get; set; }
        // read from the columns without the Value suffix (EntityTable)
        public short BelegjahrValue { get; set; }
        public int BelegnummerValue { get; set; }
        public string A0EmpfaengerValue { get; set; }
        public string A0Matchcode { get; set; }
        public int A0AdressNrValue { get; set; }
        public int A1AdressNrValue { get; set; }
        public string SpracheValue { get; set; }
        public string BearbeiterValue { get; set; }
        public int A0AnsprechpartnerIDValue { get; set; }
        public int A1AnsprechpartnerIDValue { get; set; }
        public int RechnungAnsprechpartnerIDValue { get; set; }
        public string RechnungsempfaengerValue { get; set; }
        public System.DateTime StatusDatumValue { get; set; }
    }
}
