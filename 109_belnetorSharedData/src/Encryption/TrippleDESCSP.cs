namespace belnetor.Shared.Encryption
{
    /// <summary>
    /// Encrypts and decrypts texts such as stored passwords (belnetor.Extensions.Data.Encryption.TrippleDESCSP).
    /// </summary>
    public static class TrippleDESCSP
    {
        public static string EncryptText(string data) => belnetor.Extensions.Data.Encryption.TrippleDESCSP.EncryptText(data);

        public static string DecryptText(string data) => belnetor.Extensions.Data.Encryption.TrippleDESCSP.DecryptText(data);
    }
}
