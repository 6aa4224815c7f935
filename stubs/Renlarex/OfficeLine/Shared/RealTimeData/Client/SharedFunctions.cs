// Stand-in for the Renlarex host: helpers of the application-server client (Renlarex.OfficeLine.Shared.RealTimeData.Client.SharedFunctions).
using Renlarex.OfficeLine.Engine;
using Renlarex.OfficeLine.Shared;

namespace Renlarex.OfficeLine.Shared.RealTimeData.Client
{
    public static class SharedFunctions
    {
        /// <summary>The application info sent to the server: the bag given, with the company's data set and user.</summary>
        public static ParameterBag GetApplicationInfo(Mandant mandant, ParameterBag bag)
        {
            bag.StringValues["DatasetName"] = mandant.DatasetName;
            bag.StringValues["UserName"] = mandant.Benutzer.Name;
            return bag;
        }
    }
}
