namespace belnetor.Sage100.Integration.Print
{
    /// <summary>
    /// Typ eines Druckprozesses (Spalte Typ von ELBELORDruckprozesse2).
    /// </summary>
    public enum DruckProcessTyp : short
    {
        Normal = 0,
        BA = 1,
        ProzessLagerbuchungsprotokoll = 2
    }
}
