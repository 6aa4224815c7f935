/*
 * Holds one settings value under fixed Tree, Token and Property names; Encrypt and Decrypt replace
 * Value in place with the TrippleDESCSP text results.
 */
using belnetor.Extensions.Data.Encryption;

namespace belnetor.Mde.Next.Data
{
    public class MdeConfigItem
    {
        public string Tree => "mdenext";
        public string Token => "config";
        public string Property => "settings";

        public string Value { get; set; } = "";

        public void Encrypt()
        {
            Value = TrippleDESCSP.EncryptText(Value);
        }
        public void Decrypt()
        {
            Value = TrippleDESCSP.DecryptText(Value);
        }
    }
}
