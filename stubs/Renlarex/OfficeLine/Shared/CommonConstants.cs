// Stand-in for the Renlarex host: CommonConstants (Renlarex.OfficeLine.Shared): the library version that names the
// metadata cache table of the AppDesigner (USysMetadataCache{LibraryVersion}).
namespace Renlarex.OfficeLine.Shared
{
    public static class CommonConstants
    {
        public const string LibraryVersion = "";
    }
}
