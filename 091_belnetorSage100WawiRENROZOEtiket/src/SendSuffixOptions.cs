namespace belnetor.Sage100.Wawi.RENROZO.Etikettierung.Host
{
    /// <summary>
    /// Values of a port's WaitCommand/SendSuffix settings (158 SerialPortConnection): None sends
    /// no "_WAIT" echo / no "_OK" suffix.
    /// </summary>
    public static class SendSuffixOptions
    {
        public const int None = 0;
    }
}
