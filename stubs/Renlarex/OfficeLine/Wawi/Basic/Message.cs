// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Basic.Message: the message channel of a running job or
// engine object: progress meter and status lines (written to the console and kept in Log) and the engine's questions
// (MessageBox event).
using System;
using System.Collections.Generic;

namespace Renlarex.OfficeLine.Wawi.Basic
{
    /// <summary>Progress and status messages of a running job: the stand-in writes them to the console.</summary>
    public class Message
    {
        public static readonly List<string> Log = new List<string>();
        public int MeterValue { get; private set; }
        public string MeterText { get; private set; }
        public string Status { get; private set; }

        private static void Write(string line)
        {
            lock (Log) Log.Add(line);
            Console.WriteLine(line);
        }

        /// <summary>Raised by DoMeterInit/DoMeterUpdate/DoMeterRemove (a scheduled task maps them to its progress reports).</summary>
        public event EventHandler<MeterEventArgs> MeterInit, MeterUpdate, MeterRemove;
        private int _meterMax;

        public void DoMeterInit(string text) => DoMeterInit(text, 0);
        public void DoMeterInit(string text, int max)
        {
            MeterText = text;
            MeterValue = 0;
            _meterMax = max;
            Write("[meter] " + text);
            MeterInit?.Invoke(this, new MeterEventArgs(text, max));
        }
        public void DoMeterUpdate() => DoMeterUpdate(null);
        public void DoMeterUpdate(string text)
        {
            MeterValue++;
            Write("[meter " + MeterValue + "] " + (text ?? MeterText));
            MeterUpdate?.Invoke(this, new MeterEventArgs(text ?? MeterText, _meterMax));
        }
        public void DoMeterRemove()
        {
            Write("[meter done] " + MeterText);
            MeterRemove?.Invoke(this, new MeterEventArgs(MeterText, _meterMax));
            MeterText = null;
        }
        public void DoStatusSet(string text)
        {
            Status = text;
            Write("[status] " + text);
        }
        public void DoStatusReset() => Status = null;
        /// <summary>A message shown to the user (no answer).</summary>
        public void DoMessageBoxText(string text) => Write("[message] " + text);

        /// <summary>A question of the engine: the MessageBox handlers may answer it (Result, a MsgBoxResult value);
        /// unanswered it gets <paramref name="defaultResult"/>. The question and its answer are written like the
        /// other messages.</summary>
        public event EventHandler<MessageBoxEventArgs> MessageBox;

        public short DoMessageBox(int messageNumber, string text, short defaultResult = 0)
        {
            var e = new MessageBoxEventArgs(messageNumber, text) { Result = defaultResult };
            MessageBox?.Invoke(this, e);
            Write("[message " + messageNumber + "] " + text + " -> " + e.Result);
            return e.Result;
        }
    }
}
