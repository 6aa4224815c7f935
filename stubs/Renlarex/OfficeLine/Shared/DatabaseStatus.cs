// Stand-in for the Renlarex host: the state of a saved record (Renlarex.OfficeLine.Shared.DatabaseStatus). A production
// feedback's Status (188) is a bit set of its errors, 0 when it was saved without one.
namespace Renlarex.OfficeLine.Shared
{
    public static class DatabaseStatus
    {
        public const int Successfull = 0;
    }
}
