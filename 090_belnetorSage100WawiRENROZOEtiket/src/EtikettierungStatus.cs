namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung
{
    /// <summary>
    /// State of labelling on a production order (ELBELORPpsFaBelege.USER_StatusVEEtikettierung;
    /// 0 when empty, 1 = running at a workstation).
    /// </summary>
    public enum EtikettierungStatus : short
    {
        Beendet = 0,
        Aktiv = 1,
        Pausiert = 2
    }
}
