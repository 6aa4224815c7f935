// Stand-in for the radio field of an RFID reader (the CAEN and metraTec SDK stand-ins beside it share it): the tags
// lying on the reader at port P are the lines of $BELNETOR_RFID_DIR/P.tags (default folder ./rfid), one tag a line:
// "EPC[;Protocol]" (Protocol a CAENRFIDProtocol name, default CAENRFID_PROTOCOL_EPC_C1G2). Writing a tag's EPC
// rewrites its line.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace RfidReaders
{
    public class RfidFieldTag
    {
        public string Epc;
        public string Protocol;
    }

    public static class RfidField
    {
        public static string FileOf(string port)
        {
            var dir = Environment.GetEnvironmentVariable("BELNETOR_RFID_DIR");
            if (string.IsNullOrEmpty(dir)) dir = "rfid";
            var name = string.Concat((port ?? "").Select(c => char.IsLetterOrDigit(c) ? c : '_'));
            return Path.Combine(dir, name + ".tags");
        }

        public static List<RfidFieldTag> Read(string port)
        {
            var file = FileOf(port);
            if (!File.Exists(file)) return new List<RfidFieldTag>();
            return File.ReadAllLines(file).Where(l => l.Trim().Length > 0).Select(l =>
            {
                var parts = l.Trim().Split(';');
                return new RfidFieldTag { Epc = parts[0], Protocol = parts.Length > 1 ? parts[1] : null };
            }).ToList();
        }

        public static void WriteEpc(string port, int index, string epc)
        {
            var tags = Read(port);
            if (index < 0 || index >= tags.Count) throw new InvalidOperationException("tag left the field");
            tags[index].Epc = epc;
            File.WriteAllLines(FileOf(port), tags.Select(t => t.Protocol == null ? t.Epc : t.Epc + ";" + t.Protocol));
        }
    }
}
