// Stand-in for the Renlarex host type Renlarex.Shared.RealTimeData.Common.Printing.PrintDocuments: the documents of the print
// dialog's settings, read from and written to the dialog's JSON.
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization.Json;
using System.Text;

namespace Renlarex.Shared.RealTimeData.Common.Printing
{
    public class PrintDocuments : List<PrintDocument>
    {
        private static DataContractJsonSerializer Serializer => new DataContractJsonSerializer(typeof(List<PrintDocument>));

        public void LoadFromJSONString(string json)
        {
            Clear();
            if (string.IsNullOrWhiteSpace(json)) return;
            using (var stream = new MemoryStream(Encoding.UTF8.GetBytes(json)))
                AddRange((List<PrintDocument>)Serializer.ReadObject(stream));
        }

        public string ToJSONString()
        {
            using (var stream = new MemoryStream())
            {
                Serializer.WriteObject(stream, new List<PrintDocument>(this));
                return Encoding.UTF8.GetString(stream.ToArray());
            }
        }
    }
}
