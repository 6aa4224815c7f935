// Stand-in for the Renlarex host: the actions a client library call may ask of the client (Renlarex.OfficeLine.Shared.ClientActions.IClientActions).
namespace Renlarex.OfficeLine.Shared.ClientActions
{
    public interface IClientActions
    {
    }
}
