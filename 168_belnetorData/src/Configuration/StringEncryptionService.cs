/*
 * Turns a string into one self-contained byte array and back. EncryptAsync puts the salt and IV in
 * front of the cipher text, so DecryptAsync needs only the passphrase. Both go through CreateAes,
 * so the same passphrase and salt always give the same key.
 */
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading.Tasks;

namespace belnetor.Data.Configuration
{
    /// <summary>
    /// Encrypts text with AES; the key is derived from a passphrase (PBKDF2) with a random salt.
    /// Layout of the result: salt (16 bytes), IV (16 bytes), cipher text.
    /// </summary>
    public class StringEncryptionService
    {
        private const int SaltSize = 16;
        /// <summary>
        /// The iteration count is not written into the output, so changing it makes all data
        /// encrypted earlier undecryptable.
        /// </summary>
        private const int Iterations = 10000;

        public async Task<byte[]> EncryptAsync(string clearText, string passphrase)
        {
            var salt = new byte[SaltSize];
            using (var rng = RandomNumberGenerator.Create())
            {
                // Each call gets a fresh salt, so encrypting the same text twice gives different
                // keys and different bytes.
                rng.GetBytes(salt);
            }
            using var aes = CreateAes(passphrase, salt);
            aes.GenerateIV();
            using var output = new MemoryStream();
            output.Write(salt, 0, salt.Length);
            // Salt, then IV, are written before the cipher text, in the order DecryptAsync reads
            // them back.
            output.Write(aes.IV, 0, aes.IV.Length);
            using (var crypto = new CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write))
            {
                // Null is encrypted as an empty string, so decrypting it gives "" rather than
                // null.
                var data = Encoding.UTF8.GetBytes(clearText ?? "");
                await crypto.WriteAsync(data, 0, data.Length);
                crypto.FlushFinalBlock();
            }
            return output.ToArray();
        }

        public async Task<string> DecryptAsync(byte[] encrypted, string passphrase)
        {
            var salt = new byte[SaltSize];
            var iv = new byte[16];
            using var input = new MemoryStream(encrypted);
            // Input shorter than 32 bytes fails here, before any key is derived.
            if (input.Read(salt, 0, salt.Length) != salt.Length || input.Read(iv, 0, iv.Length) != iv.Length)
            {
                throw new CryptographicException("Encrypted data too short");
            }
            using var aes = CreateAes(passphrase, salt);
            aes.IV = iv;
            using var crypto = new CryptoStream(input, aes.CreateDecryptor(), CryptoStreamMode.Read);
            using var reader = new StreamReader(crypto, Encoding.UTF8);
            return await reader.ReadToEndAsync();
        }

        private static Aes CreateAes(string passphrase, byte[] salt)
        {
            var aes = Aes.Create();
            using var kdf = new Rfc2898DeriveBytes(passphrase, salt, Iterations);
            // A 32-byte key selects AES-256; mode and padding stay at the Aes defaults on both
            // sides.
            aes.Key = kdf.GetBytes(32);
            return aes;
        }
    }
}
