/*
 * Scale reply for notification handlers, with a Cancel flag that Waage overwrites afterwards.
 */
using System;

namespace belnetor.Waage.Core;

public class WaageEventArgs : EventArgs
{
    private WaageReply _reply;

    public WaageReply WaageReply => _reply;
    public bool Cancel { get; set; }

    public WaageEventArgs(WaageReply reply)
    {
        _reply = reply;
    }
}
