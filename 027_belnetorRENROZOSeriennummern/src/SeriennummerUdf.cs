namespace belnetor.RENROZO.Seriennummern
{
    /// <summary>
    /// Names of the serial-number user fields (abaSeriennummern) that the serial-number code reads.
    /// </summary>
    public static class SeriennummerUdf
    {
        public const string USER_FaBelID = nameof(USER_FaBelID);
    }
}
