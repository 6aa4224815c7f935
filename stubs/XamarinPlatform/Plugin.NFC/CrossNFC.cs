// Stand-in for Plugin.NFC (NFC tag reader plugin, not served by NuGet here): a reader with no
// hardware. A test or example presents a tag with NfcReader.PresentTag; while listening, the
// reader raises OnMessageReceived like a real tag read.
using System.Collections.Generic;
using System.Linq;

namespace Plugin.NFC
{
    public delegate void NdefMessageReceivedEventHandler(ITagInfo tagInfo);

    public interface INFC
    {
        event NdefMessageReceivedEventHandler OnMessageReceived;
        bool IsListening { get; }
        void StartListening();
        void StopListening();
    }

    public class NFCNdefRecord
    {
        public string Message { get; set; }
    }

    public interface ITagInfo
    {
        string SerialNumber { get; }
        NFCNdefRecord[] Records { get; }
    }

    public class TagInfo : ITagInfo
    {
        public TagInfo(string serialNumber, params string[] messages)
        {
            SerialNumber = serialNumber;
            Records = messages?.Select(m => new NFCNdefRecord { Message = m }).ToArray();
        }

        public string SerialNumber { get; }
        public NFCNdefRecord[] Records { get; }
    }

    /// <summary>The device's reader: listens until stopped and hands on each presented tag.</summary>
    public class NfcReader : INFC
    {
        public event NdefMessageReceivedEventHandler OnMessageReceived;
        public bool IsListening { get; private set; }
        public void StartListening() => IsListening = true;
        public void StopListening() => IsListening = false;

        /// <summary>Holds a tag to the reader; returns false when nobody listens.</summary>
        public bool PresentTag(ITagInfo tag)
        {
            if (!IsListening || OnMessageReceived == null) return false;
            OnMessageReceived(tag);
            return true;
        }
    }

    public static class CrossNFC
    {
        static NfcReader _current;

        /// <summary>Legacy (NDEF-only) mode switch; kept for the callers, it changes nothing here.</summary>
        public static bool Legacy { get; set; } = true;

        /// <summary>False until a platform sets a reader (the platform stand-in does).</summary>
        public static bool IsSupported => _current != null;

        public static INFC Current => _current ?? throw new System.NotSupportedException("No NFC reader on this device.");

        public static void Init(NfcReader reader) => _current = reader;
    }
}
