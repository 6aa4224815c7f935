using Renlarex.Core.Tools;
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using System;
using System.Linq;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten
{
    /// <summary>
    /// Builds and splits SSCC-96 codes as a 28-digit decimal string. It consists of header (2),
    /// filter (1), partition (1), company prefix and serial number together (17), and unallocated
    /// digits (7).
    /// </summary>
    public class RFID
    {
        private const int _rfid_SSCC_96_HEADER = 49;
        private const int _rfid_SSCC_96_FILTERVALUE = 2;

        /// <summary>
        /// Generation of an SSCC-96 RFID-Code based upon the pallet id
        /// </summary>
        /// <param name="man">mandantobject from current environment</param>
        /// <param name="palId">palettenId for whom the rfidcode should be generated</param>
        /// <param name="errors">optional </param>
        public string GetRFID_SSCC96(Mandant man, int palId, ApplicationStateInfo errors = null)
        {
            var rfid_SSCC_96_Header = ConversionHelper.ToString(_rfid_SSCC_96_HEADER);
            var rfid_SSCC_96_FilterValue = ConversionHelper.ToString(_rfid_SSCC_96_FILTERVALUE);
            string partitionToString;
            // Without a company prefix (setting 250203946) no code is generated and no error is
            // added.
            string companyPrefix = ConversionHelper.ToString(man.PropertyManager.GetValue(250203946));

            if (string.IsNullOrEmpty(companyPrefix))
                return string.Empty;

            if (!ValidateCompanyPrefix_SSCC96(companyPrefix, errors))
            {
                // A local error object is used when none is passed in, so the message never
                // reaches the caller.
                if (errors == null)
                    errors = new ApplicationStateInfo();

                errors.AppendError(1, "RFID Unternehmens-Präfix ist ungültig!");
                return string.Empty;
            }

            // The partition is 12 minus the prefix length, and the serial number gets the
            // remaining digits. For example, a 7-digit prefix gives partition 5 and a 10-digit
            // serial number.
            partitionToString = ConversionHelper.ToString(12 - companyPrefix.Length);
            // When the pallet id is too long, GetSerialNumber returns empty and the result is
            // shorter than 28 digits.
            string serialNumberString = GetSerialNumber(palId, Convert.ToInt16(partitionToString), errors);
            string rfid_SSCC_96_Unallocated = "0000000"; // 7 Nullen

            return $"{rfid_SSCC_96_Header}" + $"{rfid_SSCC_96_FilterValue}" +
                $"{partitionToString}" + companyPrefix + serialNumberString + rfid_SSCC_96_Unallocated;
        }

        /// <summary>
        /// Dekodierung eines RFID_SSCC96 Codes
        /// </summary>
        /// <param name="RFID_SSCC96">SSCC96 Code der de codiert werden soll</param>
        /// <param name="header">1,2 StellenGS1 8 byte header</param>
        /// <param name="filterValue">3. Stelle Wert der für den Tag Codierungsbit &amp; Filter verwendet</param>
        /// <param name="partition">4. Stelle Wert (7 Values möglich) - codiert die Stellenanzahl innerhalb des Code für den UnternehmensPrefix vs. SeriennummerPrefix</param>
        /// <param name="companyPrefix">UnternehmensPräfix, Stelle 5 bis zur in Partition ermittelten Stelle (Partition-Value/Stelle 4 + 4 (da Stelle 1-4 immer für Header,Filter, Partition verwendet wird)</param>
        /// <param name="serialNumber">restliche Stellen im 96-Bit RFIDCode nach Unternehmens-Präfixstellen</param>
        /// <param name="unallocated">Ungebundene Stellen</param>
        /// <param name="errors">Fehlerausgabe</param>
        public void ParseRFID_SSCC96(string RFID_SSCC96, ref string header, ref string filterValue, ref string partition, ref string companyPrefix, ref string serialNumber, ref string unallocated, ApplicationStateInfo errors = null)
        {
            try
            {
                if (errors == null)
                    errors = new ApplicationStateInfo();

                if (!IsNumeric(RFID_SSCC96))
                {
                    errors.AppendError(5, "RFID must be signed Integer Value");
                    return;
                }

                // The length is checked after the numeric test, so a non-numeric input always
                // reports error 5.
                if (RFID_SSCC96.Length != 28)
                {
                    errors.AppendErrorWithSource(4, " Unknown format RFID $1", this.GetType().Name, RFID_SSCC96);
                    return;
                }

                header = RFID_SSCC96.Left(2);
                filterValue = RFID_SSCC96.Substring(2, 1);

                if (ConversionHelper.ToInt16(filterValue) > 8)
                {
                    errors.AppendErrorWithSource(5, " RFID can not be decoded as an SSCC-96 (Invalid Filter Value)", RFID_SSCC96);
                    return;
                }

                partition = RFID_SSCC96.Substring(3, 1);
                if (ConversionHelper.ToInt16(partition) >= 7)
                {
                    errors.AppendErrorWithSource(5, " RFID can not be decoded as an SSCC-96 (Invalid Partition Value)", RFID_SSCC96);
                    return;
                }

                // Partition 0 to 6 gives a prefix of 12 down to 6 digits. Prefix and serial number
                // together always fill positions 4 to 20.
                var pre = 12 - ConversionHelper.ToInt16(partition);
                companyPrefix = RFID_SSCC96.Substring(4, pre);
                serialNumber = RFID_SSCC96.Substring(4 + pre, 17 - pre);
                unallocated = RFID_SSCC96.Substring(21, 7);
            }
            catch (Exception)
            {
                throw;
            }
        }

        /// <summary>
        /// string-Länge des Unternehmens-Präfix muss zwischen 6 - 12 Stellen sein
        /// </summary>
        /// <param name="companyPrefix">Unternehmenspräfix</param>
        /// <param name="errors">Verarbeitungsmeldungen</param>
        public bool ValidateCompanyPrefix_SSCC96(string companyPrefix, ApplicationStateInfo errors = null)
        {
            if (errors == null)
                errors = new ApplicationStateInfo();

            // char.IsNumber accepts Unicode digits other than 0 to 9 as well.
            if (!IsNumeric(companyPrefix))
                errors.AppendError(1, "RFID Unternehmens-Präfix muss ein Zahlenwert sein!");
            else if (companyPrefix.Length < 6 | companyPrefix.Length > 12)
                errors.AppendError(2, "RFID Unternehmens-Präfix muss mindestens 6 Zeichen enthalten (max. 12)!");
            else
                return true;

            return false;
        }

        private string GetSerialNumber(int palId, short partition, ApplicationStateInfo errors)
        {
            var serialNumber = string.Empty;
            // This simplifies to 5 + partition, so partition 0 gives 5 digits and partition 6
            // gives 11.
            var requiredSerialNumberSize = 17 - (12 - partition);

            if (requiredSerialNumberSize < Convert.ToString(palId).Length)
            {
                if (errors == null)
                    errors = new ApplicationStateInfo();

                errors.AppendError(3, "Not enougth bytes for serial number please check Company Name prefix. $1 more bytes required", Convert.ToString(palId).Length-requiredSerialNumberSize);
                return string.Empty;
            }
            
            for (int i = 1; i <= requiredSerialNumberSize; i++)
                serialNumber += "0";
            
            // A format string of zeros pads the id with leading zeros to the required width. For
            // example, 42 with width 5 gives "00042".
            return palId.ToString(serialNumber);
        }

        private bool IsNumeric(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return false;

            return value.All(char.IsNumber);
        }
    }
}
