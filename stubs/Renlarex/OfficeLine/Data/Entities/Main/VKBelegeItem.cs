// Stand-in for the Renlarex host: VKBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKVKBelege (saved through the
// view's update trigger). The ...Value members give the value of the column without the suffix (0/empty when NULL).
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public string Belegkennzeichen { get; set; }
        public string BelegkennzeichenValue { get => Belegkennzeichen; set => Belegkennzeichen = value; }
        public int? LagerJobID { get; set; }
        public int LagerJobIDValue { get => LagerJobID ?? 0; set => LagerJobID = value; }
        public short? Belegjahr { get; set; }
        public short BelegjahrValue => Belegjahr ?? 0;
        public int? Belegnummer { get; set; }
        public int BelegnummerValue => Belegnummer ?? 0;
        public string Belegart { get; set; }
        public string Sprache { get; set; }
        public string Formularvariante { get; set; }
        /// <summary>1 = parked.</summary>
        public short? SaveStatus { get; set; }
        /// <summary>Print status: 1 print started, 2 printed.</summary>
        public short? Status { get; set; }
        public DateTime? StatusDatum { get; set; }
        public string StatusBearbeiter { get; set; }
        public int? Druckprozess { get; set; }
        public int DruckprozessValue => Druckprozess ?? 0;
        // 060 (labels): recipient and addresses of the document
        // the columns the extended print (054) reads, as ...Value (0/empty when NULL)
        public string A0Empfaenger { get; set; }
        public string A0EmpfaengerValue => A0Empfaenger ?? string.Empty;
        public string A0Matchcode { get; set; }
        public int? A0AdressNr { get; set; }
        public int A0AdressNrValue => A0AdressNr ?? 0;
        public int? A1AdressNr { get; set; }
        public int A1AdressNrValue => A1AdressNr ?? 0;
        public string SpracheValue => Sprache ?? string.Empty;
        public string Bearbeiter { get; set; }
        public string BearbeiterValue => Bearbeiter ?? string.Empty;
        public int? A0AnsprechpartnerID { get; set; }
        public int A0AnsprechpartnerIDValue => A0AnsprechpartnerID ?? 0;
        public int? A1AnsprechpartnerID { get; set; }
        public int A1AnsprechpartnerIDValue => A1AnsprechpartnerID ?? 0;
        public int? RechnungAnsprechpartnerID { get; set; }
        public int RechnungAnsprechpartnerIDValue => RechnungAnsprechpartnerID ?? 0;
        public DateTime StatusDatumValue => StatusDatum ?? DateTime.MinValue;
        public string Rechnungsempfaenger { get; set; }
        public string RechnungsempfaengerValue => Rechnungsempfaenger ?? string.Empty;
        // the pallet labels (095): process, recipient's matchcode and delivery address
        public int VorID { get; set; }
        public string A0MatchcodeValue => A0Matchcode ?? string.Empty;
        public string A1Anrede { get; set; }
        public string A1AnredeValue => A1Anrede ?? string.Empty;
        public string A1Name1 { get; set; }
        public string A1Name1Value => A1Name1 ?? string.Empty;
        public string A1Name2 { get; set; }
        public string A1Name2Value => A1Name2 ?? string.Empty;
        public string A1Zusatz { get; set; }
        public string A1ZusatzValue => A1Zusatz ?? string.Empty;
        public string A1Strasse { get; set; }
        public string A1StrasseValue => A1Strasse ?? string.Empty;
        public string A1PLZ { get; set; }
        public string A1PLZValue => A1PLZ ?? string.Empty;
        public string A1Ort { get; set; }
        public string A1OrtValue => A1Ort ?? string.Empty;
        public string A1Land { get; set; }
        public string A1LandValue => A1Land ?? string.Empty;
    }
}
