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
        FreigabeAufheben = SperreRuecknahme, // 093 lifts one lock reason so
        SonderfreigabeAufheben = SonderfreigabeRuecknahme, // 093 withdraws one special release so
        SonderfreigeBeprobt = Sonderfreigabe, // 093 names the special release so (025 books it under Sonderfreigabe)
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
