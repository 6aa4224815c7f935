namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Backed by short, so converting from int needs an explicit cast.
    /// </summary>
    public enum LadungstraegerVerursacher : short
    {
        Automatisch = 0,
        Lieferung = 1,
        Ruecklieferung = 2,
        // name of 095
        Rueckgabe = Ruecklieferung,
        // names of 078: computed by the manager (skipped) / taken over from the MDE document / given back to the place
        None = Automatisch,
        MdeBeleg = Lieferung,
        Lagerplatz = Ruecklieferung,
        // names of 097: the warehouse delivers / the customer gives back; a lending movement's effect (135
        // VerleihWirkung: none, lent to the recipient, taken back from the returner)
        Lager = Lieferung,
        Kunde = Ruecklieferung,
        Keine = Automatisch,
        Emfpaenger = Lieferung,
        Rueckgeber = Ruecklieferung
    }
}
