using System;
using System.Collections.Generic;
using System.Linq;
using belnetor.Shared;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten.Jobs
{
    /// <summary>
    /// A pallet reported by the label applicator (row of abaPalEtiApplikatorPaletten) with its
    /// batches and serial numbers (abaPalEtiApplikatorPalChargen/-PalSerienNr, by Versandeinheit)
    /// and its user fields (USER_ columns).
    /// </summary>
    public class PalEtiApplikatorPalettenItem : UserDefinedFieldEntityBase
    {
        public override string UserDefinedFieldsClassName => "ApplikatorPaletten";

        public int ID { get; set; }
        public long Versandeinheit { get; set; }
        public short? Belegjahr { get; set; }
        public string MaschinenNr { get; set; }
        public string Artikelnummer { get; set; }
        public int AuspraegungID { get; set; }
        public int PlatzID { get; set; }
        public DateTime? Herstellungsdatum { get; set; }
        public int ProdAuftragNr { get; set; }
        public bool IstAnbruchPalette { get; set; }
        public string Ladungstraeger { get; set; }
        public decimal? MengeHandelseinheiten { get; set; }
        public bool IstImportiert { get; set; }
        public bool IstGeaendert { get; set; }
        public bool IstAenderungImportiert { get; set; }
        public bool IstFehler { get; set; }
        public string Meldungen { get; set; }
        public bool IgnoreDruck { get; set; }

        [SqlIgnoreProperty]
        public List<PalEtiApplicatorPalChargeItem> Chargen { get; set; } = new List<PalEtiApplicatorPalChargeItem>();
        [SqlIgnoreProperty]
        public List<PalEtiApplicatorPalSerienNrItem> SerienNrn { get; set; } = new List<PalEtiApplicatorPalSerienNrItem>();

        public PalEtiApplikatorPalettenItem Clone()
        {
            var clone = (PalEtiApplikatorPalettenItem)MemberwiseClone();
            clone.UserDefinedFields = UserDefinedFields.Clone();
            clone.Chargen = Chargen.ToList();
            clone.SerienNrn = SerienNrn.ToList();
            return clone;
        }

        /// <summary>
        /// The reported quantity (in trade units) in the base unit of the position's calculator,
        /// on the reported storage place, with the reported batches and serial numbers; a single
        /// batch takes the whole quantity.
        /// </summary>
        public MengePositionItem ToMengePositionItem(PalMengenCalculator calculator)
        {
            var menge = new MengePositionItem
            {
                Artikelnummer = Artikelnummer,
                AuspraegungID = AuspraegungID,
                LagerPlatzId = PlatzID,
                MengeBasis = calculator.GetMengeBasis4Handel(MengeHandelseinheiten.GetValueOrDefault())
            };
            foreach (var c in Chargen)
                menge.Chargen.Add(new ChargePositionItem { Charge = c.Charge, Verfallsdatum = c.Verfallsdatum, Menge = c.Menge ?? (Chargen.Count == 1 ? menge.MengeBasis : 0) });
            foreach (var s in SerienNrn)
                menge.Seriennummern.Add(new SeriennummerPositionItem { Seriennummer = s.SerienNr });
            return menge;
        }
    }
}
