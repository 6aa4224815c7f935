// Stand-in for the Renlarex host: what a cached setting is bound to (Renlarex.OfficeLine.Engine.StatusBinding): the company or the user.
namespace Renlarex.OfficeLine.Engine
{
    public enum StatusBinding
    {
        Mandant = 0,
        Benutzer = 1
    }
}
