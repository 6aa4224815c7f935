/*
 * Reads and writes the XML files exchanged with the scale. An outgoing order is serialized as an
 * ORDER element inside a wrapper element named by SysTecProjectName. Incoming weighing files yield
 * one OrderIn for each "Sample" element, and statistics files yield the first "Statistik" element.
 * Each file is read completely into a string before parsing. Statistik, OrderIn and OrderOut are
 * the data shapes mapped to the XML elements, and Statistik and OrderIn also serve as the database
 * row models.
 */
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.Serialization;

namespace belnetor.Sage100.Wawi.Waage
{
    public class VerpackVTools
    {
        /// <summary>
        /// Element name of the wrapper that encloses the records in both directions.
        /// </summary>
        private const string SysTecProjectName = "MW18-21649";

        //order-in
        private const string OrderInName = "Sample";

        //statistik
        private const string StatistikTag = "Statistik";
        #region Methoden

        /// <summary>
        /// The reader is closed before parsing starts, so the file is not held open while the XML
        /// is processed.
        /// </summary>
        private static string GetStringFileContent(string fileName)
        {
            using (StreamReader sr = new StreamReader(fileName))
                return sr.ReadToEnd();
        }

        #region aus SysTecSystem 

        /// OUT START
        /// <summary>
        /// Order Serialize
        /// </summary>
        /// <param name="order"></param>
        /// <param name="path"></param>
        public static void SerializeOrderOut(OrderOut order, string path)
        {
            try
            {
                XmlSerializer serializer = new XmlSerializer(order.GetType());

                // no namespace
                XmlSerializerNamespaces namespaces = new XmlSerializerNamespaces();
                // An empty prefix mapped to an empty namespace keeps the default xsi and xsd
                // declarations out of the output.
                namespaces.Add("", "");



                using (XmlWriter writer = XmlWriter.Create(path, new XmlWriterSettings() { NewLineOnAttributes = true, Indent = true }))
                {

                    // The wrapper is written by hand around the serialized object, giving the
                    // shape wrapper > ORDER > fields.
                    writer.WriteStartElement(SysTecProjectName);
                    serializer.Serialize(writer, order, namespaces);
                    writer.WriteEndElement();
                }
            }
            catch (System.Exception ex)
            {
                // Any error is replaced by a new exception whose message holds the target path and
                // the original message.
                throw new System.Exception(("Error OrderOut Serializing, Path:'" + path + "'. ") + ex.Message);
            }
        }

        /// OUT END

        /// IN START
        /// <summary>
        /// OrderIn Deserialize
        /// </summary>
        public static List<OrderIn> GetOrderInList(string path, string fileName)
        {
            List<OrderIn> result = new List<OrderIn>();

            path = Path.Combine(path, fileName);

            using (StringReader stringReader = new StringReader(GetStringFileContent(path)))
            {
                using (XmlReader reader = XmlReader.Create(stringReader))
                {
                    while (reader.Read())
                    {
                        // The wrapper is stepped into, not skipped, so the loop goes on into its
                        // child elements.
                        if (reader.NodeType == XmlNodeType.Element && reader.LocalName == SysTecProjectName)
                        {
                            continue;
                        }
                        else if (reader.NodeType == XmlNodeType.Element && reader.LocalName == OrderInName)
                        {
                            var xmlSerializer = new XmlSerializer(typeof(OrderIn));
                            xmlSerializer.UnknownElement += new XmlElementEventHandler(Serializer_UnknownElement);

                            // Each Sample element is deserialized from its own subtree into one
                            // OrderIn; a file without Sample elements gives an empty list.
                            result.Add((OrderIn)xmlSerializer.Deserialize(reader.ReadSubtree()));
                        }
                    }

                    reader.Close();
                }
            }

            return result;
        }

        /// <summary>
        /// Does nothing, so elements without a matching property are dropped and do not stop
        /// deserialization.
        /// </summary>
        private static void Serializer_UnknownElement(object sender, XmlElementEventArgs e)
        {

        }

