/*
 * Converts between an 8-byte timestamp and the hyphenated hex text that BitConverter.ToString
 * produces, for example "00-00-00-00-00-00-07-D1".
 */
using System;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Wawi.RENROZO.Paletten.RealTimeData.Helper
{
    public static class Tools
    {
        public static byte[] ConvertTimestampStringToByteArray(string timestamp)
        {
            // The array is always 8 bytes, so fewer hex parts leave the remaining bytes zero.
            byte[] retVal = new byte[8]; 

            int position = 0;

            var split = timestamp.Split('-');
            foreach (var s in split)
            {
                Int32 num = Convert.ToInt32(s, 16);
                int numr = ConversionHelper.ToInt32(num);

                retVal[position] = ConversionHelper.ToByte(numr); 
                position++;
            }

            return retVal;
        }

        public static string ConvertTimestampByteArrayToString(byte[] timestamp)
        {
            // Null is treated as 8 zero bytes, so the result is never null.
            if (timestamp == null)
                timestamp = new byte[8];

            string retVal = BitConverter.ToString(timestamp);

            return retVal;
        }

      
    }

}
