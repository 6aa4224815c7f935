namespace belnetor.Sage100.Wawi.Verleihung.RealTimeData
{
    /// <summary>
    /// Licence app ids of the add-ons, as AppLibraryCallSecurity names them (SecurityModul.belnetor_Verleihung).
    /// The first commit gives no number for the rental add-on; 0 marks it as not yet assigned.
    /// </summary>
    public enum SecurityModul : short
    {
        belnetor_Verleihung = 0
    }

    /// <summary>
    /// Licence revision of an add-on module (LicModul.stanzen: the base revision 1).
    /// </summary>
    public enum LicModul : short
    {
        stanzen = 1
    }
}
