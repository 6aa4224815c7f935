/*
 * Gathers fixed values for the outside-manufacturing module: the name, id, revision and client and
 * light support flags of the security application for extended outside manufacturing, and the
 * property-bag keys that mark material feedback, the stored production order, the PPS variant and
 * the GARRITIX ignore flag. The builders use the same key strings as literals.
 */
using Renlarex.OfficeLine.Security;

using belnetor.Sage100.Integration;

using Renlarex.OfficeLine.Wawi.LagerEngine;
using Renlarex.OfficeLine.Shared;

namespace belnetor.Sage100.Pps.Fremdfertigung
{
    public static class Constants
    {
        public const string SecurityFremdfertigungErweitertAppName = "Erweiterte Fremdfertigung";
        public const short SecurityFremdfertigungErweitertAppId = 24;
        public const short SecurityFremdfertigungErweitertRevision = 1;
        public const bool SecurityFremdfertigungErweitertSupportsClient = false;
        public const bool SecurityFremdfertigungErweitertSupportsLight = false;

        public const string RueckmeldungFremdfertigungKey = "belnetorRueckmeldungFremdfertigungMaterial";

        public const string FertigungsauftragParameterKey = "belnetorFremdfertigungPpsAuftrag";
        public const string FertigungVarianteParameterKey = "abaPpsVarianteFf";

        public const string IgnoreRvbGARRITIX = "belnetorRVBIgnoreGARRITIX";
    }
}
