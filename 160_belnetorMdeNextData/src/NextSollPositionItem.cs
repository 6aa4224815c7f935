/*
 * Returns data for a suggested next target position: the article, its storage place and short
 * description, and the machine-scoped document and position IDs.
 */
namespace belnetor.MdeNext.Data;

public class NextSollPositionItem
{
    public string Artikelnummer { get; set; }

    public int? LagerplatzID { get; set; }

    public string Kurzbezeichnung { get; set; }

    public string MachineID { get; set; }
    public long MdeBelID { get; set; }
    public int MdeBelPosID { get; set; }
}
