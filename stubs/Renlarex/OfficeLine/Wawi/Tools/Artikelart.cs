// Stand-in for the Renlarex host enum Renlarex.OfficeLine.Wawi.Tools.Artikelart: the kind of article on a document
// position (ELBELORArtikel.Artikelart).
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum Artikelart
    {
        Standard = 0
    }
}
