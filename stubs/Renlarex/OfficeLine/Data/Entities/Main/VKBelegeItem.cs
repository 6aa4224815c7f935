// Stand-in for the Renlarex host: VKBelegeItem (Renlarex.OfficeLine.Data.Entities.Main), a row of KHKVKBelege (saved through the
// view's update trigger). The ...Value members give the value of the column without the suffix (0/empty when NULL).
using System;

namespace Renlarex.OfficeLine.Data.Entities.Main
{
    public class VKBelegeItem : EntityItem
    {
        public short Mandant { get; set; }
        public int BelID { get; set; }
        public int? VorID { get; set; }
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
        public string A0Empfaenger { get; set; }
        public string A0EmpfaengerValue => A0Empfaenger ?? string.Empty;
        public string A0Matchcode { get; set; }
        public int? A0AdressNr { get; set; }
        public int A0AdressNrValue => A0AdressNr ?? 0;
        public int? A1AdressNr { get; set; }
        public int A1AdressNrValue => A1AdressNr ?? 0;
        public string SpracheValue => Sprache ?? string.Empty;
    }
}
