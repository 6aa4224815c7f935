using System.Linq;
using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// A pallet as written for a print job (abaDruckPaletten): the pallet plus job, connection and running id.
    /// </summary>
    public class DruckPaletteItem : PaletteItem
    {
        public int DruckJobId { get; set; }
        public int ConnID { get; set; }
        public int ID { get; set; }
        public short? AnzahlEtiketten { get; set; }
        public string Drucker { get; set; }
        public bool? DruckMitVorschau { get; set; }
        public string Bericht { get; set; }
        // the sales position that caused the production order and its process; header lines of sender and recipient
        public int? PpsVkVerursacherBelPosID { get; set; }
        public int? PpsVkVerursacherVorID { get; set; }
        public string AbsenderKopfzeile1 { get; set; }
        public string AbsenderKopfzeile2 { get; set; }
        public string EmpfaengerKopfzeile1 { get; set; }
        public string EmpfaengerKopfzeile2 { get; set; }

        [SqlIgnoreProperty]
        public bool IstVaterPalette => ChildPaletten.Any();
        [SqlIgnoreProperty]
        public bool IstMischpalette => Positionen.Select(p => p.Artikelnummer).Distinct().Count() > 1;
        [SqlIgnoreProperty]
        public bool IstNormalePalette => !IstVaterPalette && !IstMischpalette;

        /// <summary>
        /// Printer, report, number of labels and preview of the configuration.
        /// </summary>
        public void SetDruckConfig(belnetor.Shared.Data.DruckConfig config)
        {
            Drucker = config.Printer;
            Bericht = config.Report;
            AnzahlEtiketten = config.Quantity;
            DruckMitVorschau = config.Preview;
        }

        public new DruckPaletteItem Clone(bool deep) => (DruckPaletteItem)base.Clone(deep);

        /// <summary>
        /// The pallet as print item: header and children copied, positions as print positions (deep copies).
        /// </summary>
        public static DruckPaletteItem FromPalette(PaletteItem palette)
        {
            var result = new DruckPaletteItem();
            foreach (var prop in typeof(PaletteItem).GetProperties().Where(p => p.CanWrite && p.GetIndexParameters().Length == 0))
                prop.SetValue(result, prop.GetValue(palette));
            result.Positionen = new PalettePosItemCollection();
            foreach (var pos in palette.Positionen)
            {
                var druckPos = new DruckPalettePosItem();
                var clone = pos.Clone(result, true);
                result.Positionen.Remove(clone); // Clone adds the copy to result: the print position stands in its place
                foreach (var prop in typeof(PalettePosItem).GetProperties().Where(p => p.CanWrite && p.GetIndexParameters().Length == 0))
                    prop.SetValue(druckPos, prop.GetValue(clone));
                druckPos.Chargen = new PalettePosChargeItemCollection();
                foreach (var c in clone.Chargen) { var dc = new DruckPalettePosChargeItem(); foreach (var prop in typeof(PalettePosChargeItem).GetProperties().Where(p => p.CanWrite && p.GetIndexParameters().Length == 0)) prop.SetValue(dc, prop.GetValue(c)); druckPos.Chargen.Add(dc); }
                druckPos.Seriennummern = new PalettePosSeriennummerItemCollection();
                foreach (var s in clone.Seriennummern) { var ds = new DruckPalettePosSerienNrItem(); foreach (var prop in typeof(PalettePosSerienNummerItem).GetProperties().Where(p => p.CanWrite && p.GetIndexParameters().Length == 0)) prop.SetValue(ds, prop.GetValue(s)); druckPos.Seriennummern.Add(ds); }
                result.Positionen.Add(druckPos);
            }
            result.LadungstraegerCol = palette.LadungstraegerCol.Clone();
            result.ChildPaletten = palette.ChildPaletten;
            return result;
        }

        /// <summary>
        /// Sets job, connection and id on the pallet and on its print positions, batches, serial numbers.
        /// </summary>
        public void SetDruckProperties(int druckJobId, int connId, int id)
        {
            DruckJobId = druckJobId;
            ConnID = connId;
            ID = id;
            foreach (var pos in Positionen.ToFlatList().OfType<DruckPalettePosItem>())
            {
                pos.DruckJobId = druckJobId;
                pos.ID = id;
                foreach (var c in pos.Chargen.OfType<DruckPalettePosChargeItem>()) { c.DruckJobId = druckJobId; c.ID = id; }
                foreach (var s in pos.Seriennummern.OfType<DruckPalettePosSerienNrItem>()) { s.DruckJobId = druckJobId; s.ID = id; }
            }
        }
    }

    /// <summary>Pallet position of a print job (abaDruckPalettenPos).</summary>
    public class DruckPalettePosItem : PalettePosItem
    {
        public int DruckJobId { get; set; }
        public int ID { get; set; }
    }

    /// <summary>Batch of a print job's pallet position (abaDruckPalettenPosChargen).</summary>
    public class DruckPalettePosChargeItem : PalettePosChargeItem
    {
        public int DruckJobId { get; set; }
        public int ID { get; set; }
        public System.DateTime? Verfallsdatum { get; set; }
    }

    public static class PalettePosChargeItemExtensions
    {
        /// <summary>
        /// The batch's expiry date for the label of a print job's batch.
        /// </summary>
        public static void SetVerfallsdatum(this PalettePosChargeItem charge, System.DateTime? verfallsdatum)
        {
            if (charge is DruckPalettePosChargeItem druckCharge)
                druckCharge.Verfallsdatum = verfallsdatum;
        }
    }

    /// <summary>Serial number of a print job's pallet position (abaDruckPalettenPosSerienNr).</summary>
    public class DruckPalettePosSerienNrItem : PalettePosSerienNummerItem
    {
        public int DruckJobId { get; set; }
        public int ID { get; set; }
    }

    /// <summary>Load carrier of a print job's pallet (abaDruckPalettenLadungstraeger).</summary>
    public class DruckPaletteLadungstraegerItem : LadungstraegerItem
    {
        public int DruckJobId { get; set; }
        public int ID { get; set; }
    }
}
