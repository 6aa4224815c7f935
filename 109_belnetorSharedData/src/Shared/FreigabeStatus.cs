namespace belnetor.Shared
{
    /// <summary>
    /// Release state of a batch or serial number (column abaFreigabeStatus); aliases name the same state.
    /// </summary>
    public enum FreigabeStatus : short
    {
        Error = -1,
        Unbekannt = 0,
        Unknown = Unbekannt,
        Unset = Unbekannt,
        Offen = Unbekannt,
        kNichtGeprueft = Unbekannt,
        Gesperrt = 1,
        kGesperrt = Gesperrt,
        Unbeprobt = 2,
        Inspektion = Unbeprobt,
        kWarte_auf_Freigabe = Unbeprobt,
        Freigegeben = 3,
        Frei = Freigegeben,
        FreigegebenFuerKommissionierung = Freigegeben,
        kFreigegeben = Freigegeben,
        Sonderfreigabe = 4,
        Sonderfreigegeben = Sonderfreigabe,
        kSonderfreigabe = Sonderfreigabe,
        Warned = 5,
        // the reservations (037) show this state as "S" beside the special release
        Retourniert = Sonderfreigabe,
        // a pallet without batches and serial numbers (026): the release does not apply
        Unimportant = 6,
        // names of the RENROZO batches (086)
        GESPERRT = Gesperrt,
        BEPROBUNG = Unbeprobt,
        FREIGEGEBEN = Freigegeben,
        SONDERFREIGABE = Sonderfreigabe,
        // names of the pallet code (095): None is no status, Angehalten the held state, Geliefert a delivered and
        // VorgemerktVerkauf a pallet earmarked for sale
        None = Unbekannt,
        Angehalten = Unbeprobt,
        Geliefert = 7,
        VorgemerktVerkauf = 8,
        // names of the MDE pallet release (078; one switch lists them beside Frei/Gesperrt/Sonderfreigabe): inspected,
        // release does not apply
        Gesichtet = Unbeprobt,
        NichtFreigabepflichtig = Unimportant
    }

    /// <summary>
    /// What to do with the release state of a batch or serial number.
    /// </summary>
    public enum FreigabeStatusCommand : short
    {
        Freigeben = 1,
        Freigegeben = Freigeben,
        Sperren = 2,
        Gesperrt = Sperren,
        Sonderfreigabe = 3,
        FreigabeAufheben = 4,
        SonderfreigabeAufheben = 5,
        SonderfreigeBeprobt = 6,
        Unbeprobt = 7,
        Sperrgrund = 8
    }

    /// <summary>
    /// How a stock booking changes the stock.
    /// </summary>
    public enum Lagerwirkung : short
    {
        BestandUnveraendert = 0,
        Normal = BestandUnveraendert,
        Lagerneutral = BestandUnveraendert,
        Zugangsbuchung = 1,
        Zugang = Zugangsbuchung,
        Abgangsbuchung = 2,
        Abgang = Abgangsbuchung,
        Umbuchung = 3,
        Virtuell = 4
    }
}
