// Stand-in for the Renlarex host: error numbers of the RealTimeData library calls (Renlarex.Shared.RealTimeData.LibraryInterface.RealTimeDataErrorConstants).
namespace Renlarex.Shared.RealTimeData.LibraryInterface
{
    public enum RealTimeDataErrorConstants
    {
        SecurityConfigurationError = 25020
    }
}
