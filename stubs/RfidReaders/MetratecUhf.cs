// Stand-in for the metraTec UHF reader SDK (UHFdevices, DeskID UHF): reading raises DataReadEvent once per tag in the
// field (RfidField) and queues the tag; writing the EPC rewrites every tag in the field.
using System;
using System.Collections.Generic;
using RfidReaders;

namespace UHFdevices
{
    public class RfidTag
    {
        public string EPC;
        public string TID;

        public override bool Equals(object obj) { return obj is RfidTag t && t.EPC == EPC && t.TID == TID; }
        public override int GetHashCode() { return (EPC ?? "").GetHashCode() ^ (TID ?? "").GetHashCode(); }
    }

    public class DeskID_UHF : IDisposable
    {
        private readonly string _port;
        private bool _field;
        private readonly Queue<RfidTag> _read = new Queue<RfidTag>();
        private readonly Queue<RfidTag> _written = new Queue<RfidTag>();

        public event EventHandler DataReadEvent;

        public DeskID_UHF(string port, string mode)
        {
            if (string.IsNullOrEmpty(port)) throw new InvalidOperationException("no port given");
            _port = port;
        }

        public void RFFieldEnabled(bool on) { _field = on; }

        public void ReadDataFromTag(string memBank, int start, int length, bool single, bool tidOnly)
        {
            if (!_field) return;
            var tags = RfidField.Read(_port);
            for (int i = 0; i < tags.Count; i++)
            {
                // The TID is made up from the tag's place in the field, where a real reader
                // reports the TID held in the tag's memory.
                _read.Enqueue(new RfidTag { EPC = tags[i].Epc, TID = "TID" + i });
                DataReadEvent?.Invoke(this, EventArgs.Empty);
            }
        }

        public RfidTag FetchNextTagRead() { return _read.Dequeue(); }

        public void WriteDataOnTag(string memBank, string data, int start, bool single, bool lockTag)
        {
            if (!_field) return;
            var tags = RfidField.Read(_port);
            for (int i = 0; i < tags.Count; i++)
            {
                RfidField.WriteEpc(_port, i, data);
                _written.Enqueue(new RfidTag { EPC = data, TID = "TID" + i });
            }
        }

        public RfidTag FetchNextTagWritten() { return _written.Count > 0 ? _written.Dequeue() : null; }

        public void EmptyWrittenTagQueue() { _written.Clear(); }

        public void Dispose() { _field = false; }
    }
}
