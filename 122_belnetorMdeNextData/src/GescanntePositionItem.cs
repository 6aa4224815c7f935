/*
 * Records one scanned stock movement line and converts it into a MengePosition for quantity
 * totals. The sign comes from Bestandswirkung, with zero treated as -1, and it scales both the
 * place quantity and any batch quantity. Clone gives a shallow copy, which is complete here
 * because every property is a value type or string.
 */
using System;
using belnetor.Extensions.Data;

namespace belnetor.Mde.Next.Data
{
    public class GescanntePositionItem
    {
        [SqlIgnoreProperty]
        public int ID { get; set; }
        public short Mandant { get; set; }
        public string MachineID { get; set; }
        public long MdeBelID { get; set; }
        public int MdeBelPosID { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungId { get; set; }
        public decimal MengeBasis { get; set; }
        public int LagerPlatzId { get; set; }
        public string SollBelegMachineId { get; set; }
        public long? SollBelegMdeBelId { get; set; }
        public int? SollBelegMdeBelPosId { get; set; }
        public long? Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public int? StID { get; set; }
        public string Charge { get; set; }
        public string MdeBelegKennzeichen { get; set; }
        public short Bestandswirkung { get; set; }
        
        [SqlIgnoreProperty]
        public short BestandswirkungNotZero { get { return Bestandswirkung == 0 ? (short)-1 : Bestandswirkung; } }


        public bool IstLagerUmbuchung { get; set; }
        public string Seriennummer { get; set; }
        public string Empfaenger { get; set; }

        public MengePosition ToMengePosition()
        {
            var mengePos = new MengePosition
            {
                LagerPlatzId = LagerPlatzId,
                MengeBasis = MengeBasis * BestandswirkungNotZero
            };
            if (!string.IsNullOrWhiteSpace(Charge))
            {
                // Batch and serial keys are lower-cased, so "AB1" and "ab1" map to one key, while
                // the stored value keeps its original case.
                mengePos.Chargen.Add(Charge.ToLower(), new ChargePosition
                {
                    Charge = Charge,
                    Menge = MengeBasis * BestandswirkungNotZero
                });
            }
            if (!string.IsNullOrWhiteSpace(Seriennummer))
            {
                mengePos.SerienNrn.Add(Seriennummer.ToLower(), new SerienNrPosition
                {
                    SerienNr = Seriennummer
                });
            }
            return mengePos;
        }

        public GescanntePositionItem Clone()
        {
            return (GescanntePositionItem)MemberwiseClone();
        }
    }
}
