namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>Values of MdeBelegart.MitPreis: 0, no price entry on the device; any other value lets the device's price count.</summary>
    public static class MdeBelegartPreisaenderung
    {
        public const short KeineEingabe = 0;
    }
}
