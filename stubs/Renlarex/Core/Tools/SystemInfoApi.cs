// Stand-in for the Renlarex host: facts about the machine (Renlarex.Core.Tools.SystemInfoApi).
namespace Renlarex.Core.Tools
{
    public static class SystemInfoApi
    {
        public static string ComputerName() => System.Environment.MachineName;
    }
}
