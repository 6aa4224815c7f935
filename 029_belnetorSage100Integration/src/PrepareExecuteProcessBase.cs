/*
 * Base for two-step processes that receive a mandant at construction; subclasses implement Prepare
 * and Execute.
 */
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;
using Renlarex.OfficeLine.Wawi.Basic;

namespace belnetor.Sage100.Integration;

public abstract class PrepareExecuteProcessBase(Mandant man)
{
    private Message _message;
    private ApplicationStateInfo _errors;

    public Message Message
    {
        // Created on first read, so Message and Errors never return null unless set to null and
        // read again.
        get { return _message ??= new Message(); }
        set => _message = value;
    }

    public ApplicationStateInfo Errors
    {
        get { return _errors ??= new ApplicationStateInfo(); }
        set => _errors = value;
    }

    protected Mandant Mandant { get; } = man;
    public abstract void Prepare();
    public abstract void Execute();
}
