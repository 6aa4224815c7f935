using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace belnetor.Extensions.Data.Encryption
{
    public static class TrippleDESCSP
    {
        #region public functions

        // *** ENCRYPT Text
        // I make assumption that the text will most likely be short
        // so that returning a string is reasonable. For encrypting
        // very large strings a Stream interface would be more appropriate
        // as well as chaining of the encryption and Base64 conversion
        // Key and IV are the deployment's own (Base64, 24 and 8 bytes), given by the environment
        // variables BELNETOR_TRIPLEDES_KEY and BELNETOR_TRIPLEDES_IV.
        static readonly byte[] Key = Convert.FromBase64String(Environment.GetEnvironmentVariable("BELNETOR_TRIPLEDES_KEY") ?? "PLACEHOLDER_BASE64_KEY");
        static readonly byte[] IV = Convert.FromBase64String(Environment.GetEnvironmentVariable("BELNETOR_TRIPLEDES_IV") ?? "PLACEHOLDER_BASE64_IV");

        public static string EncryptText(string data)
        {

            if (string.IsNullOrWhiteSpace(data))
                return string.Empty;

            try
            {
                // Create the Crypto service provider and a Memory stream
                // that will hold the encrypted bits

                using (MemoryStream ms = new MemoryStream())
                {
                    TripleDESCryptoServiceProvider TCSP = new TripleDESCryptoServiceProvider();


                    // Create the Crypto Stream that writes encrypted data
                    // to the MemoryStream
                    CryptoStream cs = new CryptoStream(ms, TCSP.CreateEncryptor(Key, IV), CryptoStreamMode.Write);
                    // convert the incoming text to a byte buffer
                    byte[] buffer = new UnicodeEncoding(true, false).GetBytes(data);

                    // write the buffer to the stream
                    // which encrypts it to the memory stream
                    cs.Write(buffer, 0, buffer.Length);
                    cs.FlushFinalBlock();

                    // retrieve the bytes from the memory 
                    // stream and convert to Base64 string
                    byte[] result = ms.ToArray();
                    cs.Close();

                    return Convert.ToBase64String(result);
                }
            }
            catch
            {
                throw;
            }
        }

        /// <summary>
        /// This function decryps a text value
        /// </summary>
        /// <param name="Data">Data to decrypt</param>
        /// <returns>Decrypted data</returns>
        public static string DecryptText(string Data)
        {
            if (Data == string.Empty || Data == null)
                return string.Empty;

            try
            {
                byte[] rawBytes = Convert.FromBase64String(Data);

                MemoryStream ms = new MemoryStream(rawBytes);

                TripleDESCryptoServiceProvider TCSP = new TripleDESCryptoServiceProvider();



                // Create the Crypto Stream that reads the incoming 
                // encrypted data into the MemoryStream

                CryptoStream cs = new CryptoStream(ms, TCSP.CreateDecryptor(Key, IV), CryptoStreamMode.Read);

                byte[] buffer = new byte[ms.Length];
                // a crypto stream may hand out fewer bytes than asked for (one block per call): read to the end
                int bytesRead = 0, n;
                while (bytesRead < buffer.Length && (n = cs.Read(buffer, bytesRead, buffer.Length - bytesRead)) > 0) bytesRead += n;

                int readBytes = buffer.Length;
                for (int i = buffer.Length; i > -1; i--)
                {
                    if (i > 0 && buffer[i - 1] == 0)
                    {
                        if (buffer[i - 1] == 0)
                            readBytes--;
                    }
                    else
                        break;
                }

                // retrieve the byte buffer from the 
                // memory stream and convert it back
                // a string and return it
                return new UnicodeEncoding(true, false).GetString(buffer, 0, readBytes);
            }
            catch
            {
                throw;
            }
        }
        #endregion

    }

}
