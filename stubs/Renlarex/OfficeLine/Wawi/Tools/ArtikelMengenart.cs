// Stand-in for the Renlarex host: the quantity kind of a document position (Renlarex.OfficeLine.Wawi.Tools.ArtikelMengenart);
// values as belnetor.Shared.FromSage.ArtikelMengenart, which the code casts into it.
namespace Renlarex.OfficeLine.Wawi.Tools
{
    public enum ArtikelMengenart : short
    {
        Basismengenart = 0,
        Handelsmengenart = 1,
        Verpackungsmengenart = 2,
        Lagermengenart = 3
    }
}
