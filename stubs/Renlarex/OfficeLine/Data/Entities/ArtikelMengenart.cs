// Stand-in for the Renlarex host: the quantity kind of a document position (Renlarex.OfficeLine.Data.Entities.ArtikelMengenart);
// values as belnetor.Shared.FromSage.ArtikelMengenart, which the code casts into it.
namespace Renlarex.OfficeLine.Data.Entities
{
    public enum ArtikelMengenart : short
    {
        Basismengenart = 0,
        Handelsmengenart = 1,
        Verpackungsmengenart = 2,
        Lagermengenart = 3,
        // names the EDIFACT tools (013) use
        ArtikelmengeExtern = -1,
        ArtikelmengeBasismengeneinheit = Basismengenart,
        ArtikelmengeHandelsmengeneinheit = Handelsmengenart,
        ArtikelmengeVkVerpackungsmengeneinheit = Verpackungsmengenart,
        ArtikelmengeLagermengeneinheit = Lagermengenart,
        Ohne = Basismengenart,
        BasisME = Basismengenart,
        Verkaufsmengeneinheit = Handelsmengenart,
        Verpackung = Verpackungsmengenart
    }
}
