namespace belnetor.RENROZO
{
    /// <summary>
    /// What a release command (FreigabeCommandItem.FreigabeStatusNeu) does to a batch, serial number
    /// or pallet; names of the same command in the batch, serial and pallet code share a value.
    /// </summary>
    public enum FreigabeStatusCommand : short
    {
        Unbekannt = 0,
        FreigabeUndefiniert = Unbekannt,
        Freigeben = 1,
        Freigegeben = Freigeben,
        Grundfreigabe = Freigeben,
        Sperren = 2,
        Gesperrt = Sperren,
        Sperrgrund = Sperren,
        Sonderfreigabe = 3,
        FreigabeAufheben = 4,
        SonderfreigabeAufheben = 5,
        SonderfreigeBeprobt = 6,
        Unbeprobt = 7,
        Neu = 8,
        nichtGeprueft = Neu,
        Wiederfreigabe = 9,
        Wartend = Wiederfreigabe,
        SonderfreigabeRuecknahme = 10,
        ResetSonderfreigabe = SonderfreigabeRuecknahme,
        deleteSonderfreigabeAndSetSperre = SonderfreigabeRuecknahme,
        SperreRuecknahme = 11,
        ResetSperrgrund = SperreRuecknahme,
        deleteSperreAndSetSonderfreigabe = SperreRuecknahme,
        Sichten = 12,
        Vormerken = 13
    }
}
