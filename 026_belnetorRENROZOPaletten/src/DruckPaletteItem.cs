using System.Linq;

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
