/*
 * Wraps a mandant creation failure, keeping the inner message and the connection's name.
 */
using System;

namespace belnetor.Sage100.Integration;

public class MandantInstantinateException : Exception
{
    public string ConnectionName { get; private set; }

    public MandantInstantinateException(Exception ex, string connName) : base(ex.Message, ex)
    {
        ConnectionName = connName;
    }
}
