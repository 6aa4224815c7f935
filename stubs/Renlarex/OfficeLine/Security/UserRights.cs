// Stand-in for the Renlarex host: the kinds of a user privilege (Renlarex.OfficeLine.Security.UserRights).
namespace Renlarex.OfficeLine.Security
{
    public enum UserRights
    {
        Read = 1,
        Insert = 2,
        Update = 3,
        Delete = 4,
        // changing an existing instance is the update right
        ChangeInstance = Update
    }
}
