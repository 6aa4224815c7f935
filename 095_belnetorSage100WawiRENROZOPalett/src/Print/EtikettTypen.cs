// The label types of 060 (belnetor.Sage100.Wawi.Etikettierung.EtikettTypen, same values), which 095 does not
// reference: 060 does not build yet. Once it does, 095 references 060 and this file goes.
namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Print
{
    public enum EtikettTypen
    {
        Alle = 300,
        Adresse = 301,
        Artikel = 302,
        Lagerplatz = 303,
        Arbeitsplatz = 304,
        Arbeitsgang = 305,
        Mitarbeiter = 306,
        Anlagen = 307
    }
}
