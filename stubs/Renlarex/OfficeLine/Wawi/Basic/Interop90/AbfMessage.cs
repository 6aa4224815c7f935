// Stand-in for the Renlarex host: the COM wrapper of a message object (Renlarex.OfficeLine.Wawi.Basic.Interop90.AbfMessage,
// interface OLAbfIBasic90.AbfMessage) over the .NET Message that GetRealObject hands back.
namespace Renlarex.OfficeLine.Wawi.Basic.Interop90
{
    public class AbfMessage : OLAbfIBasic90.AbfMessage
    {
        private readonly Message _message;
        public AbfMessage(Message message) { _message = message; }
        public Message GetRealObject() => _message;
    }
}
