// Stand-in for the Renlarex host type Renlarex.OfficeLine.Wawi.Basic.MessageBoxEventArgs: a question the engine would
// show the user; a handler answers it through Result (a MsgBoxResult value) and Handled.
using System;

namespace Renlarex.OfficeLine.Wawi.Basic
{
    public class MessageBoxEventArgs : EventArgs
    {
        public MessageBoxEventArgs(int messageNumber, string text)
        {
            MessageNumber = messageNumber;
            Text = text;
        }

        public int MessageNumber { get; }
        public string Text { get; }
        public short Result { get; set; }
        public bool Handled { get; set; }
    }
}
