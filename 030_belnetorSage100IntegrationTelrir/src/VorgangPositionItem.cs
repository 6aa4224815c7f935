/*
 * Flat data holder for one process position: ids, mandant, position type, article number, variant
 * id, four nullable GG quantities and a fulfilled flag, with no logic.
 */
namespace belnetor.Sage100.Integration.Telrirel
{
    public class VorgangPositionItem
    {
        public int VorPosID { get; set; }

        public short Mandant { get; set; }

        public short PosType { get; set; }

        public int? VorID { get; set; }

        public string Artikelnummer { get; set; }

        public int? AuspraegungID { get; set; }

        public decimal? GGBestellt { get; set; }

        public decimal? GGGeliefert { get; set; }

        public decimal? GGRetour { get; set; }

        public decimal? GGBerechnet { get; set; }

        public bool GGErfuellt { get; set; }
    }
}
