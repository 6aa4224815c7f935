/*
 * Builds a 28-character SSCC-96 text from a company prefix read for manId and from a pallet id,
 * after checking the prefix. The prefix length decides how many digits the zero-padded serial
 * gets.
 */
using System;

using System.Data;

using belnetor.Shared.Data;

namespace belnetor.RENROZO.Paletten.Data
{
    public static class RFID
    {
        private const int ManPropCompanyPrefix = 250203946;

        public static string GenerateSSCC96(IDbConnection conn,
            IDbTransaction trans, short manId, int palId)
        {
            string companyPrefix = MandantPropertyManager
                .GetValue(conn, trans, manId,
                    ManPropCompanyPrefix, (string)null);
            // A missing or empty prefix returns null instead of throwing.
            if (string.IsNullOrEmpty(companyPrefix))
                return null;
            ValidateCompanyPrefix(companyPrefix);
            
            // The prefix and the serial always share 17 digits: a 7-digit prefix gives partition 5
            // and a 10-digit serial.
            int partition = 12 - companyPrefix.Length;
            string sNr = GetSerialNumber(palId, partition);


            // The parts are joined as decimal text: 49, 2, the partition digit, the prefix, the
            // serial, then seven zeros.
            string sRfidSscc96 = $"{RfidSscc96Header}{RfidSscc96FilterValue}{partition}{companyPrefix}{sNr}{"0000000"}";

            return sRfidSscc96;
        }

        private static string GetSerialNumber(int palId, int partition)
        {
            // The serial field is this many digits wide, filled with leading zeros. Partition 0
            // gives 5, so palId 123 becomes "00123".
            int bytes = 5 + partition;
            // With a width of 5, palId 123456 throws and reports that 1 more digit is needed.
            if ((bytes) < palId.ToString().Length)
                throw new ArgumentException($"Not enougth bytes for serial number please check Company Name prefix. {palId.ToString().Length - bytes} more bytes required");
            //PreFill with 0
            return palId.ToString().PadLeft(bytes, '0');
        }

        public static bool ValidateCompanyPrefix(string companyPrefix)
        {
            // A failed parse leaves 0, so non-numeric and all-zero prefixes both throw here.
            long.TryParse(companyPrefix, out long zCPre);
            if (zCPre == 0)
                throw new ArgumentException("RFID Unternehmens-Präfix muss ein Zahlenwert sein!");
            if (companyPrefix.Length < 6 || companyPrefix.Length > 12)
                throw new ArgumentException("RFID Unternehmens-Präfix muss mindestens 6 Zeichen enthalten (max. 12)!");
            return true;
        }

        private const int RfidSscc96Header = 49;
        private const int RfidSscc96FilterValue = 2;
    }
}
