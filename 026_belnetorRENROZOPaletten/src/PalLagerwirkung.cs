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
        ChangeNothing = None
    }
}
