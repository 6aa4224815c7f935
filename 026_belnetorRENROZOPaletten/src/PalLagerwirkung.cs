namespace belnetor.RENROZO.Paletten
{
    /// <summary>
    /// Entnahme is -1 where Zugang is 1, and Umbuchung takes 2.
    /// </summary>
    public enum PalLagerwirkung
    {
        None = 0,
        Zugang = 1,
        Entnahme = -1,
        Umbuchung = 2,
        // names of 095
        Abgang = Entnahme,
        ChangeNothing = None,
        // names of 078; AusEinlagernGegenbuchen: the units take the MDE document type's own stock effect
        NoAction = None,
        KeineAktion = None,
        AusEinlagernGegenbuchen = 3,
        // names of 097
        Unbekannt = None,
        Entnehmen = Entnahme,
        Einlagern = Zugang
    }
}
