using System;

namespace belnetor.Waage.Core;

/// <summary>
/// Reply text handed from the TCP helpers to a driver; the driver may set Cancel.
/// </summary>
public class DataRecievedEventArgs : EventArgs
{
    public string Message { get; }
    public bool Cancel { get; set; }

    public DataRecievedEventArgs(string message)
    {
        Message = message;
    }
}
