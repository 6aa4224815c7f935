/*
 * Converts between semicolon-separated text lines and raw data, using Windows code page 1252 in
 * both directions. One method reads a stream into rows split on ';'. The others encode a list of
 * lines into a byte array or a MemoryStream, ending each line with Environment.NewLine.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.IO;

namespace belnetor.Sage100.Wawi.AbsatzplanKI.Tools
{  
    public static class ConvertHelper
    {
        public static System.Collections.Generic.List<string[]> ConvertMemoryStream2List(System.IO.MemoryStream memoryStream)
        {
            try
            {
                Encoding encutf = Encoding.GetEncoding(1252);

                List<string> ausgabe = new List<string>();
                // Reading starts at the stream's current position, and the reader is never
                // disposed, so the caller's stream stays open.
                StreamReader streamReader = new StreamReader(memoryStream, encutf);
                while (!streamReader.EndOfStream)
                {
                    ausgabe.Add(streamReader.ReadLine());
                }
                string[] ausgabeArray = ausgabe.ToArray();
                // Splitting ignores quoting, and an empty line becomes a one-element array holding
                // an empty string.
                List<string[]> resultSplit = ausgabeArray.Select(x => x.Split(';')).ToList();
                return resultSplit;
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public static MemoryStream ConvertList2MemoryStream(List<string> zeilen)
        {
            try
            {
                // The MemoryStream wraps the encoded bytes at position 0 and cannot grow beyond
                // them.
                return new MemoryStream(ConvertList2ByteArray(zeilen));
            }
            catch (Exception ex)
            {
                throw;
            }
        }

        public static byte[] ConvertList2ByteArray(List<string> zeilen)
        {
            byte[] byteData;
            try
            {
                // Every line gets a newline appended, including the last; on Windows ["a","b"]
                // encodes as "a\r\nb\r\n".
                byteData = zeilen.SelectMany(z => Encoding.GetEncoding(1252).GetBytes(z + Environment.NewLine)).ToArray();
            }
            catch (Exception ex)
            {
                throw;
            }
            return byteData;
        }
    }
}
