/*
 * Holds one position of a process with its article and variant, the ordered, delivered, returned
 * and billed quantities, and the IDs of the ordering document, position and piece it refers to.
 */
namespace belnetor.MdeNext.Data;

public class VorgangPositionItem
{
    public int VorPosID { get; set; }

    public short Mandant { get; set; }

    public short PosType { get; set; }

    public int? VorID { get; set; }

    public string Artikelnummer { get; set; }

    public int? AuspraegungID { get; set; }

    public bool GGErfuellt { get; set; }

    public decimal? GGBestellt { get; set; }

    public decimal? GGGeliefert { get; set; }

    public decimal? GGRetour { get; set; }

    public decimal? GGBerechnet { get; set; }

    public int ReferenzBelIdBestellt { get; set; }

    public int ReferenzBelPosIdBestellt { get; set; }

    public int ReferenzBelPosStIdBestellt { get; set; }
}
