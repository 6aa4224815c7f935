namespace belnetor.Sage100.Wawi.RENROZO.Paletten.Print
{
    /// <summary>
    /// Names of the GARRITIX hooks raised before and after the pallet print manager executes.
    /// </summary>
    public class GarritixDefinitions
    {
        public const string GarritixPalettenPrintManagerAfterExecute = "belnetorPalettenPrintManagerAfterExecute";
        public const string GarritixPalettenPrintManagerBeforeExecute = "belnetorPalettenPrintManagerBeforeExecute";
    }
}
