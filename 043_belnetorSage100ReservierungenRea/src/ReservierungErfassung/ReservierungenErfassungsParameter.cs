namespace belnetor.Sage100.Reservierungen.ReservierungErfassung
{
    /// <summary>
    /// Settings of the reservation capture dialog, read from the GARRITIX properties of the selected position
    /// (abaReservierungCheckKundenAnalysen, abaReservierungShowReservierungenVorhanden, abaReservierungSortierung).
    /// </summary>
    public class ReservierungenErfassungsParameter
    {
        public bool CheckKundenAnalysen { get; set; }
        public bool ShowReservierungenVorhanden { get; set; }
        public string Sortierung { get; set; }
    }
}
