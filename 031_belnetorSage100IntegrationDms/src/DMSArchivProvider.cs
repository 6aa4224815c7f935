/*
 * Opens the client's internal DMS archive with the configuration ID stored in client property 80.
 * GetOfficeLineArchive builds the archive for the client, reads that ID, opens the archive with
 * the given user and password, and returns it only when the open succeeds.
 * GetArchiveConfigurationId reads the same property without opening anything.
 */
using Renlarex.OfficeLine.DMS;
using Renlarex.OfficeLine.Engine;
using Renlarex.Shared.DMS14;
using Renlarex.OfficeLine.Shared;
using Renlarex.Core.Tools;

namespace belnetor.Sage100.Integration.Dms;

public class DMSArchivProvider
{
    private const int ManPropDmsArchiveConfigId = 80;

    /// <summary>
    /// Am Mandantenobjekt ist die Property hinterlegt mit welcher Konfiguration der
    /// interne DMS zugegriffen werden soll.
    /// </summary>
    public static OfficeLineArchive GetOfficeLineArchive(Mandant man, string user, string pass)
    {
        var xArch = new OfficeLineArchive(man);
        int configurationId = ConversionHelper.ToInt32(man.PropertyManager.GetValue(ManPropDmsArchiveConfigId));
        ResultInformation ContentResultInformation = xArch.OpenArchive(configurationId, user,pass);
        // Any result code other than CodeSuccess throws with the failure text, so callers never
        // receive an archive that did not open.
        if (ContentResultInformation.ResultCode != ResultInformation.Code.CodeSuccess)
            throw new OfficeLineException(ContentResultInformation.GetFailureDescription());

        return xArch;
    }

    /// <summary>
    /// Repeats the property lookup from GetOfficeLineArchive for callers that need only the
    /// configuration ID.
    /// </summary>
    public static int GetArchiveConfigurationId(Mandant man)
    {
        return ConversionHelper.ToInt32(man.PropertyManager.GetValue(ManPropDmsArchiveConfigId));
    }
}
