// Stand-in for the CAEN RFID SDK (com.caen.RFIDLibrary): a reader connected on RS232/USB with one logical source
// that inventories the tags in the field (RfidField) and writes tag data as the EPC text.
using System;
using System.Linq;
using System.Text;
using RfidReaders;

namespace com.caen.RFIDLibrary
{
    public enum CAENRFIDPort { CAENRFID_RS232, CAENRFID_USB, CAENRFID_TCP }

    public enum CAENRFIDProtocol { CAENRFID_PROTOCOL_ISO18000_6B, CAENRFID_PROTOCOL_EPC119, CAENRFID_PROTOCOL_EPC_C1G2 }

    public class CAENRFIDException : Exception
    {
        public CAENRFIDException(string message) : base(message) { }
    }

    public class CAENRFIDReader : IDisposable
    {
        private string _port;

        public void Connect(CAENRFIDPort port, string address)
        {
            if (string.IsNullOrEmpty(address)) throw new CAENRFIDException("no port given");
            _port = address;
        }

        public void Disconnect()
        {
            if (_port == null) throw new CAENRFIDException("reader not connected");
            _port = null;
        }

        public CAENRFIDLogicalSource[] GetSources()
        {
            if (_port == null) throw new CAENRFIDException("reader not connected");
            return new[] { new CAENRFIDLogicalSource(_port) };
        }

        public void Dispose() { _port = null; }
    }

    public class CAENRFIDTag
    {
        internal int Index;
        internal CAENRFIDProtocol Protocol;
        public string EPC;

        public new CAENRFIDProtocol GetType() { return Protocol; }
    }

    public class CAENRFIDLogicalSource
    {
        private readonly string _port;

        internal CAENRFIDLogicalSource(string port) { _port = port; }

        public CAENRFIDTag[] InventoryTag()
        {
            return RfidField.Read(_port).Select((t, i) => new CAENRFIDTag
            {
                Index = i,
                EPC = t.Epc,
                Protocol = t.Protocol == null ? CAENRFIDProtocol.CAENRFID_PROTOCOL_EPC_C1G2 : (CAENRFIDProtocol)Enum.Parse(typeof(CAENRFIDProtocol), t.Protocol)
            }).ToArray();
        }

        public void WriteTagData(CAENRFIDTag tag, short address, short length, byte[] data)
        {
            // Address is ignored: the first length bytes become the whole EPC as ASCII text,
            // whereas the CAEN library writes them to tag memory at that address.
            RfidField.WriteEpc(_port, tag.Index, Encoding.ASCII.GetString(data, 0, Math.Min(length, data.Length)));
        }

        public void WriteTagData_EPC_C1G2(CAENRFIDTag tag, short memBank, short address, short words, byte[] data)
        {
            // Memory bank and address are likewise ignored here.
            RfidField.WriteEpc(_port, tag.Index, Encoding.ASCII.GetString(data, 0, Math.Min(words * 2, data.Length)));
        }
    }
}
