// Stand-in for the Renlarex host's error numbers Renlarex.OfficeLine.Shared.CustomErr (VB Err.Number values the host's
// data layer raises). ERR_FTBNONAME: the query names no table that exists (the ADO number of "no such table").
namespace Renlarex.OfficeLine.Shared
{
    public static class CustomErr
    {
        public const int ERR_FTBNONAME = -2147217865;
    }
}
