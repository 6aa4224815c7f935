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
        // short names 066 uses (Renlarex.OfficeLine.Engine.ArtikelMengenart there)
        Basis = Basismengenart,
        Handel = Handelsmengenart,
        Handelsmenge = Handelsmengenart,
        Verpackung = Verpackungsmengenart
    }
}
