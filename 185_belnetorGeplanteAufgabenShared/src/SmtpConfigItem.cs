namespace belnetor.GeplanteAufgaben.Shared
{
    /// <summary>
    /// The mail server the e-mail task sends through.
    /// </summary>
    public class SmtpConfigItem
    {
        public string Host { get; set; }
        public int Port { get; set; }
        public string User { get; set; }
        public string Password { get; set; }
        public bool EnableSsl { get; set; }
    }
}
