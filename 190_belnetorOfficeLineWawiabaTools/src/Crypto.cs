/*
 * Turns text into a Base64 string that holds a random 16-byte salt followed by the AES ciphertext,
 * and turns such a string back into text. Encrypt and Decrypt both get their cipher from
 * CreateAes, which derives key and IV from the password and the salt. The salt stored in front of
 * the data is therefore all Decrypt needs besides the password.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace belnetor.OfficeLine.Wawi.abaTools
{
    /// <summary>
    /// Encrypts a text with a password (AES, key derived from the password with a random salt) and decrypts it again, as
    /// 015's device registration stores machine ids. Text written by another implementation does not decrypt.
    /// </summary>
    public static class Crypto
    {
        private const int SaltSize = 16;

        public static string Encrypt(string text, string password)
        {
            var salt = new byte[SaltSize];
            using (var rng = RandomNumberGenerator.Create()) rng.GetBytes(salt);
            using (var aes = CreateAes(password, salt))
            using (var output = new MemoryStream())
            {
                output.Write(salt, 0, salt.Length);
                // The CryptoStream is disposed before output.ToArray, so its final padded block is
                // already written when the bytes are read.
                using (var cs = new CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write))
                {
                    var bytes = Encoding.UTF8.GetBytes(text ?? string.Empty);
                    cs.Write(bytes, 0, bytes.Length);
                }
                return Convert.ToBase64String(output.ToArray());
            }
        }

        public static string Decrypt(string text, string password)
        {
            var data = Convert.FromBase64String(text);
            // The first 16 bytes are the salt, so shorter data cannot hold one. With a wrong
            // password, decryption may fail at the padding check with a CryptographicException.
            if (data.Length < SaltSize) throw new CryptographicException("Encrypted data too short");
            var salt = new byte[SaltSize];
            Array.Copy(data, salt, SaltSize);
            using (var aes = CreateAes(password, salt))
            using (var input = new MemoryStream(data, SaltSize, data.Length - SaltSize))
            using (var cs = new CryptoStream(input, aes.CreateDecryptor(), CryptoStreamMode.Read))
            using (var reader = new StreamReader(cs, Encoding.UTF8))
                return reader.ReadToEnd();
        }

        private static Aes CreateAes(string password, byte[] salt)
        {
            var aes = Aes.Create();
            // PBKDF2 runs with 10000 rounds. The 32-byte key (AES-256) and the 16-byte IV come
            // from one derivation, so every new salt changes both. A null password counts as
            // empty.
            using (var kdf = new Rfc2898DeriveBytes(password ?? string.Empty, salt, 10000))
            {
                aes.Key = kdf.GetBytes(32);
                aes.IV = kdf.GetBytes(16);
            }
            return aes;
        }
    }
}
