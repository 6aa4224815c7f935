namespace belnetor.Sage100.Integration.Print
{
    /// <summary>
    /// Berichtstyp eines Druckbelegs (Spalte abaBerichtTyp von ELBELORDruckprozesseDruckbelege2).
    /// </summary>
    public enum BerichtTyp : short
    {
        Lagerprotokoll = 1
    }
}
