// Stand-in for the Renlarex host: the settings of an opened DMS archive (Renlarex.Shared.DMS14.ArchiveConfiguration).
namespace Renlarex.Shared.DMS14
{
    public class ArchiveConfiguration
    {
        public enum BackgroundImageUse
        {
            Keine = 0,
            Trennseite = 1
        }

        public int ArchiveConfigurationID { get; set; }
        public string DmsID { get; set; }
        public string DocumentInboxDirectory { get; set; }
        /// <summary>Folder the archived files are copied to.</summary>
        public string ArchiveDirectory { get; set; }
        public BackgroundImageUse BackgroundImageUseSetting { get; set; }
    }
}
