namespace Enum
{
    /// <summary>Whether an accessory link names an item or a group of accessories (ELBELORArtikelZubehoer.UrsprungsArt/ZubehoerArt).</summary>
    public enum ZubehoerArt : short
    {
        Artikel = 0,
        Gruppe = 1
    }

    /// <summary>How the accessory quantity is worked out (ELBELORArtikelZubehoer.Mengenberechnung).</summary>
    public enum ZubehoerMengenberechnung : short
    {
        Unknown = 0,
        Manuell = 1,
        FaktorAufrunden = 2,
        FaktorAbrunden = 3,
        Mengenstaffel = 4,
        Preisstaffel = 5
    }

    /// <summary>Where the accessory price comes from (ELBELORArtikelZubehoer.Preisgrundlagen).</summary>
    public enum ZubehoerPreisgrundlagen : short
    {
        Unknown = 0,
        Manuell = 1,
        Preisliste = 2,
        Kundenspezifisch = 3
    }
}
