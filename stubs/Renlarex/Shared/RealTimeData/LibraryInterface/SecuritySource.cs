// Stand-in for the Renlarex host: where a licence edit/check is started from (Renlarex.Shared.RealTimeData.LibraryInterface.SecuritySource).
namespace Renlarex.Shared.RealTimeData.LibraryInterface
{
    public enum SecuritySource : short
    {
        System = 1
    }
}
