namespace belnetor.Sage100.Wawi.Mde.Helpers
{
    /// <summary>Names of the command parameters of an MDE document type (MdeBelegart.Command) the builders read.</summary>
    public static class BelegartProperties
    {
        public const string MdeFolgeBelegModus = "MdeFolgeBelegModus";
    }
}
