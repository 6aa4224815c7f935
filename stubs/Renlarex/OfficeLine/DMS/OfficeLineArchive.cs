// Stand-in for the Renlarex host: the Office Line DMS archive of a company (Renlarex.OfficeLine.DMS.OfficeLineArchive).
// Opening reads the archive configuration from USysDMSArchiveConfiguration of the company database.
using System;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.DMS14;

namespace Renlarex.OfficeLine.DMS
{
    public class OfficeLineArchive : IDisposable
    {
        private readonly Mandant _man;

        public OfficeLineArchive(Mandant man) { _man = man; }

        public Archive Archive { get; private set; }
        public bool IsConnected => Archive != null;

        /// <summary>Opens archive configuration <paramref name="configurationId"/> for the user; an unknown
        /// configuration or a user other than the configured one fails.</summary>
        public ResultInformation OpenArchive(int configurationId, string user, string password)
        {
            var where = "ArchiveConfigurationID = " + configurationId;
            var lookup = _man.MainDevice.Lookup;
            if (!lookup.RowExists("ArchiveConfigurationID", "USysDMSArchiveConfiguration", where))
                return ResultInformation.Failure(ResultInformation.Code.FAIL, "DMS archive configuration " + configurationId + " not found.");
            var configuredUser = lookup.GetString("UserName", "USysDMSArchiveConfiguration", where);
            var configuredPassword = lookup.GetString("Password", "USysDMSArchiveConfiguration", where);
            if (!string.IsNullOrEmpty(configuredUser) &&
                (!string.Equals(configuredUser, user, StringComparison.OrdinalIgnoreCase) || configuredPassword != (password ?? "")))
                return ResultInformation.Failure(ResultInformation.Code.ERROR, "DMS login failed for user '" + user + "'.");

            var configuration = new ArchiveConfiguration
            {
                ArchiveConfigurationID = configurationId,
                DmsID = lookup.GetString("DmsID", "USysDMSArchiveConfiguration", where),
                DocumentInboxDirectory = lookup.GetString("DocumentInboxDirectory", "USysDMSArchiveConfiguration", where),
                ArchiveDirectory = lookup.GetString("ArchiveDirectory", "USysDMSArchiveConfiguration", where)
            };
            Archive = new Archive(_man, configuration, user);
            return ResultInformation.Success();
        }

        public void CloseArchiv() => Archive = null;

        public void Dispose() => CloseArchiv();
    }
}