        /// <summary>
        /// Statistik Deserialize
        /// </summary>
        /// <param name="path"></param>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public static Statistik GetStatistic(string path, string fileName)
        {
            // Returned unchanged, with all defaults, when the file has no Statistik element.
            Statistik result = new Statistik();

            path = Path.Combine(path, fileName);

            using (StringReader stringReader = new StringReader(GetStringFileContent(path)))
            {
                using (XmlReader reader = XmlReader.Create(stringReader))
                {
                    while (reader.Read())
                    {
                        if (reader.NodeType == XmlNodeType.Element && reader.LocalName == SysTecProjectName)
                        {
                            continue;
                        }
                        else if (reader.NodeType == XmlNodeType.Element && reader.LocalName == StatistikTag)
                        {
                            var xmlSerializer = new XmlSerializer(typeof(Statistik));
                            xmlSerializer.UnknownElement += new XmlElementEventHandler(Serializer_UnknownElement);

                            // Only the first Statistik element is read; any later ones are
                            // ignored.
                            return (Statistik)xmlSerializer.Deserialize(reader.ReadSubtree());
                        }
                    }

                    reader.Close();
                }
            }

            return result;
        }

        public static void BackUpFile(string path, string filename, string orderNo)
        {
            try
            {
                string backupPath = Path.Combine(path, "Archiv");
                if (!Directory.Exists(backupPath)) Directory.CreateDirectory(backupPath);

                // The extension is always set to .xml; for example "Gewichte.csv" with orderNo
                // "123" becomes "Archiv\Gewichte_123.xml". File.Move throws if that name already
                // exists.
                string newFileName = $"{Path.GetFileNameWithoutExtension(filename)}_{orderNo}.xml";
                File.Move(Path.Combine(path, filename), Path.Combine(backupPath, newFileName));
            }
            catch
            {
                throw;
            }
        }

        ///IN ENDE
        #endregion

        #endregion
    }

    /// <summary>
    /// The property names double as XML element names and as columns of the statistics insert;
    /// Mandant is not read from the file but set by VerpackVData.Insert.
    /// </summary>
    public class Statistik
    {
        public short Mandant { get; set; }
        public string OrderNo { get; set; }
        public string ChargeNo { get; set; }
        public int MachineNo { get; set; }

        public string Product_No { get; set; }
        public string Product_Name { get; set; }
        public decimal Product_Target { get; set; }

        public decimal Tare { get; set; }
        public TareMode Taremode { get; set; }

        public decimal TU2 { get; set; }
        public decimal TU1 { get; set; }
        public decimal TO1 { get; set; }
        public decimal TO2 { get; set; }

        public int Decimals { get; set; }
        public string Unit { get; set; }

        public decimal TU1P { get; set; }
        public decimal TU2P { get; set; }

        public int TU2Cnt { get; set; }
        public int TU1Cnt { get; set; }
        public int OkCnt { get; set; }
        public int TO1Cnt { get; set; }
        public int TO2Cnt { get; set; }
        public int TotCnt { get; set; }
        public int NVCnt { get; set; }

        public decimal TotWgt { get; set; }
        public decimal Average { get; set; }
        public decimal Sigma { get; set; }
        public decimal MaxWgt { get; set; }
        public decimal MinWgt { get; set; }
        public string Result { get; set; }
    }

    /// <summary>
    /// Mandant is set on insert; the other properties are filled from the child elements of the
    /// same name in a Sample element.
    /// </summary>
    [XmlRoot("Sample")]
    public class OrderIn
    {
        public short Mandant { get; set; }
        public string OrderNo { get; set; }
        public int MachineNo { get; set; }
        public string ChargeNo { get; set; }

        public string Product_No { get; set; }
        public string Product_Name { get; set; }
        public decimal Product_Target { get; set; }

        public decimal Gross { get; set; }
        public decimal Tare { get; set; }
        public decimal Net { get; set; }

        public decimal Dev { get; set; }
        public int Decimals { get; set; }
        public string Unit { get; set; }

        public string Zone { get; set; }
        public string Zeitpunkt { get; set; }

        public int AlibiNr { get; set; }
    }

    /// <summary>
    /// Weight values are filled in grams by VerpackVHelper.GetOrderOut.
    /// </summary>
    [XmlRoot("ORDER")]
    public class OrderOut
    {
        public int WaageId { get; set; }
        public string IdentNo { get; set; }
        public string OrderNo { get; set; }
        public decimal OrderTarget { get; set; }
        public string ChargeNo { get; set; }
        public int Product_No { get; set; }
        public string Product_Name { get; set; }
        public decimal Product_Target { get; set; }
        public decimal Tare { get; set; }
        public TareMode Taremode { get; set; }
        public decimal TU2 { get; set; }
        public decimal TU1 { get; set; }
        public decimal TO1 { get; set; }
        public decimal TO2 { get; set; }
        public string Unit { get; set; }
        public int Tracks { get; set; }
    }
}
