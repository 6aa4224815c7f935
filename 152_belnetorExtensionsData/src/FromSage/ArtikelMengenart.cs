namespace belnetor.Extensions.Data.FromSage
{
    public enum ArtikelMengenart : short
    {
        Undefined = -1,
        Basis = 0,
        Handel = 1,
        Verpackung = 2,
        Lager = 3
    }
}
